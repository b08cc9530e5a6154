using System.Configuration;
using Microsoft.VisualBasic.ApplicationServices;

namespace Zip.My
{
    /// <summary>
    /// The program's application object: it reads the command line and shows frmMain.
    /// </summary>
    internal static class MyProject
    {
        internal static MyApplication Application { get; } = new MyApplication();
    }

    internal sealed class MyApplication : WindowsFormsApplicationBase
    {
        protected override void OnCreateMainForm() => MainForm = new frmMain();
    }

    internal sealed class MySettings : ApplicationSettingsBase
    {
        internal static MySettings Default { get; } = (MySettings)Synchronized(new MySettings());

        [UserScopedSetting, DefaultSettingValue("")]
        public string LicenseKey
        {
            get => (string)this[nameof(LicenseKey)];
            set => this[nameof(LicenseKey)] = value;
        }

        /// <summary>The widths of the list's columns, comma-separated; empty for the designer's.</summary>
        [UserScopedSetting, DefaultSettingValue("")]
        public string ColumnWidths
        {
            get => (string)this[nameof(ColumnWidths)];
            set => this[nameof(ColumnWidths)] = value;
        }
    }

    internal static class MySettingsProperty
    {
        internal static MySettings Settings => MySettings.Default;
    }
}
