using Ionic.Zip;

namespace BriroRel
{
    /// <summary>
    /// The program's archive: a zip file whose save and extract progress reach the window through
    /// the events below.
    /// </summary>
    public class BriroRel : ZipFile
    {
        public delegate void SaveProgressEventHandler(object sender, SaveProgressEventArgs e);
        public delegate void ExtractProgressEventHandler(object sender, ExtractProgressEventArgs e);

        public new event SaveProgressEventHandler SaveProgress;
        public new event ExtractProgressEventHandler ExtractProgress;

        private string password;

        /// <summary>The password for entries added from now on; the zip engine only takes it.</summary>
        public new string Password
        {
            get => password;
            set => base.Password = password = value;
        }

        /// <summary>Opens the archive at FileName, or starts a new one there.</summary>
        public BriroRel(string FileName) : base(FileName)
        {
            base.SaveProgress += (sender, e) => SaveProgress?.Invoke(this, e);
            base.ExtractProgress += (sender, e) => ExtractProgress?.Invoke(this, e);
        }
    }
}
