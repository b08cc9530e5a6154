/*
 * Builds the archive manager's main window and wires its controls to their handlers.
 * InitializeComponent creates the menus, toolbar, status strip and file list. Each assignment to a
 * control property goes through a setter that detaches the event handler from any previous control
 * and attaches it to the new one. The constructor then reads the licence key from settings,
 * registers the form as an application-wide message filter and asks the shell to send dropped
 * files to its window, and binds the keyboard shortcuts. The open archive lives in AZipFile, whose
 * setter wires the save and extract progress events the same way, and disposing the form removes
 * the message filter it added.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Zip
{
    [OptionText, DesignerGenerated]
    public partial class frmMain : Form, IMessageFilter
    {
        /// <summary>
        /// Container that owns the non-control components made in InitializeComponent, here the
        /// three ImageLists, which are created with it as their owner. Dispose releases them
        /// through it, so anything else added to this container is disposed with the form.
        /// </summary>
        private IContainer components;

        /// <summary>
        /// Filled once in the constructor from LiceHelper.CallingExeName, before
        /// InitializeComponent runs, so it is already set when any control handler executes.
        /// </summary>
        private string exeName;
        /// <summary>
        /// Both caches start as empty strings rather than null, so comparisons and concatenations
        /// on them need no null check.
        /// </summary>
        private string UserFolderCache = "";
        private string CurrentDirectoryCache = "";

        /// <summary>
        /// Read by the field initializer, which runs before the constructor body. The VB
        /// application framework's CommandLineArgs leaves out the executable path, so index 0 is
        /// the first real argument, and the collection is read-only.
        /// </summary>
        private ReadOnlyCollection<string> CommandLineArgs = My.MyProject.Application.CommandLineArgs;

        /// <summary>
        /// Despite its name this is a bool flag, not a synchronization object, so it gives no
        /// mutual exclusion between threads. It starts false.
        /// </summary>
        private bool HandleDroppedFilesLock = false;

        // List also @ http://msdn.microsoft.com/library/default.asp?url=/library/en-us/shellcc/platform/shell/reference/messages/wm_dropfiles.asp
        // and more background @ http://www.derkeiler.com/Newsgroups/microsoft.public.dotnet.framework.windowsforms/2004-10/1313.html
        // and @ http://groups.google.de/group/microsoft.public.dotnet.framework/browse_thread/thread/f9972c6760f0516d/1ee1aafc89c3fec5?lnk=st&q=&rnum=1#1ee1aafc89c3fec5

        private const int WM_DROPFILES = 0x233;
        /// <summary>
        /// Win32 message identifier for system-menu commands. Its wParam carries the command, and
        /// the system uses the low four bits of wParam internally, so wParam must be masked with
        /// 0xFFF0 before it is compared with the SC_ values below.
        /// </summary>
        private const int WM_SYSCOMMAND = 0x112;
        /// <summary>
        /// SC_MINIMIZE, SC_MAXIMIZE and SC_RESTORE are the Win32 system-command codes for minimize,
        /// maximize and restore, and they arrive in the wParam of WM_SYSCOMMAND.
        /// </summary>
        private const int SC_MINIMIZE = 0xf020;
        private const int SC_MAXIMIZE = 0xf030;
        private const int SC_RESTORE = 0xf120;
        /// <summary>
        /// Title text kept apart from the caption. InitializeComponent sets the form's Text to a
        /// different literal, so editing this constant changes the caption only where code assigns
        /// it.
        /// </summary>
        private const string AppTitle = "Selravio secureZIP";
        // PInvokes
        [DllImport("Shell32.dll", EntryPoint = "DragAcceptFiles", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern long DragAcceptFiles(IntPtr hwnd, bool accept);
        /// <summary>
        /// DragQueryFile has three modes. Passing -1 as ifile returns the number of dropped files.
        /// Passing an index from 0 to count-1 with a StringBuilder of capacity fnsize copies that
        /// path and returns its length in characters. Passing a null buffer returns the needed
        /// length without the terminator, so the buffer must be one larger. Example: after dropping
        /// two files, ifile -1 returns 2, and indexes 0 and 1 then fetch each path.
        /// </summary>
        [DllImport("Shell32.dll", EntryPoint = "DragQueryFile", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int DragQueryFile(IntPtr hdrop, int ifile, StringBuilder fname, int fnsize);
        /// <summary>
        /// Releases the memory the system allocated for a drop handle. It belongs after the last
        /// DragQueryFile call for that drop, because the handle is invalid once it has been called.
        /// </summary>
        [DllImport("Shell32.dll", EntryPoint = "DragFinish", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern void DragFinish(IntPtr hdrop);
        /// <summary>
        /// Disposes components only on an explicit Dispose (disposing true) and not from a
        /// finalizer, since managed objects may already have been collected by then.
        /// </summary>
        [DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            // The finally makes base.Dispose run even if disposing a component throws, so the
            // window handle and child controls are still released.
            try
            {
                // components is assigned in InitializeComponent. If the constructor threw before
                // that call, it is still null here, and the check tolerates that.
                if (disposing && components is not null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.
        // Do not modify it using the code editor.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(frmMain));
            this.MenuStrip1 = new MenuStrip();
            this.FileToolStripMenuItem = new ToolStripMenuItem();
            this.mnuFileNew = new ToolStripMenuItem();
            this.mnuFileOpen = new ToolStripMenuItem();
            this.mnuFileClose = new ToolStripMenuItem();
            this.ToolStripMenuItem1 = new ToolStripSeparator();
            this.mnuFileExit = new ToolStripMenuItem();
            this.ActionsToolStripMenuItem = new ToolStripMenuItem();
            this.mnuActionsAdd = new ToolStripMenuItem();
            this.AddFolderToolStripMenuItem = new ToolStripMenuItem();
            this.mnuActionsDelete = new ToolStripMenuItem();
            this.mnuActionsExtract = new ToolStripMenuItem();
            this.ExtractAllToolStripMenuItem = new ToolStripMenuItem();
            this.SetPasswordToolStripMenuItem = new ToolStripMenuItem();
            this.EncryptWithCertificateToolStripMenuItem = new ToolStripMenuItem();
            this.TestToolStripMenuItem = new ToolStripMenuItem();
            this.OptionsToolStripMenuItem = new ToolStripMenuItem();
            this.EncryptionToolStripMenuItem = new ToolStripMenuItem();
            this.MinimumToolStripMenuItem = new ToolStripMenuItem();
            this.DefaultToolStripMenuItem = new ToolStripMenuItem();
            this.MaximumToolStripMenuItem = new ToolStripMenuItem();
            this.CompressionToolStripMenuItem = new ToolStripMenuItem();
            this.NoneToolStripMenuItem = new ToolStripMenuItem();
            this.MinToolStripMenuItem = new ToolStripMenuItem();
            this.DefaultToolStripMenuItem1 = new ToolStripMenuItem();
            this.MaximumToolStripMenuItem1 = new ToolStripMenuItem();
            this.BZip2ToolStripMenuItem = new ToolStripMenuItem();
            this.ExcludePathToolStripMenuItem = new ToolStripMenuItem();
            this.ZipfileSizeToolStripMenuItem = new ToolStripMenuItem();
            this.UnlimitedToolStripMenuItem = new ToolStripMenuItem();
            this.MBToolStripMenuItem = new ToolStripMenuItem();
            this.MBToolStripMenuItem1 = new ToolStripMenuItem();
            this.MBToolStripMenuItem2 = new ToolStripMenuItem();
            this.GBToolStripMenuItem = new ToolStripMenuItem();
            this.GBToolStripMenuItem1 = new ToolStripMenuItem();
            this.GBToolStripMenuItem2 = new ToolStripMenuItem();
            this.GBToolStripMenuItem3 = new ToolStripMenuItem();
            this.CreateCertificateToolStripMenuItem = new ToolStripMenuItem();
            this.InfoToolStripMenuItem = new ToolStripMenuItem();
            this.SelravioWebPageToolStripMenuItem = new ToolStripMenuItem();
            this.SelravioBlogToolStripMenuItem = new ToolStripMenuItem();
            this.SelravioSecureZIPBlogToolStripMenuItem = new ToolStripMenuItem();
            this.SelravioHarddiskEncryptionToolStripMenuItem = new ToolStripMenuItem();
            this.SelravioSmartcardMiddlewareToolStripMenuItem = new ToolStripMenuItem();
            this.DONATEToolStripMenuItem = new ToolStripMenuItem();
            this.ToolStrip1 = new ToolStrip();
            this.btnNew = new ToolStripButton();
            this.btnOpen = new ToolStripButton();
            this.btnAdd = new ToolStripButton();
            this.btnExtract = new ToolStripButton();
            this.StatusStrip1 = new StatusStrip();
            this.lblFeedback = new ToolStripStatusLabel();
            this.ToolStripProgressBar1 = new ToolStripProgressBar();
            this.ToolStripStatusLabel1 = new ToolStripStatusLabel();
            this.imgLstTsMenus = new ImageList(components);
            this.imgLstMsMenu = new ImageList(components);
            this.ListView1 = new ListView();
            this.colName = new ColumnHeader();
            this.colType = new ColumnHeader();
            this.colModified = new ColumnHeader();
            this.imgLstFiles = new ImageList(components);
            this.ImportLicenseToolStripMenuItem = new ToolStripMenuItem();
            this.MenuStrip1.SuspendLayout();
            this.ToolStrip1.SuspendLayout();
            this.StatusStrip1.SuspendLayout();
            this.SuspendLayout();
            // MenuStrip1
            // 
            this.MenuStrip1.Items.AddRange(new ToolStripItem[] { this.FileToolStripMenuItem, this.ActionsToolStripMenuItem, this.OptionsToolStripMenuItem, this.ZipfileSizeToolStripMenuItem, this.CreateCertificateToolStripMenuItem, this.InfoToolStripMenuItem });
            this.MenuStrip1.Location = new Point(0, 0);
            this.MenuStrip1.Name = "MenuStrip1";
            this.MenuStrip1.Size = new Size(707, 24);
            this.MenuStrip1.TabIndex = 0;
            this.MenuStrip1.Text = "MenuStrip1";
            // 
            // FileToolStripMenuItem
            // 
            this.FileToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.mnuFileNew, this.mnuFileOpen, this.mnuFileClose, this.ToolStripMenuItem1, this.mnuFileExit });
            this.FileToolStripMenuItem.Name = "FileToolStripMenuItem";
            this.FileToolStripMenuItem.Size = new Size(35, 20);
            this.FileToolStripMenuItem.Text = "&File";
            // 
            // mnuFileNew
            // 
            this.mnuFileNew.Name = "mnuFileNew";
            this.mnuFileNew.Size = new Size(139, 22);
            this.mnuFileNew.Text = "&New Archive";
            // 
            // mnuFileOpen
            // 
            this.mnuFileOpen.Name = "mnuFileOpen";
            this.mnuFileOpen.Size = new Size(139, 22);
            this.mnuFileOpen.Text = "&Open Archive";
            // 
            // mnuFileClose
            // 
            this.mnuFileClose.Name = "mnuFileClose";
            this.mnuFileClose.Size = new Size(139, 22);
            this.mnuFileClose.Text = "&Close Archive";
            // 
            // ToolStripMenuItem1
            // 
            this.ToolStripMenuItem1.Name = "ToolStripMenuItem1";
            this.ToolStripMenuItem1.Size = new Size(136, 6);
            // 
            // mnuFileExit
            // 
            this.mnuFileExit.Name = "mnuFileExit";
            this.mnuFileExit.Size = new Size(139, 22);
            this.mnuFileExit.Text = "E&xit";
            // 
            // ActionsToolStripMenuItem
            // 
            this.ActionsToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.mnuActionsAdd, this.AddFolderToolStripMenuItem, this.mnuActionsDelete, this.mnuActionsExtract, this.ExtractAllToolStripMenuItem, this.SetPasswordToolStripMenuItem, this.EncryptWithCertificateToolStripMenuItem, this.TestToolStripMenuItem });
            this.ActionsToolStripMenuItem.Name = "ActionsToolStripMenuItem";
            this.ActionsToolStripMenuItem.Size = new Size(54, 20);
            this.ActionsToolStripMenuItem.Text = "&Actions";
            // 
            // mnuActionsAdd
            // 
            this.mnuActionsAdd.Name = "mnuActionsAdd";
            this.mnuActionsAdd.Size = new Size(187, 22);
            this.mnuActionsAdd.Text = "&Add";
            this.mnuActionsAdd.ToolTipText = "Add File(s)";
            // 
            // AddFolderToolStripMenuItem
            // 
            this.AddFolderToolStripMenuItem.Name = "AddFolderToolStripMenuItem";
            this.AddFolderToolStripMenuItem.Size = new Size(187, 22);
            this.AddFolderToolStripMenuItem.Text = "Add Folder";
            this.AddFolderToolStripMenuItem.ToolTipText = "Add Folder";
            // 
            // mnuActionsDelete
            // 
            this.mnuActionsDelete.Name = "mnuActionsDelete";
            this.mnuActionsDelete.Size = new Size(187, 22);
            this.mnuActionsDelete.Text = "&Delete";
            this.mnuActionsDelete.ToolTipText = "Delete File";
            // 
            // mnuActionsExtract
            // 
            this.mnuActionsExtract.Name = "mnuActionsExtract";
            this.mnuActionsExtract.Size = new Size(187, 22);
            this.mnuActionsExtract.Text = "E&xtract";
            this.mnuActionsExtract.ToolTipText = "Extract selected File";
            // 
            // ExtractAllToolStripMenuItem
            // 
            this.ExtractAllToolStripMenuItem.Name = "ExtractAllToolStripMenuItem";
            this.ExtractAllToolStripMenuItem.Size = new Size(187, 22);
            this.ExtractAllToolStripMenuItem.Text = "Extract all";
            this.ExtractAllToolStripMenuItem.ToolTipText = "Extract All";
            // 
            // SetPasswordToolStripMenuItem
            // 
            this.SetPasswordToolStripMenuItem.Enabled = false;
            this.SetPasswordToolStripMenuItem.Name = "SetPasswordToolStripMenuItem";
            this.SetPasswordToolStripMenuItem.Size = new Size(187, 22);
            this.SetPasswordToolStripMenuItem.Text = "Set Password";
            this.SetPasswordToolStripMenuItem.ToolTipText = "Set ZIP Password";
            // 
            // EncryptWithCertificateToolStripMenuItem
            // 
            this.EncryptWithCertificateToolStripMenuItem.Enabled = false;
            this.EncryptWithCertificateToolStripMenuItem.Name = "EncryptWithCertificateToolStripMenuItem";
            this.EncryptWithCertificateToolStripMenuItem.Size = new Size(187, 22);
            this.EncryptWithCertificateToolStripMenuItem.Text = "Encrypt with Certificate";
            this.EncryptWithCertificateToolStripMenuItem.ToolTipText = "Certificate Encrypt";
            // 
            // TestToolStripMenuItem
            // 
            this.TestToolStripMenuItem.Name = "TestToolStripMenuItem";
            this.TestToolStripMenuItem.Size = new Size(187, 22);
            this.TestToolStripMenuItem.Text = "test";
            this.TestToolStripMenuItem.Visible = false;
            // 
            // OptionsToolStripMenuItem
            // 
            this.OptionsToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.EncryptionToolStripMenuItem, this.CompressionToolStripMenuItem, this.ExcludePathToolStripMenuItem });
            this.OptionsToolStripMenuItem.Name = "OptionsToolStripMenuItem";
            this.OptionsToolStripMenuItem.Size = new Size(56, 20);
            this.OptionsToolStripMenuItem.Text = "Options";
            // 
            // EncryptionToolStripMenuItem
            // 
            this.EncryptionToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.MinimumToolStripMenuItem, this.DefaultToolStripMenuItem, this.MaximumToolStripMenuItem });
            this.EncryptionToolStripMenuItem.Name = "EncryptionToolStripMenuItem";
            this.EncryptionToolStripMenuItem.Size = new Size(136, 22);
            this.EncryptionToolStripMenuItem.Text = "Encryption";
            // 
            // MinimumToolStripMenuItem
            // 
            this.MinimumToolStripMenuItem.Name = "MinimumToolStripMenuItem";
            this.MinimumToolStripMenuItem.Size = new Size(127, 22);
            this.MinimumToolStripMenuItem.Text = "Compatible";
            // 
            // DefaultToolStripMenuItem
            // 
            this.DefaultToolStripMenuItem.Name = "DefaultToolStripMenuItem";
            this.DefaultToolStripMenuItem.Size = new Size(127, 22);
            this.DefaultToolStripMenuItem.Text = "AES128";
            // 
            // MaximumToolStripMenuItem
            // 
            this.MaximumToolStripMenuItem.Name = "MaximumToolStripMenuItem";
            this.MaximumToolStripMenuItem.Size = new Size(127, 22);
            this.MaximumToolStripMenuItem.Text = "AES256";
            // 
            // CompressionToolStripMenuItem
            // 
            this.CompressionToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.NoneToolStripMenuItem, this.MinToolStripMenuItem, this.DefaultToolStripMenuItem1, this.MaximumToolStripMenuItem1, this.BZip2ToolStripMenuItem });
            this.CompressionToolStripMenuItem.Name = "CompressionToolStripMenuItem";
            this.CompressionToolStripMenuItem.Size = new Size(136, 22);
            this.CompressionToolStripMenuItem.Text = "Compression";
            // 
            // NoneToolStripMenuItem
            // 
            this.NoneToolStripMenuItem.Name = "NoneToolStripMenuItem";
            this.NoneToolStripMenuItem.Size = new Size(159, 22);
            this.NoneToolStripMenuItem.Text = "None";
            // 
            // MinToolStripMenuItem
            // 
            this.MinToolStripMenuItem.Name = "MinToolStripMenuItem";
            this.MinToolStripMenuItem.Size = new Size(159, 22);
            this.MinToolStripMenuItem.Text = "Best Performance";
            // 
            // DefaultToolStripMenuItem1
            // 
            this.DefaultToolStripMenuItem1.Name = "DefaultToolStripMenuItem1";
            this.DefaultToolStripMenuItem1.Size = new Size(159, 22);
            this.DefaultToolStripMenuItem1.Text = "Default";
            // 
            // MaximumToolStripMenuItem1
            // 
            this.MaximumToolStripMenuItem1.Name = "MaximumToolStripMenuItem1";
            this.MaximumToolStripMenuItem1.Size = new Size(159, 22);
            this.MaximumToolStripMenuItem1.Text = "Maximum";
            // 
            // BZip2ToolStripMenuItem
            // 
            this.BZip2ToolStripMenuItem.Name = "BZip2ToolStripMenuItem";
            this.BZip2ToolStripMenuItem.Size = new Size(159, 22);
            this.BZip2ToolStripMenuItem.Text = "BZip2";
            this.BZip2ToolStripMenuItem.ToolTipText = "Strong compression, No encryption and incompatible with other tools";
            // 
            // ExcludePathToolStripMenuItem
            // 
            this.ExcludePathToolStripMenuItem.Name = "ExcludePathToolStripMenuItem";
            this.ExcludePathToolStripMenuItem.Size = new Size(136, 22);
            this.ExcludePathToolStripMenuItem.Text = "Exclude Path";
            // 
            // ZipfileSizeToolStripMenuItem
            // 
            this.ZipfileSizeToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.UnlimitedToolStripMenuItem, this.MBToolStripMenuItem, this.MBToolStripMenuItem1, this.MBToolStripMenuItem2, this.GBToolStripMenuItem, this.GBToolStripMenuItem1, this.GBToolStripMenuItem2, this.GBToolStripMenuItem3 });
            this.ZipfileSizeToolStripMenuItem.Name = "ZipfileSizeToolStripMenuItem";
            this.ZipfileSizeToolStripMenuItem.Size = new Size(94, 20);
            this.ZipfileSizeToolStripMenuItem.Text = "Split to volumes";
            // 
            // UnlimitedToolStripMenuItem
            // 
            this.UnlimitedToolStripMenuItem.Name = "UnlimitedToolStripMenuItem";
            this.UnlimitedToolStripMenuItem.Size = new Size(116, 22);
            this.UnlimitedToolStripMenuItem.Text = "unlimited";
            // 
            // MBToolStripMenuItem
            // 
            this.MBToolStripMenuItem.Name = "MBToolStripMenuItem";
            this.MBToolStripMenuItem.Size = new Size(116, 22);
            this.MBToolStripMenuItem.Text = "5 MB";
            // 
            // MBToolStripMenuItem1
            // 
            this.MBToolStripMenuItem1.Name = "MBToolStripMenuItem1";
            this.MBToolStripMenuItem1.Size = new Size(116, 22);
            this.MBToolStripMenuItem1.Text = "100 MB";
            // 
            // MBToolStripMenuItem2
            // 
            this.MBToolStripMenuItem2.Name = "MBToolStripMenuItem2";
            this.MBToolStripMenuItem2.Size = new Size(116, 22);
            this.MBToolStripMenuItem2.Text = "650 MB";
            // 
            // GBToolStripMenuItem
            // 
            this.GBToolStripMenuItem.Name = "GBToolStripMenuItem";
            this.GBToolStripMenuItem.Size = new Size(116, 22);
            this.GBToolStripMenuItem.Text = "1 GB";
            // 
            // GBToolStripMenuItem1
            // 
            this.GBToolStripMenuItem1.Name = "GBToolStripMenuItem1";
            this.GBToolStripMenuItem1.Size = new Size(116, 22);
            this.GBToolStripMenuItem1.Text = "4 GB";
            // 
            // GBToolStripMenuItem2
            // 
            this.GBToolStripMenuItem2.Name = "GBToolStripMenuItem2";
            this.GBToolStripMenuItem2.Size = new Size(116, 22);
            this.GBToolStripMenuItem2.Text = "4.7 GB";
            // 
            // GBToolStripMenuItem3
            // 
            this.GBToolStripMenuItem3.Name = "GBToolStripMenuItem3";
            this.GBToolStripMenuItem3.Size = new Size(116, 22);
            this.GBToolStripMenuItem3.Text = "8.5 GB";
            // 
            // CreateCertificateToolStripMenuItem
            // 
            this.CreateCertificateToolStripMenuItem.Name = "CreateCertificateToolStripMenuItem";
            this.CreateCertificateToolStripMenuItem.Size = new Size(105, 20);
            this.CreateCertificateToolStripMenuItem.Text = "Create Certificate";
            // 
            // InfoToolStripMenuItem
            // 
            this.InfoToolStripMenuItem.DropDownItems.AddRange(new ToolStripItem[] { this.SelravioWebPageToolStripMenuItem, this.SelravioBlogToolStripMenuItem, this.SelravioSecureZIPBlogToolStripMenuItem, this.SelravioHarddiskEncryptionToolStripMenuItem, this.SelravioSmartcardMiddlewareToolStripMenuItem, this.DONATEToolStripMenuItem, this.ImportLicenseToolStripMenuItem });
            this.InfoToolStripMenuItem.Name = "InfoToolStripMenuItem";
            this.InfoToolStripMenuItem.Size = new Size(39, 20);
            this.InfoToolStripMenuItem.Text = "Info";
            // 
            // SelravioWebPageToolStripMenuItem
            // 
            this.SelravioWebPageToolStripMenuItem.Name = "SelravioWebPageToolStripMenuItem";
            this.SelravioWebPageToolStripMenuItem.Size = new Size(216, 22);
            this.SelravioWebPageToolStripMenuItem.Text = "Selravio Web Page";
            // 
            // SelravioBlogToolStripMenuItem
            // 
            this.SelravioBlogToolStripMenuItem.Name = "SelravioBlogToolStripMenuItem";
            this.SelravioBlogToolStripMenuItem.Size = new Size(216, 22);
            this.SelravioBlogToolStripMenuItem.Text = "Selravio Blog";
            // 
            // SelravioSecureZIPBlogToolStripMenuItem
            // 
            this.SelravioSecureZIPBlogToolStripMenuItem.Name = "SelravioSecureZIPBlogToolStripMenuItem";
            this.SelravioSecureZIPBlogToolStripMenuItem.Size = new Size(216, 22);
            this.SelravioSecureZIPBlogToolStripMenuItem.Text = "BriroRel Blog";
            // 
            // SelravioHarddiskEncryptionToolStripMenuItem
            // 
            this.SelravioHarddiskEncryptionToolStripMenuItem.Name = "SelravioHarddiskEncryptionToolStripMenuItem";
            this.SelravioHarddiskEncryptionToolStripMenuItem.Size = new Size(216, 22);
            this.SelravioHarddiskEncryptionToolStripMenuItem.Text = "Selravio Harddisk Encryption";
            // 
            // SelravioSmartcardMiddlewareToolStripMenuItem
            // 
            this.SelravioSmartcardMiddlewareToolStripMenuItem.Name = "SelravioSmartcardMiddlewareToolStripMenuItem";
            this.SelravioSmartcardMiddlewareToolStripMenuItem.Size = new Size(216, 22);
            this.SelravioSmartcardMiddlewareToolStripMenuItem.Text = "Selravio Smartcard Middleware";
            // 
            // DONATEToolStripMenuItem
            // 
            this.DONATEToolStripMenuItem.Name = "DONATEToolStripMenuItem";
            this.DONATEToolStripMenuItem.Size = new Size(216, 22);
            this.DONATEToolStripMenuItem.Text = "DONATE";
            this.DONATEToolStripMenuItem.Visible = false;
            // 
            // ToolStrip1
            // 
            this.ToolStrip1.AutoSize = false;
            this.ToolStrip1.Items.AddRange(new ToolStripItem[] { this.btnNew, this.btnOpen, this.btnAdd, this.btnExtract });
            this.ToolStrip1.Location = new Point(0, 24);
            this.ToolStrip1.Name = "ToolStrip1";
            this.ToolStrip1.Size = new Size(707, 64);
            this.ToolStrip1.TabIndex = 1;
            this.ToolStrip1.Text = "ToolStrip1";
            // 
            // btnNew
            // 
            this.btnNew.AutoSize = false;
            this.btnNew.Image = (Image)resources.GetObject("btnNew.Image");
            this.btnNew.ImageAlign = ContentAlignment.TopCenter;
            this.btnNew.ImageScaling = ToolStripItemImageScaling.None;
            this.btnNew.ImageTransparentColor = Color.Magenta;
            this.btnNew.Name = "btnNew";
            this.btnNew.Size = new Size(60, 48);
            this.btnNew.Text = "New";
            this.btnNew.TextAlign = ContentAlignment.BottomCenter;
            this.btnNew.TextImageRelation = TextImageRelation.ImageAboveText;
            this.btnNew.ToolTipText = "New ZIP Archive";
            // 
            // btnOpen
            // 
            this.btnOpen.AutoSize = false;
            this.btnOpen.Image = (Image)resources.GetObject("btnOpen.Image");
            this.btnOpen.ImageAlign = ContentAlignment.TopCenter;
            this.btnOpen.ImageScaling = ToolStripItemImageScaling.None;
            this.btnOpen.ImageTransparentColor = Color.Magenta;
            this.btnOpen.Name = "btnOpen";
            this.btnOpen.Size = new Size(60, 48);
            this.btnOpen.Text = "Open";
            this.btnOpen.TextAlign = ContentAlignment.BottomCenter;
            this.btnOpen.TextImageRelation = TextImageRelation.ImageAboveText;
            this.btnOpen.ToolTipText = "Open ZIP Archive";
            // 
            // btnAdd
            // 
            this.btnAdd.AutoSize = false;
            this.btnAdd.Enabled = false;
            this.btnAdd.ImageAlign = ContentAlignment.TopCenter;
            this.btnAdd.ImageScaling = ToolStripItemImageScaling.None;
            this.btnAdd.ImageTransparentColor = Color.Magenta;
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new Size(60, 48);
            this.btnAdd.Text = "Add";
            this.btnAdd.TextAlign = ContentAlignment.BottomCenter;
            this.btnAdd.TextImageRelation = TextImageRelation.ImageAboveText;
            this.btnAdd.ToolTipText = "Add File";
            // 
            // btnExtract
            // 
            this.btnExtract.AutoSize = false;
            this.btnExtract.Enabled = false;
            this.btnExtract.Image = (Image)resources.GetObject("btnExtract.Image");
            this.btnExtract.ImageAlign = ContentAlignment.TopCenter;
            this.btnExtract.ImageScaling = ToolStripItemImageScaling.None;
            this.btnExtract.ImageTransparentColor = Color.Magenta;
            this.btnExtract.Name = "btnExtract";
            this.btnExtract.Size = new Size(60, 48);
            this.btnExtract.Text = "Extract";
            this.btnExtract.TextAlign = ContentAlignment.BottomCenter;
            this.btnExtract.TextImageRelation = TextImageRelation.ImageAboveText;
            this.btnExtract.ToolTipText = "Extract selected File";
            // 
            // StatusStrip1
            // 
            this.StatusStrip1.Items.AddRange(new ToolStripItem[] { this.lblFeedback, this.ToolStripProgressBar1, this.ToolStripStatusLabel1 });
            this.StatusStrip1.Location = new Point(0, 551);
            this.StatusStrip1.Name = "StatusStrip1";
            this.StatusStrip1.Size = new Size(707, 22);
            this.StatusStrip1.TabIndex = 2;
            this.StatusStrip1.Text = "StatusStrip1";
            // 
            // lblFeedback
            // 
            this.lblFeedback.Name = "lblFeedback";
            this.lblFeedback.Size = new Size(268, 17);
            this.lblFeedback.Text = "Choose \"New\" to create or \"Open\" to  open an archive";
            // 
            // ToolStripProgressBar1
            // 
            this.ToolStripProgressBar1.Name = "ToolStripProgressBar1";
            this.ToolStripProgressBar1.Size = new Size(100, 16);
            // 
            // ToolStripStatusLabel1
            // 
            this.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1";
            this.ToolStripStatusLabel1.Size = new Size(0, 17);
            // 
            // imgLstTsMenus
            // 
            this.imgLstTsMenus.ImageStream = (ImageListStreamer)resources.GetObject("imgLstTsMenus.ImageStream");
            this.imgLstTsMenus.TransparentColor = Color.Transparent;
            this.imgLstTsMenus.Images.SetKeyName(0, "NewFolder.png");
            this.imgLstTsMenus.Images.SetKeyName(1, "OpenFolder.png");
            this.imgLstTsMenus.Images.SetKeyName(2, "Favorites.png");
            this.imgLstTsMenus.Images.SetKeyName(3, "Add.png");
            this.imgLstTsMenus.Images.SetKeyName(4, "Extract.png");
            this.imgLstTsMenus.Images.SetKeyName(5, "newdocument32.png");
            this.imgLstTsMenus.Images.SetKeyName(6, "open32.png");
            this.imgLstTsMenus.Images.SetKeyName(7, "112_Plus_Green.ico");
            this.imgLstTsMenus.Images.SetKeyName(8, "112_Minus_Orange.ico");
            // 
            // imgLstMsMenu
            // 
            this.imgLstMsMenu.ImageStream = (ImageListStreamer)resources.GetObject("imgLstMsMenu.ImageStream");
            this.imgLstMsMenu.TransparentColor = Color.Transparent;
            this.imgLstMsMenu.Images.SetKeyName(0, "NewFolder.png");
            this.imgLstMsMenu.Images.SetKeyName(1, "OpenFolder.png");
            this.imgLstMsMenu.Images.SetKeyName(2, "Favorites.png");
            this.imgLstMsMenu.Images.SetKeyName(3, "Add.png");
            this.imgLstMsMenu.Images.SetKeyName(4, "Remove.png");
            this.imgLstMsMenu.Images.SetKeyName(5, "Extract.png");
            this.imgLstMsMenu.Images.SetKeyName(6, "newdocument32.png");
            this.imgLstMsMenu.Images.SetKeyName(7, "open32.png");
            this.imgLstMsMenu.Images.SetKeyName(8, "112_Plus_Green.ico");
            this.imgLstMsMenu.Images.SetKeyName(9, "112_Minus_Orange.ico");
            // 
            // ListView1
            // 
            this.ListView1.AllowDrop = true;
            this.ListView1.Columns.AddRange(new ColumnHeader[] { this.colName, this.colType, this.colModified });
            this.ListView1.Dock = DockStyle.Fill;
            this.ListView1.FullRowSelect = true;
            this.ListView1.Location = new Point(0, 88);
            this.ListView1.Name = "ListView1";
            this.ListView1.Size = new Size(707, 463);
            this.ListView1.SmallImageList = this.imgLstFiles;
            this.ListView1.TabIndex = 3;
            this.ListView1.UseCompatibleStateImageBehavior = false;
            this.ListView1.View = View.Details;
            // colName
            // 
            this.colName.Text = "Name";
            this.colName.Width = 250;
            // colType
            // 
            this.colType.Text = "Type";
            this.colType.Width = 250;
            // colModified
            // 
            this.colModified.Text = "Modified";
            this.colModified.Width = 150;
            // imgLstFiles
            // 
            this.imgLstFiles.ColorDepth = ColorDepth.Depth32Bit;
            this.imgLstFiles.ImageSize = new Size(16, 16);
            this.imgLstFiles.TransparentColor = Color.White;
            // ImportLicenseToolStripMenuItem
            // 
            this.ImportLicenseToolStripMenuItem.Name = "ImportLicenseToolStripMenuItem";
            this.ImportLicenseToolStripMenuItem.Size = new Size(216, 22);
            this.ImportLicenseToolStripMenuItem.Text = "Import License";
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new SizeF(6f, 13f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.White;
            this.ClientSize = new Size(707, 573);
            this.Controls.Add(this.ListView1);
            this.Controls.Add(this.StatusStrip1);
            this.Controls.Add(this.ToolStrip1);
            this.Controls.Add(this.MenuStrip1);
            this.DoubleBuffered = true;
            this.Icon = (Icon)resources.GetObject("$this.Icon");
            this.MainMenuStrip = this.MenuStrip1;
            this.Name = "frmMain";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "BriroRel";
            this.MenuStrip1.ResumeLayout(false);
            this.MenuStrip1.PerformLayout();
            this.ToolStrip1.ResumeLayout(false);
            this.ToolStrip1.PerformLayout();
            this.StatusStrip1.ResumeLayout(false);
            this.StatusStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Controls without event handlers use plain auto-properties. MethodImpl Synchronized on a
        /// setter makes each assignment lock the form instance, so concurrent assignments run one
        /// at a time; the getters take no lock.
        /// </summary>
        internal virtual MenuStrip MenuStrip1 { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        internal virtual ToolStrip ToolStrip1 { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        internal virtual StatusStrip StatusStrip1 { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        /// <summary>
        /// Status text label. InitializeComponent gives it the starting prompt that tells the user
        /// to create or open an archive.
        /// </summary>
        internal virtual ToolStripStatusLabel lblFeedback { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        /// <summary>
        /// Backing field for the property below. Assigning this field directly would bypass the
        /// setter and leave DropDownOpening unwired, so code must assign through the property.
        /// </summary>
        private ToolStripMenuItem _FileToolStripMenuItem;

        /// <summary>
        /// Every property with a backing field follows this pattern. InitializeComponent's
        /// assignment runs the setter, which detaches the handler from any previous item and
        /// attaches it to the new one. An item therefore never holds two subscriptions, and a
        /// replaced item no longer calls into this form.
        /// </summary>
        internal virtual ToolStripMenuItem FileToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _FileToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                // The setter builds a fresh delegate on each call, yet the -= below still removes
                // the earlier subscription, because delegates compare equal when their target and
                // method match.
                EventHandler value_event = FileToolStripMenuItem_DropDownOpening;
                // On the first assignment from InitializeComponent the field is null, so nothing
                // is detached then.
                if (_FileToolStripMenuItem is not null)
                {
                    _FileToolStripMenuItem.DropDownOpening -= value_event;
                }

                _FileToolStripMenuItem = value;
                // Assigning null leaves the menu with no handler, because the attach step is
                // skipped.
                if (_FileToolStripMenuItem is not null)
                {
                    // DropDownOpening fires each time the File menu is about to open, before its
                    // items are shown, so the handler sees the form's state at that moment.
                    _FileToolStripMenuItem.DropDownOpening += value_event;
                }
            }
        }

        /// <summary>
        /// Parent of the Actions submenu. It only holds child items and needs no handler of its
        /// own.
        /// </summary>
        internal virtual ToolStripMenuItem ActionsToolStripMenuItem { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        /// <summary>
        /// Both menu image lists are created with the components container, so Dispose frees them
        /// with it. Their keyed images are loaded from the form's resources.
        /// </summary>
        internal virtual ImageList imgLstTsMenus { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        internal virtual ImageList imgLstMsMenu { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        /// <summary>
        /// btnNew, btnOpen, btnAdd and btnExtract are the toolbar buttons. Each setter below wires
        /// Click the same way as the File menu property.
        /// </summary>
        private ToolStripButton _btnNew;

        /// <summary>
        /// Hooks Click to btnNew_Click. The File menu's New item uses its own handler,
        /// mnuFileNew_Click, so changes to one do not reach the other.
        /// </summary>
        internal virtual ToolStripButton btnNew
        {
            [DebuggerNonUserCode()]
            get
            {
                return _btnNew;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = btnNew_Click;
                if (_btnNew is not null)
                {
                    _btnNew.Click -= value_event;
                }

                _btnNew = value;
                if (_btnNew is not null)
                {
                    _btnNew.Click += value_event;
                }
            }
        }

        private ToolStripButton _btnOpen;

        /// <summary>
        /// Wires btnOpen_Click, which is separate from mnuFileOpen_Click on the File menu.
        /// </summary>
        internal virtual ToolStripButton btnOpen
        {
            [DebuggerNonUserCode()]
            get
            {
                return _btnOpen;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = btnOpen_Click;
                if (_btnOpen is not null)
                {
                    _btnOpen.Click -= value_event;
                }

                _btnOpen = value;
                if (_btnOpen is not null)
                {
                    _btnOpen.Click += value_event;
                }
            }
        }

        private ToolStripButton _btnAdd;

        /// <summary>
        /// InitializeComponent starts btnAdd disabled and gives it no image, so btnAdd_Click cannot
        /// run until code enables the button.
        /// </summary>
        internal virtual ToolStripButton btnAdd
        {
            [DebuggerNonUserCode()]
            get
            {
                return _btnAdd;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = btnAdd_Click;
                if (_btnAdd is not null)
                {
                    _btnAdd.Click -= value_event;
                }

                _btnAdd = value;
                if (_btnAdd is not null)
                {
                    _btnAdd.Click += value_event;
                }
            }
        }

        private ToolStripButton _btnExtract;

        /// <summary>
        /// Also starts disabled, so btnExtract_Click cannot be reached from the toolbar until the
        /// button is enabled.
        /// </summary>
        internal virtual ToolStripButton btnExtract
        {
            [DebuggerNonUserCode()]
            get
            {
                return _btnExtract;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = btnExtract_Click;
                if (_btnExtract is not null)
                {
                    _btnExtract.Click -= value_event;
                }

                _btnExtract = value;
                if (_btnExtract is not null)
                {
                    _btnExtract.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _mnuFileNew;

        /// <summary>
        /// The constructor later binds Ctrl+N to this item. A menu shortcut raises the same Click
        /// event, so mnuFileNew_Click handles both the click and the key.
        /// </summary>
        internal virtual ToolStripMenuItem mnuFileNew
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuFileNew;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = mnuFileNew_Click;
                if (_mnuFileNew is not null)
                {
                    _mnuFileNew.Click -= value_event;
                }

                _mnuFileNew = value;
                if (_mnuFileNew is not null)
                {
                    _mnuFileNew.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _mnuFileOpen;

        /// <summary>
        /// The constructor binds Ctrl+O, which routes the key combination to mnuFileOpen_Click.
        /// </summary>
        internal virtual ToolStripMenuItem mnuFileOpen
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuFileOpen;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = mnuFileOpen_Click;
                if (_mnuFileOpen is not null)
                {
                    _mnuFileOpen.Click -= value_event;
                }

                _mnuFileOpen = value;
                if (_mnuFileOpen is not null)
                {
                    _mnuFileOpen.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _mnuFileClose;

        /// <summary>
        /// The constructor binds Ctrl+L, so the key raises mnuFileClose_Click.
        /// </summary>
        internal virtual ToolStripMenuItem mnuFileClose
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuFileClose;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = mnuFileClose_Click;
                if (_mnuFileClose is not null)
                {
                    _mnuFileClose.Click -= value_event;
                }

                _mnuFileClose = value;
                if (_mnuFileClose is not null)
                {
                    _mnuFileClose.Click += value_event;
                }
            }
        }

        /// <summary>
        /// Separator between Close and Exit in the File menu. It needs no handler.
        /// </summary>
        internal virtual ToolStripSeparator ToolStripMenuItem1 { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        private ToolStripMenuItem _mnuFileExit;

        /// <summary>
        /// The constructor binds Alt+F4 to this item as a menu shortcut, so pressing it raises this
        /// Click event.
        /// </summary>
        internal virtual ToolStripMenuItem mnuFileExit
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuFileExit;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = mnuFileExit_Click;
                if (_mnuFileExit is not null)
                {
                    _mnuFileExit.Click -= value_event;
                }

                _mnuFileExit = value;
                if (_mnuFileExit is not null)
                {
                    _mnuFileExit.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _mnuActionsAdd;

        /// <summary>
        /// The constructor binds Ctrl+A, so the key raises mnuActionsAdd_Click.
        /// </summary>
        internal virtual ToolStripMenuItem mnuActionsAdd
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuActionsAdd;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = mnuActionsAdd_Click;
                if (_mnuActionsAdd is not null)
                {
                    _mnuActionsAdd.Click -= value_event;
                }

                _mnuActionsAdd = value;
                if (_mnuActionsAdd is not null)
                {
                    _mnuActionsAdd.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _mnuActionsDelete;

        /// <summary>
        /// The constructor binds Ctrl+D to this item.
        /// </summary>
        internal virtual ToolStripMenuItem mnuActionsDelete
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuActionsDelete;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = mnuActionsDelete_Click;
                if (_mnuActionsDelete is not null)
                {
                    _mnuActionsDelete.Click -= value_event;
                }

                _mnuActionsDelete = value;
                if (_mnuActionsDelete is not null)
                {
                    _mnuActionsDelete.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _mnuActionsExtract;

        /// <summary>
        /// The constructor binds Ctrl+E. The toolbar's Extract button uses a separate handler,
        /// btnExtract_Click.
        /// </summary>
        internal virtual ToolStripMenuItem mnuActionsExtract
        {
            [DebuggerNonUserCode()]
            get
            {
                return _mnuActionsExtract;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = mnuActionsExtract_Click;
                if (_mnuActionsExtract is not null)
                {
                    _mnuActionsExtract.Click -= value_event;
                }

                _mnuActionsExtract = value;
                if (_mnuActionsExtract is not null)
                {
                    _mnuActionsExtract.Click += value_event;
                }
            }
        }

        private ListView _ListView1;

        /// <summary>
        /// Three events move together in the setter. All three must be detached before the list is
        /// replaced, or the old list would keep calling into the form.
        /// </summary>
        internal virtual ListView ListView1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _ListView1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                // SelectedIndexChanged fires once for each item whose selection changes. Moving a
                // single selection from one item to another raises it twice, once for the deselect
                // and once for the select.
                EventHandler value_event = ListView1_SelectedIndexChanged;
                // ItemDrag fires when the user starts dragging an item out of the list.
                ItemDragEventHandler value_event1 = ListView1_ItemDrag;
                // ColumnWidthChanged fires after a column width changes, including when the user
                // resizes the Name, Type and Modified columns, which InitializeComponent sets to
                // 250, 250 and 150 pixels.
                ColumnWidthChangedEventHandler value_event2 = ListView1_ColumnWidthChanged;
                if (_ListView1 is not null)
                {
                    _ListView1.SelectedIndexChanged -= value_event;
                    _ListView1.ItemDrag -= value_event1;
                    _ListView1.ColumnWidthChanged -= value_event2;
                }

                _ListView1 = value;
                if (_ListView1 is not null)
                {
                    _ListView1.SelectedIndexChanged += value_event;
                    _ListView1.ItemDrag += value_event1;
                    _ListView1.ColumnWidthChanged += value_event2;
                }
            }
        }

        internal virtual ColumnHeader colName { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        internal virtual ColumnHeader colType { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        internal virtual ColumnHeader colModified { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        /// <summary>
        /// Small-image list for the file view: 16 by 16 pixels, 32-bit colour, with white treated
        /// as transparent. It is empty after InitializeComponent, so images must be added before
        /// items refer to them by index or key.
        /// </summary>
        internal virtual ImageList imgLstFiles { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        private ToolStripMenuItem _SetPasswordToolStripMenuItem;

        /// <summary>
        /// Starts disabled in InitializeComponent. A disabled menu item ignores its shortcut, so
        /// the Ctrl+P bound in the constructor has no effect until the item is enabled.
        /// </summary>
        internal virtual ToolStripMenuItem SetPasswordToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _SetPasswordToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = SetPasswordToolStripMenuItem_Click;
                if (_SetPasswordToolStripMenuItem is not null)
                {
                    _SetPasswordToolStripMenuItem.Click -= value_event;
                }

                _SetPasswordToolStripMenuItem = value;
                if (_SetPasswordToolStripMenuItem is not null)
                {
                    _SetPasswordToolStripMenuItem.Click += value_event;
                }
            }
        }

        internal virtual ToolStripMenuItem OptionsToolStripMenuItem { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        internal virtual ToolStripMenuItem EncryptionToolStripMenuItem { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        private ToolStripMenuItem _MinimumToolStripMenuItem;

        /// <summary>
        /// In the Encryption submenu this item's caption is "Compatible". DefaultToolStripMenuItem
        /// shows "AES128" and MaximumToolStripMenuItem shows "AES256", so names and captions do not
        /// match.
        /// </summary>
        internal virtual ToolStripMenuItem MinimumToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _MinimumToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = MinimumToolStripMenuItem_Click;
                if (_MinimumToolStripMenuItem is not null)
                {
                    _MinimumToolStripMenuItem.Click -= value_event;
                }

                _MinimumToolStripMenuItem = value;
                if (_MinimumToolStripMenuItem is not null)
                {
                    _MinimumToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _DefaultToolStripMenuItem;

        /// <summary>
        /// Caption "AES128", the middle entry of the Encryption submenu.
        /// </summary>
        internal virtual ToolStripMenuItem DefaultToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _DefaultToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = DefaultToolStripMenuItem_Click;
                if (_DefaultToolStripMenuItem is not null)
                {
                    _DefaultToolStripMenuItem.Click -= value_event;
                }

                _DefaultToolStripMenuItem = value;
                if (_DefaultToolStripMenuItem is not null)
                {
                    _DefaultToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _MaximumToolStripMenuItem;

        /// <summary>
        /// Caption "AES256", the last entry of the Encryption submenu.
        /// </summary>
        internal virtual ToolStripMenuItem MaximumToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _MaximumToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = MaximumToolStripMenuItem_Click;
                if (_MaximumToolStripMenuItem is not null)
                {
                    _MaximumToolStripMenuItem.Click -= value_event;
                }

                _MaximumToolStripMenuItem = value;
                if (_MaximumToolStripMenuItem is not null)
                {
                    _MaximumToolStripMenuItem.Click += value_event;
                }
            }
        }

        internal virtual ToolStripMenuItem CompressionToolStripMenuItem { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        private ToolStripMenuItem _NoneToolStripMenuItem;

        /// <summary>
        /// First entry of the Compression submenu, captioned "None".
        /// </summary>
        internal virtual ToolStripMenuItem NoneToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _NoneToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = NoneToolStripMenuItem_Click;
                if (_NoneToolStripMenuItem is not null)
                {
                    _NoneToolStripMenuItem.Click -= value_event;
                }

                _NoneToolStripMenuItem = value;
                if (_NoneToolStripMenuItem is not null)
                {
                    _NoneToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _MinToolStripMenuItem;

        /// <summary>
        /// Caption "Best Performance" in the Compression submenu, not a minimum as the name
        /// suggests.
        /// </summary>
        internal virtual ToolStripMenuItem MinToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _MinToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = MinToolStripMenuItem_Click;
                if (_MinToolStripMenuItem is not null)
                {
                    _MinToolStripMenuItem.Click -= value_event;
                }

                _MinToolStripMenuItem = value;
                if (_MinToolStripMenuItem is not null)
                {
                    _MinToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _DefaultToolStripMenuItem1;

        /// <summary>
        /// Compression "Default" entry. The suffix 1 tells it apart from the Encryption submenu's
        /// DefaultToolStripMenuItem, which has its own handler.
        /// </summary>
        internal virtual ToolStripMenuItem DefaultToolStripMenuItem1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _DefaultToolStripMenuItem1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = DefaultToolStripMenuItem1_Click;
                if (_DefaultToolStripMenuItem1 is not null)
                {
                    _DefaultToolStripMenuItem1.Click -= value_event;
                }

                _DefaultToolStripMenuItem1 = value;
                if (_DefaultToolStripMenuItem1 is not null)
                {
                    _DefaultToolStripMenuItem1.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _MaximumToolStripMenuItem1;

        /// <summary>
        /// Compression "Maximum" entry. The suffix 1 tells it apart from the Encryption submenu's
        /// "AES256" item.
        /// </summary>
        internal virtual ToolStripMenuItem MaximumToolStripMenuItem1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _MaximumToolStripMenuItem1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = MaximumToolStripMenuItem1_Click;
                if (_MaximumToolStripMenuItem1 is not null)
                {
                    _MaximumToolStripMenuItem1.Click -= value_event;
                }

                _MaximumToolStripMenuItem1 = value;
                if (_MaximumToolStripMenuItem1 is not null)
                {
                    _MaximumToolStripMenuItem1.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _EncryptWithCertificateToolStripMenuItem;

        /// <summary>
        /// Starts disabled in InitializeComponent, like Set Password, so
        /// EncryptWithCertificateToolStripMenuItem_Click cannot run until the item is enabled.
        /// </summary>
        internal virtual ToolStripMenuItem EncryptWithCertificateToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _EncryptWithCertificateToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = EncryptWithCertificateToolStripMenuItem_Click;
                if (_EncryptWithCertificateToolStripMenuItem is not null)
                {
                    _EncryptWithCertificateToolStripMenuItem.Click -= value_event;
                }

                _EncryptWithCertificateToolStripMenuItem = value;
                if (_EncryptWithCertificateToolStripMenuItem is not null)
                {
                    _EncryptWithCertificateToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _ExtractAllToolStripMenuItem;

        /// <summary>
        /// The "Extract all" item in the Actions menu. It has no shortcut.
        /// </summary>
        internal virtual ToolStripMenuItem ExtractAllToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _ExtractAllToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = ExtractAllToolStripMenuItem_Click;
                if (_ExtractAllToolStripMenuItem is not null)
                {
                    _ExtractAllToolStripMenuItem.Click -= value_event;
                }

                _ExtractAllToolStripMenuItem = value;
                if (_ExtractAllToolStripMenuItem is not null)
                {
                    _ExtractAllToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _AddFolderToolStripMenuItem;

        /// <summary>
        /// The constructor binds Ctrl+F to this "Add Folder" item.
        /// </summary>
        internal virtual ToolStripMenuItem AddFolderToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _AddFolderToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = AddFolderToolStripMenuItem_Click;
                if (_AddFolderToolStripMenuItem is not null)
                {
                    _AddFolderToolStripMenuItem.Click -= value_event;
                }

                _AddFolderToolStripMenuItem = value;
                if (_AddFolderToolStripMenuItem is not null)
                {
                    _AddFolderToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _ExcludePathToolStripMenuItem;

        /// <summary>
        /// The "Exclude Path" entry, the last item of the Options menu.
        /// </summary>
        internal virtual ToolStripMenuItem ExcludePathToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _ExcludePathToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = ExcludePathToolStripMenuItem_Click;
                if (_ExcludePathToolStripMenuItem is not null)
                {
                    _ExcludePathToolStripMenuItem.Click -= value_event;
                }

                _ExcludePathToolStripMenuItem = value;
                if (_ExcludePathToolStripMenuItem is not null)
                {
                    _ExcludePathToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _TestToolStripMenuItem;

        /// <summary>
        /// Hidden with Visible = false and given no shortcut, so the menu offers no way to raise
        /// this Click event.
        /// </summary>
        internal virtual ToolStripMenuItem TestToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _TestToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = TestToolStripMenuItem_Click;
                if (_TestToolStripMenuItem is not null)
                {
                    _TestToolStripMenuItem.Click -= value_event;
                }

                _TestToolStripMenuItem = value;
                if (_TestToolStripMenuItem is not null)
                {
                    _TestToolStripMenuItem.Click += value_event;
                }
            }
        }

        /// <summary>
        /// Progress bar in the status strip, 100 pixels wide, between the feedback label and the
        /// second label. Its range is left at the default of 0 to 100.
        /// </summary>
        internal virtual ToolStripProgressBar ToolStripProgressBar1 { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        /// <summary>
        /// Second status label. It is created with zero width and no text.
        /// </summary>
        internal virtual ToolStripStatusLabel ToolStripStatusLabel1 { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        internal virtual ToolStripMenuItem InfoToolStripMenuItem { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        private ToolStripMenuItem _SelravioWebPageToolStripMenuItem;

        /// <summary>
        /// The constructor binds F1 to this item. ShortcutKeys accepts a function key without a
        /// modifier, whereas a bare letter would be rejected with an exception.
        /// </summary>
        internal virtual ToolStripMenuItem SelravioWebPageToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _SelravioWebPageToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = SelravioWebPageToolStripMenuItem_Click;
                if (_SelravioWebPageToolStripMenuItem is not null)
                {
                    _SelravioWebPageToolStripMenuItem.Click -= value_event;
                }

                _SelravioWebPageToolStripMenuItem = value;
                if (_SelravioWebPageToolStripMenuItem is not null)
                {
                    _SelravioWebPageToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _SelravioBlogToolStripMenuItem;

        internal virtual ToolStripMenuItem SelravioBlogToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _SelravioBlogToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = SelravioBlogToolStripMenuItem_Click;
                if (_SelravioBlogToolStripMenuItem is not null)
                {
                    _SelravioBlogToolStripMenuItem.Click -= value_event;
                }

                _SelravioBlogToolStripMenuItem = value;
                if (_SelravioBlogToolStripMenuItem is not null)
                {
                    _SelravioBlogToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _SelravioSecureZIPBlogToolStripMenuItem;

        /// <summary>
        /// An Info menu item with no shortcut.
        /// </summary>
        internal virtual ToolStripMenuItem SelravioSecureZIPBlogToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _SelravioSecureZIPBlogToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = SelravioSecureZIPBlogToolStripMenuItem_Click;
                if (_SelravioSecureZIPBlogToolStripMenuItem is not null)
                {
                    _SelravioSecureZIPBlogToolStripMenuItem.Click -= value_event;
                }

                _SelravioSecureZIPBlogToolStripMenuItem = value;
                if (_SelravioSecureZIPBlogToolStripMenuItem is not null)
                {
                    _SelravioSecureZIPBlogToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _SelravioHarddiskEncryptionToolStripMenuItem;

        /// <summary>
        /// An Info menu item with no shortcut.
        /// </summary>
        internal virtual ToolStripMenuItem SelravioHarddiskEncryptionToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _SelravioHarddiskEncryptionToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = SelravioHarddiskEncryptionToolStripMenuItem_Click;
                if (_SelravioHarddiskEncryptionToolStripMenuItem is not null)
                {
                    _SelravioHarddiskEncryptionToolStripMenuItem.Click -= value_event;
                }

                _SelravioHarddiskEncryptionToolStripMenuItem = value;
                if (_SelravioHarddiskEncryptionToolStripMenuItem is not null)
                {
                    _SelravioHarddiskEncryptionToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _SelravioSmartcardMiddlewareToolStripMenuItem;

        /// <summary>
        /// An Info menu item with no shortcut.
        /// </summary>
        internal virtual ToolStripMenuItem SelravioSmartcardMiddlewareToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _SelravioSmartcardMiddlewareToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = SelravioSmartcardMiddlewareToolStripMenuItem_Click;
                if (_SelravioSmartcardMiddlewareToolStripMenuItem is not null)
                {
                    _SelravioSmartcardMiddlewareToolStripMenuItem.Click -= value_event;
                }

                _SelravioSmartcardMiddlewareToolStripMenuItem = value;
                if (_SelravioSmartcardMiddlewareToolStripMenuItem is not null)
                {
                    _SelravioSmartcardMiddlewareToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _BZip2ToolStripMenuItem;

        /// <summary>
        /// Last Compression entry. Its tooltip warns that this mode has no encryption and is
        /// incompatible with other tools.
        /// </summary>
        internal virtual ToolStripMenuItem BZip2ToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _BZip2ToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = BZip2ToolStripMenuItem_Click;
                if (_BZip2ToolStripMenuItem is not null)
                {
                    _BZip2ToolStripMenuItem.Click -= value_event;
                }

                _BZip2ToolStripMenuItem = value;
                if (_BZip2ToolStripMenuItem is not null)
                {
                    _BZip2ToolStripMenuItem.Click += value_event;
                }
            }
        }

        /// <summary>
        /// Top-level "Split to volumes" menu holding eight size entries. It needs no handler of its
        /// own.
        /// </summary>
        internal virtual ToolStripMenuItem ZipfileSizeToolStripMenuItem { [DebuggerNonUserCode()]
        get; [MethodImpl(MethodImplOptions.Synchronized)]
        [DebuggerNonUserCode()]
        set; }

        private ToolStripMenuItem _UnlimitedToolStripMenuItem;

        /// <summary>
        /// The "unlimited" entry, first in the volume menu.
        /// </summary>
        internal virtual ToolStripMenuItem UnlimitedToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _UnlimitedToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = UnlimitedToolStripMenuItem_Click;
                if (_UnlimitedToolStripMenuItem is not null)
                {
                    _UnlimitedToolStripMenuItem.Click -= value_event;
                }

                _UnlimitedToolStripMenuItem = value;
                if (_UnlimitedToolStripMenuItem is not null)
                {
                    _UnlimitedToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _MBToolStripMenuItem;

        /// <summary>
        /// Caption "5 MB". MBToolStripMenuItem1 is "100 MB" and MBToolStripMenuItem2 is "650 MB",
        /// so the numeric suffixes do not follow the sizes.
        /// </summary>
        internal virtual ToolStripMenuItem MBToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _MBToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = MBToolStripMenuItem_Click;
                if (_MBToolStripMenuItem is not null)
                {
                    _MBToolStripMenuItem.Click -= value_event;
                }

                _MBToolStripMenuItem = value;
                if (_MBToolStripMenuItem is not null)
                {
                    _MBToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _MBToolStripMenuItem1;

        /// <summary>
        /// Caption "100 MB".
        /// </summary>
        internal virtual ToolStripMenuItem MBToolStripMenuItem1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _MBToolStripMenuItem1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = MBToolStripMenuItem1_Click;
                if (_MBToolStripMenuItem1 is not null)
                {
                    _MBToolStripMenuItem1.Click -= value_event;
                }

                _MBToolStripMenuItem1 = value;
                if (_MBToolStripMenuItem1 is not null)
                {
                    _MBToolStripMenuItem1.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _MBToolStripMenuItem2;

        /// <summary>
        /// Caption "650 MB".
        /// </summary>
        internal virtual ToolStripMenuItem MBToolStripMenuItem2
        {
            [DebuggerNonUserCode()]
            get
            {
                return _MBToolStripMenuItem2;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = MBToolStripMenuItem2_Click;
                if (_MBToolStripMenuItem2 is not null)
                {
                    _MBToolStripMenuItem2.Click -= value_event;
                }

                _MBToolStripMenuItem2 = value;
                if (_MBToolStripMenuItem2 is not null)
                {
                    _MBToolStripMenuItem2.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _GBToolStripMenuItem;

        /// <summary>
        /// Caption "1 GB". GBToolStripMenuItem1 is "4 GB", GBToolStripMenuItem2 is "4.7 GB" and
        /// GBToolStripMenuItem3 is "8.5 GB".
        /// </summary>
        internal virtual ToolStripMenuItem GBToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _GBToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = GBToolStripMenuItem_Click;
                if (_GBToolStripMenuItem is not null)
                {
                    _GBToolStripMenuItem.Click -= value_event;
                }

                _GBToolStripMenuItem = value;
                if (_GBToolStripMenuItem is not null)
                {
                    _GBToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _GBToolStripMenuItem1;

        internal virtual ToolStripMenuItem GBToolStripMenuItem1
        {
            [DebuggerNonUserCode()]
            get
            {
                return _GBToolStripMenuItem1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = GBToolStripMenuItem1_Click;
                if (_GBToolStripMenuItem1 is not null)
                {
                    _GBToolStripMenuItem1.Click -= value_event;
                }

                _GBToolStripMenuItem1 = value;
                if (_GBToolStripMenuItem1 is not null)
                {
                    _GBToolStripMenuItem1.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _GBToolStripMenuItem2;

        internal virtual ToolStripMenuItem GBToolStripMenuItem2
        {
            [DebuggerNonUserCode()]
            get
            {
                return _GBToolStripMenuItem2;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = GBToolStripMenuItem2_Click;
                if (_GBToolStripMenuItem2 is not null)
                {
                    _GBToolStripMenuItem2.Click -= value_event;
                }

                _GBToolStripMenuItem2 = value;
                if (_GBToolStripMenuItem2 is not null)
                {
                    _GBToolStripMenuItem2.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _GBToolStripMenuItem3;

        internal virtual ToolStripMenuItem GBToolStripMenuItem3
        {
            [DebuggerNonUserCode()]
            get
            {
                return _GBToolStripMenuItem3;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = GBToolStripMenuItem3_Click;
                if (_GBToolStripMenuItem3 is not null)
                {
                    _GBToolStripMenuItem3.Click -= value_event;
                }

                _GBToolStripMenuItem3 = value;
                if (_GBToolStripMenuItem3 is not null)
                {
                    _GBToolStripMenuItem3.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _CreateCertificateToolStripMenuItem;

        /// <summary>
        /// Top-level menu bar item with no dropdown, so clicking it on the bar raises Click
        /// directly.
        /// </summary>
        internal virtual ToolStripMenuItem CreateCertificateToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _CreateCertificateToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = CreateCertificateToolStripMenuItem_Click;
                if (_CreateCertificateToolStripMenuItem is not null)
                {
                    _CreateCertificateToolStripMenuItem.Click -= value_event;
                }

                _CreateCertificateToolStripMenuItem = value;
                if (_CreateCertificateToolStripMenuItem is not null)
                {
                    _CreateCertificateToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _DONATEToolStripMenuItem;

        /// <summary>
        /// Hidden with Visible = false and given no shortcut, so users cannot reach this handler
        /// through the menu.
        /// </summary>
        internal virtual ToolStripMenuItem DONATEToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _DONATEToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = DONATEToolStripMenuItem_Click;
                if (_DONATEToolStripMenuItem is not null)
                {
                    _DONATEToolStripMenuItem.Click -= value_event;
                }

                _DONATEToolStripMenuItem = value;
                if (_DONATEToolStripMenuItem is not null)
                {
                    _DONATEToolStripMenuItem.Click += value_event;
                }
            }
        }

        private ToolStripMenuItem _ImportLicenseToolStripMenuItem;

        /// <summary>
        /// Last entry in the Info dropdown, although InitializeComponent creates it after all other
        /// controls.
        /// </summary>
        internal virtual ToolStripMenuItem ImportLicenseToolStripMenuItem
        {
            [DebuggerNonUserCode()]
            get
            {
                return _ImportLicenseToolStripMenuItem;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                EventHandler value_event = ImportLicenseToolStripMenuItem_Click;
                if (_ImportLicenseToolStripMenuItem is not null)
                {
                    _ImportLicenseToolStripMenuItem.Click -= value_event;
                }

                _ImportLicenseToolStripMenuItem = value;
                if (_ImportLicenseToolStripMenuItem is not null)
                {
                    _ImportLicenseToolStripMenuItem.Click += value_event;
                }
            }
        }

        /// <summary>
        /// Backing field for the archive object. Writing to it directly would skip the progress
        /// wiring done in the setter.
        /// </summary>
        private BriroRel.BriroRel _AZipFile;

        /// <summary>
        /// The setter hooks SaveProgress and ExtractProgress. Replacing the archive detaches both
        /// events from the previous object, so only the current archive's progress reaches this
        /// form. The setter does not dispose the previous object, and assigning null just unwires
        /// it.
        /// </summary>
        private BriroRel.BriroRel AZipFile
        {
            [DebuggerNonUserCode()]
            get
            {
                return _AZipFile;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            set
            {
                // Both delegates are rebuilt on every set. Removal still works because delegate
                // equality compares target and method.
                BriroRel.BriroRel.SaveProgressEventHandler value_event = AZipFile_SaveProgress;
                BriroRel.BriroRel.ExtractProgressEventHandler value_event1 = AZipFile_ExtractProgress;
                if (_AZipFile is not null)
                {
                    _AZipFile.SaveProgress -= value_event;
                    _AZipFile.ExtractProgress -= value_event1;
                }

                _AZipFile = value;
                if (_AZipFile is not null)
                {
                    _AZipFile.SaveProgress += value_event;
                    _AZipFile.ExtractProgress += value_event1;
                }
            }
        }
        /// <summary>
        /// Compression and Encryption both start at -1 rather than 0, so a zero assigned later can
        /// be told apart from the initial state.
        /// </summary>
        private int Compression = -1;
        private int Encryption = -1;
        /// <summary>
        /// Flags and path strings start false or empty rather than null, so they can be read before
        /// any handler sets them.
        /// </summary>
        private bool LoadingGUI = false;
        private string Encryptedfile = "";
        private bool AddingFolder2Archive = false;
        private string TempPath = "";
        private string TempURI = "";
        /// <summary>
        /// Starts false. It is an ordinary field with no synchronization, read and written on the
        /// UI thread.
        /// </summary>
        private bool IsDragging = false;
        /// <summary>
        /// Start as empty strings rather than null.
        /// </summary>
        private string CMDFilename = "";
        private string CMDPath = "";

        // icon functions
        private Icon LastIcon = null;
        /// <summary>
        /// Starts empty, while LastIcon above starts null. Together they form the initial state of
        /// the icon fields.
        /// </summary>
        private string lastIconFilePath = "";
        /// <summary>
        /// Encrypts a fixed string with certificates obtained through Crypto.get_AllChoosenCerts,
        /// then decrypts the bytes with Crypto.DecryptWithCerts. The menu item that raises this is
        /// hidden.
        /// </summary>
        private void TestToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string message = "hannah";

            byte[] encmsg = Crypto.EncryptWithCerts(message, Crypto.get_AllChoosenCerts("11", false));

            string decrypted = Crypto.DecryptWithCerts(encmsg);
        }

        /// <summary>
        /// A long holds values beyond int.MaxValue (2,147,483,647). For example, 4 GB in bytes is
        /// 4,294,967,296. It is 0 until assigned.
        /// </summary>
        private long MaxOutputSegmentSize;

        /// <summary>
        /// Wired to Disposed in the constructor. Without this removal the application's message
        /// loop would keep a reference to the form and go on passing messages to its filter after
        /// disposal.
        /// </summary>
        private void frmMain_Disposed(object sender, EventArgs e)
        {
            // This only works if the system still has the formmessagefilter in place
            // When the form gets disposed, remove the filter from the message que
            System.Windows.Forms.Application.RemoveMessageFilter(this);
        }

        /// <summary>
        /// Starts false, and the constructor does not change it.
        /// </summary>
        private bool Licensed = false;
        /// <summary>
        /// Set in the constructor from the LicenseKey user setting.
        /// </summary>
        private string License;
        /// <summary>
        /// Set to an empty string in the constructor rather than left null.
        /// </summary>
        private string mCurrentZip;
        /// <summary>
        /// Order matters here. Event hooks and settings come first, then InitializeComponent builds
        /// the controls, and only then does the code touch controls and the window handle, because
        /// mnuFileOpen and the other items are null until InitializeComponent runs.
        /// </summary>
        public frmMain() : base()
        {
            // Load fires only when the form is first shown, so hooking it before
            // InitializeComponent is early enough.
            Load += new EventHandler(frmMain_Load);
            this.Disposed += new EventHandler(frmMain_Disposed);
            exeName = LiceHelper.CallingExeName;

            // Reads the stored licence key from application settings. The value may be empty if
            // none has been saved.
            License = My.MySettingsProperty.Settings.LicenseKey;
            mCurrentZip = string.Empty;

            // Assigning each control property here runs the setters above, which is what attaches
            // every Click, DropDownOpening and progress handler.
            InitializeComponent();
            // Any exception ends this block at that point. The remaining shortcut bindings and
            // PrepVirtual are skipped, and construction still completes.
            try
            {
                // Once added, every message posted to this thread's queue passes through this
                // form's PreFilterMessage before it is dispatched. The shell posts WM_DROPFILES,
                // so dropped files reach the filter this way.
                System.Windows.Forms.Application.AddMessageFilter(this);
                // Reading this.Handle creates the window handle now if it does not exist yet.
                // DragAcceptFiles then marks that window as a drop target, so the shell sends it
                // WM_DROPFILES.
                DragAcceptFiles(this.Handle, true);

                // For each item below, ShortcutKeyDisplayString sets the text shown beside the
                // item, and ShortcutKeys sets the keys that actually raise its Click. The two are
                // independent, so editing one does not update the other.
                mnuFileOpen.ShortcutKeyDisplayString = "CTRL-O";
                mnuFileOpen.ShowShortcutKeys = true;
                mnuFileOpen.ShortcutKeys = Keys.O | Keys.Control;
                mnuFileNew.ShortcutKeyDisplayString = "CTRL-N";
                mnuFileNew.ShowShortcutKeys = true;
                mnuFileNew.ShortcutKeys = Keys.N | Keys.Control;
                SelravioBlogToolStripMenuItem.ShortcutKeyDisplayString = "CTRL-I";
                SelravioBlogToolStripMenuItem.ShowShortcutKeys = true;
                SelravioBlogToolStripMenuItem.ShortcutKeys = Keys.I | Keys.Control;
                mnuActionsAdd.ShortcutKeyDisplayString = "CTRL-A";
                mnuActionsAdd.ShowShortcutKeys = true;
                mnuActionsAdd.ShortcutKeys = Keys.A | Keys.Control;
                mnuActionsDelete.ShortcutKeyDisplayString = "CTRL-D";
                mnuActionsDelete.ShowShortcutKeys = true;
                mnuActionsDelete.ShortcutKeys = Keys.D | Keys.Control;
                AddFolderToolStripMenuItem.ShortcutKeyDisplayString = "CTRL-F";
                AddFolderToolStripMenuItem.ShowShortcutKeys = true;
                AddFolderToolStripMenuItem.ShortcutKeys = Keys.F | Keys.Control;
                mnuFileExit.ShortcutKeyDisplayString = "ALT-F4";
                mnuFileExit.ShowShortcutKeys = true;
                // Alt+F4 is bound as a menu shortcut on Exit, so the key raises mnuFileExit_Click.
                mnuFileExit.ShortcutKeys = Keys.F4 | Keys.Alt;
                mnuActionsExtract.ShortcutKeyDisplayString = "CTRL-E";
                mnuActionsExtract.ShowShortcutKeys = true;
                mnuActionsExtract.ShortcutKeys = Keys.E | Keys.Control;
                mnuFileClose.ShortcutKeyDisplayString = "CTRL-L";
                mnuFileClose.ShowShortcutKeys = true;
                mnuFileClose.ShortcutKeys = Keys.L | Keys.Control;
                SelravioWebPageToolStripMenuItem.ShortcutKeyDisplayString = "F1";
                SelravioWebPageToolStripMenuItem.ShowShortcutKeys = true;
                // A function key is valid alone as a shortcut, so F1 needs no modifier.
                SelravioWebPageToolStripMenuItem.ShortcutKeys = Keys.F1;
                SetPasswordToolStripMenuItem.ShortcutKeyDisplayString = "CTRL-P";
                SetPasswordToolStripMenuItem.ShowShortcutKeys = true;
                // The item is disabled at this point, so Ctrl+P does nothing until it is enabled.
                SetPasswordToolStripMenuItem.ShortcutKeys = Keys.P | Keys.Control;

                // Runs last and only if every step above succeeded, because an earlier exception
                // jumps to the catch.
                PlainHelper.PrepVirtual();
            }
            catch (Exception)
            {
            }
        }

    }
}
