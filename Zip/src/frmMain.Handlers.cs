/*
 * The working half of the main window: the handlers that the designer half wires, and the few
 * methods they share to open, add, delete and extract, so that each job also runs without a
 * dialog.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Windows.Forms;
using Ionic.Zip;
using Ionic.Zlib;
using Microsoft.VisualBasic;

namespace Zip
{
    public partial class frmMain
    {
        private const string ZipFilter = "ZIP Archive (*.zip)|*.zip|All files (*.*)|*.*";

        /// <summary>
        /// Runs once as the window loads: it restores the saved column widths, prepares the temp
        /// folder and the fallback start folder, and disables the archive actions. It then opens a
        /// .zip named as the first command-line argument.
        /// </summary>
        private void frmMain_Load(object sender, EventArgs e)
        {
            // Restoring the widths raises ColumnWidthChanged, which must not save them again.
            LoadingGUI = true;
            // An empty setting splits into one empty piece, so with three columns the count check
            // skips it and the designer's widths stay. For example "123,80,90" with three columns
            // sets all three, in column order.
            string[] widths = My.MySettingsProperty.Settings.ColumnWidths.Split(',');
            if (widths.Length == ListView1.Columns.Count)
            {
                for (int i = 0; i < widths.Length; i++)
                {
                    // Each piece is read as a whole number of pixels for the column at the same
                    // position.
                    ListView1.Columns[i].Width = int.Parse(widths[i]);
                }
            }
            // Cleared only after every width is set, so ColumnWidthChanged saves again only for
            // changes made from here on.
            LoadingGUI = false;

            TempPath = Path.Combine(Path.GetTempPath(), "BriroRel");
            Directory.CreateDirectory(TempPath);
            // StartFolder falls back to this while CurrentDirectoryCache is empty.
            UserFolderCache = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
            EnableArchiveActions(false);

            // The argument must end in .zip, in any case, and must exist. Anything else leaves the
            // window with no archive open.
            if (CommandLineArgs.Count > 0 && CommandLineArgs[0].EndsWith(".zip", StringComparison.OrdinalIgnoreCase) && File.Exists(CommandLineArgs[0]))
            {
                // The path is split into folder and name, kept in CMDPath and CMDFilename, and
                // joined again, so a relative argument opens as a full path.
                CMDPath = Path.GetDirectoryName(Path.GetFullPath(CommandLineArgs[0]));
                CMDFilename = Path.GetFileName(CommandLineArgs[0]);
                OpenArchive(Path.Combine(CMDPath, CMDFilename));
            }
        }

        // The archive jobs

        /// <summary>Starts an empty archive at Filename, replacing a file that is there.</summary>
        internal void NewArchive(string Filename)
        {
            // Closing first releases the open archive's file, so Filename can be deleted even when
            // it is the archive now open. File.Delete does nothing when no file is there.
            CloseArchive();
            File.Delete(Filename);
            // With the file gone, the engine starts an empty archive, and SaveArchive writes it so
            // an empty zip exists on disk at once.
            OpenArchive(Filename);
            SaveArchive();
        }

        /// <summary>Opens the archive at Filename, or starts a new one there, and lists it.</summary>
        internal void OpenArchive(string Filename)
        {
            // Every open starts from the closed state, so the list, title and password of an
            // earlier archive never carry over.
            CloseArchive();
            AZipFile = new BriroRel.BriroRel(Filename);
            mCurrentZip = Filename;
            // From now on StartFolder makes the dialogs start in the archive's folder.
            CurrentDirectoryCache = Path.GetDirectoryName(Path.GetFullPath(Filename));
            Text = AppTitle + " - " + Path.GetFileName(Filename);
            EnableArchiveActions(true);
            RefreshList();
            // Runs last, after the list is shown, so an archive whose comment holds a
            // certificate-encrypted password gets that password as it opens.
            UnlockWithCertificate();
        }

        /// <summary>
        /// With no archive open, the ?. skips Dispose and the rest still resets the window, the
        /// title and Encryptedfile.
        /// </summary>
        internal void CloseArchive()
        {
            AZipFile?.Dispose();
            AZipFile = null;
            mCurrentZip = string.Empty;
            Encryptedfile = "";
            ListView1.Items.Clear();
            EnableArchiveActions(false);
            Text = AppTitle;
        }

        /// <summary>Adds files, and the files under folders, with the chosen options, and saves.</summary>
        internal void AddFiles(IEnumerable<string> Paths)
        {
            // Each path is expanded: a folder becomes every file beneath it, in all sub-folders,
            // and any other path stays one file. For example, tree holding one.txt and sub/one.txt
            // gives two files. UpdateFile replaces an entry of the same name rather than adding a
            // second one.
            foreach (string file in Paths.SelectMany(p => Directory.Exists(p) ? Directory.GetFiles(p, "*", SearchOption.AllDirectories) : new[] { p }))
            {
                // null keeps the file's folders in the archive, "" puts it at the top.
                ApplyOptions(AZipFile.UpdateFile(file, ExcludePathToolStripMenuItem.Checked ? "" : null));
            }
            // One save after all files, so the archive is written once per call rather than once
            // per file.
            SaveArchive();
        }

        internal void AddFolder(string Folder)
        {
            // The flag makes AZipFile_SaveProgress show "Adding folder:" instead of "Saving:"
            // during this save. The finally clears it even when adding or saving throws.
            AddingFolder2Archive = true;
            try
            {
                AddFiles(new[] { Folder });
            }
            finally
            {
                AddingFolder2Archive = false;
            }
        }

        internal void DeleteEntries(IEnumerable<string> Names)
        {
            // Names is read into a list once, before any entry is removed.
            foreach (string name in Names.ToList())
            {
                AZipFile.RemoveEntry(name);
            }
            SaveArchive();
        }

        /// <summary>
        /// Extracts the named entries into Folder. An encrypted entry asks for the password while
        /// none is set; a wrong one stops the extract and is cleared, so the next extract asks again.
        /// </summary>
        internal void ExtractEntries(IEnumerable<string> Names, string Folder)
        {
            // Max(…, 1) keeps the bar's Maximum positive for an empty list.
            // AZipFile_ExtractProgress steps Value once per extracted entry.
            List<string> names = Names.ToList();
            ToolStripProgressBar1.Maximum = Math.Max(names.Count, 1);
            ToolStripProgressBar1.Value = 0;
            foreach (string name in names)
            {
                ZipEntry entry = AZipFile[name];
                // Asked at most once while no password is set. The answer stays on the archive for
                // the remaining entries and for later extracts.
                if (entry.UsesEncryption && string.IsNullOrEmpty(AZipFile.Password))
                {
                    AZipFile.Password = Interaction.InputBox("Password of " + name, AppTitle);
                }
                try
                {
                    // Unencrypted entries get null, so a password set for new files is never
                    // applied to them. Files already in Folder are overwritten without asking.
                    entry.ExtractWithPassword(Folder, ExtractExistingFileAction.OverwriteSilently, entry.UsesEncryption ? AZipFile.Password : null);
                }
                catch (BadPasswordException)
                {
                    // Clearing the password makes the check above ask again next time. Entries
                    // extracted before this one stay on disk.
                    AZipFile.Password = null;
                    lblFeedback.Text = "Wrong password for " + name + ": extract stopped, the next extract asks again";
                    return;
                }
            }
            lblFeedback.Text = "Extracted " + names.Count + " file(s) to " + Folder;
        }

        /// <summary>
        /// Empty input, which is also what a cancelled InputBox gives, becomes null. ApplyOptions
        /// reads null as no encryption, and the setter passes it on to the engine as well.
        /// </summary>
        internal void SetPassword(string Password)
        {
            AZipFile.Password = Password == "" ? null : Password;
            lblFeedback.Text = Password == "" ? "Files added from now on are not encrypted" : "Files added from now on are encrypted";
        }

        /// <summary>Extracts the named entries to TempPath and gives their paths there.</summary>
        internal string[] ExtractToTemp(List<string> Names)
        {
            // The returned paths are built from the entry names, so docs/a.txt maps to
            // TempPath\docs\a.txt. GetFullPath normalizes the separators.
            ExtractEntries(Names, TempPath);
            return Names.Select(n => Path.GetFullPath(Path.Combine(TempPath, n))).ToArray();
        }

        /// <summary>
        /// Dropped paths go to the open archive; with none open, a dropped .zip is opened.
        /// </summary>
        internal void HandleDroppedFiles(string[] Files)
        {
            // A call made while another is still running returns at once and does nothing. The
            // finally releases the lock even when adding or opening throws.
            if (HandleDroppedFilesLock)
            {
                return;
            }
            HandleDroppedFilesLock = true;
            try
            {
                // With an archive open, every dropped path is added, .zip or not. Only with none
                // open is the first .zip among them opened; the other paths are ignored.
                if (AZipFile is not null)
                {
                    AddFiles(Files);
                }
                else if (Files.FirstOrDefault(f => f.EndsWith(".zip", StringComparison.OrdinalIgnoreCase)) is string zip)
                {
                    OpenArchive(zip);
                }
            }
            finally
            {
                HandleDroppedFilesLock = false;
            }
        }

        /// <summary>
        /// Saves the entries again, AES-256 encrypted with a random password that is kept in the
        /// archive's comment, encrypted for the certificates in the stores.
        /// </summary>
        internal void EncryptWithCertificate()
        {
            X509Certificate2Collection certs = Crypto.get_AllChoosenCerts("11", false);
            // With no certificate found, the archive is left untouched.
            if (certs.Count == 0)
            {
                lblFeedback.Text = "No certificate in the stores: create one first";
                return;
            }
            // 24 random bytes encode to a 32-character Base64 password, with no padding because 24
            // is a multiple of 3.
            byte[] random = new byte[24];
            using (RandomNumberGenerator generator = RandomNumberGenerator.Create())
            {
                generator.GetBytes(random);
            }
            string password = Convert.ToBase64String(random);
            // The entries are listed up front because UpdateEntry replaces them inside the loop.
            // Folder entries have no data to re-encrypt.
            foreach (ZipEntry entry in AZipFile.Entries.Where(x => !x.IsDirectory).ToList())
            {
                MemoryStream data = new MemoryStream();
                try
                {
                    // Each entry's plain data is read into memory, using the archive's current
                    // password for encrypted entries and null for the others.
                    entry.ExtractWithPassword(data, entry.UsesEncryption ? AZipFile.Password : null);
                }
                catch (BadPasswordException)
                {
                    // Entries changed before this one are dropped by opening the archive again.
                    OpenArchive(mCurrentZip);
                    lblFeedback.Text = "Wrong or missing password for " + entry.FileName + ": the archive stays as it was";
                    return;
                }
                // The date is read before UpdateEntry replaces the entry, then written back on the
                // new one.
                DateTime modified = entry.LastModified;
                ZipEntry again = AZipFile.UpdateEntry(entry.FileName, data.ToArray());
                again.LastModified = modified;
                // Every file entry gets the same random password and AES-256, whatever the
                // Encryption menu says.
                again.Password = password;
                again.Encryption = EncryptionAlgorithm.WinZipAes256;
            }
            // Setting the archive password and the Maximum choice means files added later use the
            // same password with AES-256, and extracting needs no prompt.
            AZipFile.Password = password;
            ChooseEncryption(2, MaximumToolStripMenuItem);
            // The comment carries the password, encrypted for the certificates by
            // Crypto.EncryptWithCerts and then Base64-encoded. UnlockWithCertificate reverses this
            // when the archive is opened.
            AZipFile.Comment = Convert.ToBase64String(Crypto.EncryptWithCerts(password, certs));
            SaveArchive();
            // Marks the open archive as certificate-encrypted; CloseArchive clears the mark.
            Encryptedfile = mCurrentZip;
        }

        /// <summary>Sets the password of an archive that EncryptWithCertificate made.</summary>
        private void UnlockWithCertificate()
        {
            // An archive with no comment has nothing to unlock.
            if (string.IsNullOrEmpty(AZipFile.Comment))
            {
                return;
            }
            try
            {
                // Convert.FromBase64String throws FormatException for a comment that is not
                // Base64, which the first catch passes over silently. Any other exception while
                // decrypting lands in the second catch and is reported.
                AZipFile.Password = Crypto.DecryptWithCerts(Convert.FromBase64String(AZipFile.Comment));
                Encryptedfile = mCurrentZip;
            }
            catch (FormatException)
            {
                // A plain comment: the archive is not encrypted for a certificate.
            }
            catch (Exception)
            {
                lblFeedback.Text = "No certificate in the stores opens this archive";
            }
        }

        private void ApplyOptions(ZipEntry Entry)
        {
            // Compression follows the menu order 0 None, 1 Min, 2 Default, 3 Maximum, 4 BZip2. For
            // example, 4 selects BZip2 at the default level, and 0 selects Deflate at level None.
            Entry.CompressionMethod = Compression == 4 ? CompressionMethod.BZip2 : CompressionMethod.Deflate;
            Entry.CompressionLevel = Compression switch { 0 => CompressionLevel.None, 1 => CompressionLevel.BestSpeed, 3 => CompressionLevel.BestCompression, _ => CompressionLevel.Default };
            // BZip2 goes without encryption.
            if (Compression == 4 || string.IsNullOrEmpty(AZipFile.Password))
            {
                Entry.Encryption = EncryptionAlgorithm.None;
                return;
            }
            // Encryption follows the menu order 0 Minimum → PkzipWeak, 1 Default → AES-128, 2
            // Maximum → AES-256. Any other value also gives PkzipWeak.
            Entry.Password = AZipFile.Password;
            Entry.Encryption = Encryption switch { 1 => EncryptionAlgorithm.WinZipAes128, 2 => EncryptionAlgorithm.WinZipAes256, _ => EncryptionAlgorithm.PkzipWeak };
        }

        private void SaveArchive()
        {
            // A size of 0 writes a single file. A positive size makes the engine split the archive
            // into .z01, .z02… segments of at most that many bytes.
            AZipFile.MaxOutputSegmentSize64 = MaxOutputSegmentSize;
            // Save raises the engine's save progress, which BriroRel re-raises. The refresh
            // afterwards lists the archive as it was saved.
            AZipFile.Save();
            RefreshList();
        }

        private void RefreshList()
        {
            // BeginUpdate and EndUpdate hold off repainting while the rows are rebuilt.
            ListView1.BeginUpdate();
            ListView1.Items.Clear();
            foreach (ZipEntry entry in AZipFile.Entries)
            {
                string extension = Path.GetExtension(entry.FileName).TrimStart('.').ToUpperInvariant();
                // The type is "Folder" for directory entries, "File" when there is no extension,
                // and otherwise the upper-cased extension plus " File", e.g. docs/readme.txt →
                // "TXT File".
                string type = entry.IsDirectory ? "Folder" : extension == "" ? "File" : extension + " File";
                ListView1.Items.Add(new ListViewItem(new[] { entry.FileName, type, entry.LastModified.ToString() }, IconIndex(entry.FileName)));
            }
            ListView1.EndUpdate();
            // This overwrites the "Saved …" text that SaveArchive's progress left.
            lblFeedback.Text = AZipFile.Count + " entries in " + Path.GetFileName(mCurrentZip);
        }

        /// <summary>The index in imgLstFiles of the small icon for the file's extension.</summary>
        private int IconIndex(string Filename)
        {
            // Icons are cached under the lower-cased extension as the image-list key, so each
            // extension is looked up only once. Names without an extension share the "" key.
            string extension = Path.GetExtension(Filename).ToLowerInvariant();
            if (!imgLstFiles.Images.ContainsKey(extension))
            {
                // The shell gives icons of files that exist, so a file of that type stands in.
                lastIconFilePath = Path.Combine(TempPath, "icon" + extension);
                try
                {
                    // An empty file named icon plus the extension is written in TempPath. If
                    // writing it or reading its icon fails, the Windows logo icon is used instead.
                    File.WriteAllBytes(lastIconFilePath, new byte[0]);
                    LastIcon = Icon.ExtractAssociatedIcon(lastIconFilePath);
                }
                catch (Exception)
                {
                    LastIcon = SystemIcons.WinLogo;
                }
                imgLstFiles.Images.Add(extension, LastIcon);
            }
            return imgLstFiles.Images.IndexOfKey(extension);
        }

        /// <summary>
        /// Delete also needs a selected row. ListView1_SelectedIndexChanged keeps it current
        /// afterwards.
        /// </summary>
        private void EnableArchiveActions(bool ArchiveOpen)
        {
            foreach (ToolStripItem item in new ToolStripItem[] { btnAdd, mnuActionsAdd, AddFolderToolStripMenuItem, btnExtract, mnuActionsExtract, ExtractAllToolStripMenuItem, SetPasswordToolStripMenuItem, EncryptWithCertificateToolStripMenuItem, mnuFileClose })
            {
                item.Enabled = ArchiveOpen;
            }
            mnuActionsDelete.Enabled = ArchiveOpen && ListView1.SelectedItems.Count > 0;
        }

        /// <summary>
        /// Entry names come from each selected row's first column, which RefreshList fills with the
        /// entry's full name.
        /// </summary>
        private List<string> SelectedNames() => ListView1.SelectedItems.Cast<ListViewItem>().Select(i => i.Text).ToList();

        /// <summary>Where the dialogs start: the last folder used, else the user's documents.</summary>
        private string StartFolder => CurrentDirectoryCache != "" ? CurrentDirectoryCache : UserFolderCache;

        /// <summary>
        /// Returns null when the dialog is cancelled, which callers test with "is string".
        /// </summary>
        private string ChooseFolder()
        {
            using FolderBrowserDialog dialog = new FolderBrowserDialog { SelectedPath = StartFolder };
            return dialog.ShowDialog(this) == DialogResult.OK ? dialog.SelectedPath : null;
        }

        /// <summary>Checks the chosen item of an option menu and unchecks the others.</summary>
        private static void CheckOnly(ToolStripMenuItem Chosen)
        {
            // Chosen must sit in a menu's dropdown. Every menu item there, Chosen included, is
            // set; separators are skipped by OfType.
            foreach (ToolStripMenuItem item in ((ToolStripMenuItem)Chosen.OwnerItem).DropDownItems.OfType<ToolStripMenuItem>())
            {
                item.Checked = item == Chosen;
            }
        }

        /// <summary>
        /// ApplyOptions reads Value the next time files are added. Entries already in the archive
        /// keep their settings.
        /// </summary>
        private void ChooseEncryption(int Value, ToolStripMenuItem Item)
        {
            Encryption = Value;
            CheckOnly(Item);
        }

        private void ChooseCompression(int Value, ToolStripMenuItem Item)
        {
            Compression = Value;
            CheckOnly(Item);
        }

        /// <summary>
        /// Bytes reaches MaxOutputSegmentSize64 at the next save, where 0 means no split.
        /// </summary>
        private void ChooseSegmentSize(long Bytes, ToolStripMenuItem Item)
        {
            MaxOutputSegmentSize = Bytes;
            CheckOnly(Item);
        }

        // Handlers of the File menu and the toolbar

        private void FileToolStripMenuItem_DropDownOpening(object sender, EventArgs e) => mnuFileClose.Enabled = AZipFile is not null;

        /// <summary>
        /// The toolbar buttons forward to the menu handlers, so both run the same code.
        /// </summary>
        private void btnNew_Click(object sender, EventArgs e) => mnuFileNew_Click(sender, e);

        private void mnuFileNew_Click(object sender, EventArgs e)
        {
            using SaveFileDialog dialog = new SaveFileDialog { Filter = ZipFilter, InitialDirectory = StartFolder };
            if (dialog.ShowDialog(this) == DialogResult.OK)
            {
                // The chosen file is replaced by an empty archive, after the dialog's own
                // overwrite prompt.
                NewArchive(dialog.FileName);
            }
        }

        private void btnOpen_Click(object sender, EventArgs e) => mnuFileOpen_Click(sender, e);

        private void mnuFileOpen_Click(object sender, EventArgs e)
        {
            using OpenFileDialog dialog = new OpenFileDialog { Filter = ZipFilter, InitialDirectory = StartFolder };
            if (dialog.ShowDialog(this) == DialogResult.OK)
            {
                OpenArchive(dialog.FileName);
            }
        }

        private void mnuFileClose_Click(object sender, EventArgs e)
        {
            CloseArchive();
            // After closing, the status line tells the user how to go on.
            lblFeedback.Text = "Choose \"New\" to create or \"Open\" to  open an archive";
        }

        private void mnuFileExit_Click(object sender, EventArgs e) => Close();

        // Handlers of the Actions menu

        private void btnAdd_Click(object sender, EventArgs e) => mnuActionsAdd_Click(sender, e);

        private void mnuActionsAdd_Click(object sender, EventArgs e)
        {
            using OpenFileDialog dialog = new OpenFileDialog { Multiselect = true, InitialDirectory = StartFolder };
            if (dialog.ShowDialog(this) == DialogResult.OK)
            {
                // The folder of the first picked file becomes the dialogs' start folder.
                CurrentDirectoryCache = Path.GetDirectoryName(dialog.FileNames[0]);
                AddFiles(dialog.FileNames);
            }
        }

        private void AddFolderToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (ChooseFolder() is string folder)
            {
                AddFolder(folder);
            }
        }

        private void mnuActionsDelete_Click(object sender, EventArgs e) => DeleteEntries(SelectedNames());

        private void btnExtract_Click(object sender, EventArgs e) => mnuActionsExtract_Click(sender, e);

        /// <summary>Extracts the selected entries, or all of them when none is selected.</summary>
        private void mnuActionsExtract_Click(object sender, EventArgs e)
        {
            if (ChooseFolder() is string folder)
            {
                // The selection wins; with no row selected every entry is extracted, as Extract
                // All does.
                ExtractEntries(ListView1.SelectedItems.Count > 0 ? SelectedNames() : AZipFile.EntryFileNames, folder);
            }
        }

        private void ExtractAllToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (ChooseFolder() is string folder)
            {
                ExtractEntries(AZipFile.EntryFileNames, folder);
            }
        }

        /// <summary>
        /// Cancelling the InputBox gives "", which SetPassword treats as turning encryption off for
        /// new files.
        /// </summary>
        private void SetPasswordToolStripMenuItem_Click(object sender, EventArgs e) => SetPassword(Interaction.InputBox("Password of the files added from now on (empty: none)", AppTitle));

        private void EncryptWithCertificateToolStripMenuItem_Click(object sender, EventArgs e) => EncryptWithCertificate();

        // Handlers of the option menus

        private void MinimumToolStripMenuItem_Click(object sender, EventArgs e) => ChooseEncryption(0, MinimumToolStripMenuItem);

        private void DefaultToolStripMenuItem_Click(object sender, EventArgs e) => ChooseEncryption(1, DefaultToolStripMenuItem);

        private void MaximumToolStripMenuItem_Click(object sender, EventArgs e) => ChooseEncryption(2, MaximumToolStripMenuItem);

        private void NoneToolStripMenuItem_Click(object sender, EventArgs e) => ChooseCompression(0, NoneToolStripMenuItem);

        private void MinToolStripMenuItem_Click(object sender, EventArgs e) => ChooseCompression(1, MinToolStripMenuItem);

        private void DefaultToolStripMenuItem1_Click(object sender, EventArgs e) => ChooseCompression(2, DefaultToolStripMenuItem1);

        private void MaximumToolStripMenuItem1_Click(object sender, EventArgs e) => ChooseCompression(3, MaximumToolStripMenuItem1);

        private void BZip2ToolStripMenuItem_Click(object sender, EventArgs e) => ChooseCompression(4, BZip2ToolStripMenuItem);

        private void ExcludePathToolStripMenuItem_Click(object sender, EventArgs e) => ExcludePathToolStripMenuItem.Checked = !ExcludePathToolStripMenuItem.Checked;

        private void UnlimitedToolStripMenuItem_Click(object sender, EventArgs e) => ChooseSegmentSize(0, UnlimitedToolStripMenuItem);

        /// <summary>
        /// Sizes are binary, so 5L &lt;&lt; 20 is 5,242,880 bytes and 1L &lt;&lt; 30 is
        /// 1,073,741,824.
        /// </summary>
        private void MBToolStripMenuItem_Click(object sender, EventArgs e) => ChooseSegmentSize(5L << 20, MBToolStripMenuItem);

        private void MBToolStripMenuItem1_Click(object sender, EventArgs e) => ChooseSegmentSize(100L << 20, MBToolStripMenuItem1);

        private void MBToolStripMenuItem2_Click(object sender, EventArgs e) => ChooseSegmentSize(650L << 20, MBToolStripMenuItem2);

        private void GBToolStripMenuItem_Click(object sender, EventArgs e) => ChooseSegmentSize(1L << 30, GBToolStripMenuItem);

        private void GBToolStripMenuItem1_Click(object sender, EventArgs e) => ChooseSegmentSize(4L << 30, GBToolStripMenuItem1);

        /// <summary>
        /// 4.7 × 1,073,741,824 is 5,046,586,572.8, and the cast truncates it to 5,046,586,572
        /// bytes. Likewise 8.5 × 2^30 gives 9,126,805,504.
        /// </summary>
        private void GBToolStripMenuItem2_Click(object sender, EventArgs e) => ChooseSegmentSize((long)(4.7 * (1L << 30)), GBToolStripMenuItem2);

        private void GBToolStripMenuItem3_Click(object sender, EventArgs e) => ChooseSegmentSize((long)(8.5 * (1L << 30)), GBToolStripMenuItem3);

        // Certificate, licence and Info handlers

        private void CreateCertificateToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // The default subject is the user's name. An empty answer, including a cancel, creates
            // nothing.
            string subject = Interaction.InputBox("Subject of the new certificate", AppTitle, Environment.UserName);
            if (subject != "")
            {
                lblFeedback.Text = "Created the certificate " + Crypto.CreateCertificate(subject).Subject;
            }
        }

        private void ImportLicenseToolStripMenuItem_Click(object sender, EventArgs e)
        {
            IWin32Window owner = this;
            EasyLicensing.ShowLicenseDialog(ref owner);
        }

        /// <summary>
        /// Opens the address in the browser. Mono's shell cannot open an address, so on Unix it
        /// goes to xdg-open.
        /// </summary>
        private static void OpenPage(string Address)
        {
            if (Environment.OSVersion.Platform == PlatformID.Unix)
            {
                Process.Start("xdg-open", Address);
            }
            else
            {
                Process.Start(Address);
            }
        }

        /// <summary>
        /// Each of these items opens a fixed page through OpenPage.
        /// </summary>
        private void SelravioWebPageToolStripMenuItem_Click(object sender, EventArgs e) => OpenPage("https://www.selravio.com/");

        private void SelravioBlogToolStripMenuItem_Click(object sender, EventArgs e) => OpenPage("https://blog.selravio.com/");

        private void SelravioSecureZIPBlogToolStripMenuItem_Click(object sender, EventArgs e) => OpenPage("https://blog.selravio.com/brirorel/");

        private void SelravioHarddiskEncryptionToolStripMenuItem_Click(object sender, EventArgs e) => OpenPage("https://www.selravio.com/harddisk-encryption/");

        private void SelravioSmartcardMiddlewareToolStripMenuItem_Click(object sender, EventArgs e) => OpenPage("https://www.selravio.com/smartcard-middleware/");

        private void DONATEToolStripMenuItem_Click(object sender, EventArgs e) => OpenPage("https://www.selravio.com/donate/");

        // The list, progress and dropped files

        private void ListView1_SelectedIndexChanged(object sender, EventArgs e) => mnuActionsDelete.Enabled = AZipFile is not null && ListView1.SelectedItems.Count > 0;

        /// <summary>Drags the selected entries out as files, extracted to TempPath first.</summary>
        private void ListView1_ItemDrag(object sender, ItemDragEventArgs e)
        {
            // Without an open archive or a selected row there is nothing to drag.
            if (AZipFile is null || ListView1.SelectedItems.Count == 0)
            {
                return;
            }
            // While the flag is set, PreFilterMessage ignores WM_DROPFILES, so files dropped on
            // the window during this drag are not handed to HandleDroppedFiles. The finally clears
            // it.
            IsDragging = true;
            try
            {
                // The entries are extracted to TempPath before DoDragDrop starts, so the drag
                // carries real files. DoDragDrop returns only when the drop ends.
                ListView1.DoDragDrop(new DataObject(DataFormats.FileDrop, ExtractToTemp(SelectedNames())), DragDropEffects.Copy);
            }
            finally
            {
                IsDragging = false;
            }
        }

        private void ListView1_ColumnWidthChanged(object sender, ColumnWidthChangedEventArgs e)
        {
            // Widths set before the window exists are the designer's, not the user's.
            if (LoadingGUI || !Created)
            {
                return;
            }
            // The widths are joined in column order, e.g. "123,80,90", the format frmMain_Load
            // splits, and saved at once.
            My.MySettingsProperty.Settings.ColumnWidths = string.Join(",", ListView1.Columns.Cast<ColumnHeader>().Select(c => c.Width));
            My.MySettingsProperty.Settings.Save();
        }

        private void AZipFile_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            if (e.EventType == ZipProgressEventType.Saving_BeforeWriteEntry)
            {
                // The bar tracks entries saved out of the total. Max keeps Maximum positive and
                // Min keeps Value within it.
                ToolStripProgressBar1.Maximum = Math.Max(e.EntriesTotal, 1);
                ToolStripProgressBar1.Value = Math.Min(e.EntriesSaved, ToolStripProgressBar1.Maximum);
                lblFeedback.Text = (AddingFolder2Archive ? "Adding folder: " : "Saving: ") + e.CurrentEntry.FileName;
            }
            else if (e.EventType == ZipProgressEventType.Saving_Completed)
            {
                ToolStripProgressBar1.Value = ToolStripProgressBar1.Maximum;
                lblFeedback.Text = "Saved " + Path.GetFileName(e.ArchiveName);
            }
            // Saving runs on the UI thread, so the strip is repainted here; otherwise the new text
            // would show only after the save ends.
            StatusStrip1.Refresh();
        }

        private void AZipFile_ExtractProgress(object sender, ExtractProgressEventArgs e)
        {
            if (e.EventType == ZipProgressEventType.Extracting_BeforeExtractEntry)
            {
                lblFeedback.Text = "Extracting: " + e.CurrentEntry.FileName;
            }
            else if (e.EventType == ZipProgressEventType.Extracting_AfterExtractEntry && ToolStripProgressBar1.Value < ToolStripProgressBar1.Maximum)
            {
                ToolStripProgressBar1.Value++;
            }
            StatusStrip1.Refresh();
        }

        /// <summary>
        /// Takes the files the shell drops on the window (WM_DROPFILES); other messages pass on.
        /// </summary>
        public bool PreFilterMessage(ref Message m)
        {
            // Returning false hands every other message, and drops made during a drag, on to
            // normal handling.
            if (m.Msg != WM_DROPFILES || IsDragging)
            {
                return false;
            }
            // An index of -1 makes DragQueryFile return the number of dropped files. For a given
            // index with a null buffer it returns that name's length without the terminating zero,
            // hence the +1.
            string[] files = new string[DragQueryFile(m.WParam, -1, null, 0)];
            for (int i = 0; i < files.Length; i++)
            {
                StringBuilder name = new StringBuilder(DragQueryFile(m.WParam, i, null, 0) + 1);
                DragQueryFile(m.WParam, i, name, name.Capacity);
                files[i] = name.ToString();
            }
            // DragFinish frees the drop handle once all names are read, and returning true marks
            // the message as handled.
            DragFinish(m.WParam);
            HandleDroppedFiles(files);
            return true;
        }
    }
}
