/*
 * xUnit tests that drive the main window through its internal methods and menu clicks, then check
 * the archives it writes by reading them back with the zip engine. The FormTest base supplies the
 * window as Form, a scratch Folder, and helpers such as NewArchive, MakeFile, Archive, Invoke and
 * Start that the tests lean on. Parallel runs are switched off for the assembly because the tests
 * share the user settings and the window's temp folder.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Ionic.Zip;
using Xunit;
using Zip;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ArchiveTests : FormTest
{
    /// <summary>
    /// Reads the archive from disk anew and returns its entry names sorted, so the checks do not
    /// depend on entry order.
    /// </summary>
    private static string[] Names(string ZipPath)
    {
        using ZipFile zip = ZipFile.Read(ZipPath);
        return zip.EntryFileNames.OrderBy(n => n).ToArray();
    }

    [Fact]
    public void StartShowsTheWindowWithItsMenusToolbarAndShortcuts()
    {
        Assert.True(Form.Visible);
        // These are the counts of top-level menus, toolbar items, columns and images in the two
        // image lists.
        Assert.Equal(6, Form.MenuStrip1.Items.Count);
        Assert.Equal(4, Form.ToolStrip1.Items.Count);
        Assert.Equal(3, Form.ListView1.Columns.Count);
        Assert.Equal(9, Form.imgLstTsMenus.Images.Count);
        Assert.Equal(10, Form.imgLstMsMenu.Images.Count);
        Assert.Equal(Keys.Control | Keys.N, Form.mnuFileNew.ShortcutKeys);
        Assert.Equal(Keys.Control | Keys.P, Form.SetPasswordToolStripMenuItem.ShortcutKeys);
        // With no archive open, the add actions start disabled.
        Assert.False(Form.btnAdd.Enabled);
        Assert.False(Form.mnuActionsAdd.Enabled);
    }

    [Fact]
    public void AnArchiveOnTheCommandLineIsOpenedAtStart()
    {
        string path = NewArchive(MakeFile("a.txt", "a"));
        Form.CloseArchive();
        frmMain started = new frmMain();
        // The private field is set through reflection before Show, because the Load handler reads
        // it when the window is first shown.
        typeof(frmMain).GetField("CommandLineArgs", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(started, new ReadOnlyCollection<string>(new[] { path }));
        started.Show();
        // EndsWith is used because, without Exclude Path, the entry name keeps the file's folders.
        Assert.EndsWith("a.txt", started.ListView1.Items[0].Text);
        started.Dispose();
    }

    [Fact]
    public void NewArchiveStartsAnEmptyArchiveAndEnablesItsActions()
    {
        // A file that is not a zip sits at the target, which shows that NewArchive replaces it
        // rather than reading it.
        File.WriteAllText(Path.Combine(Folder, "test.zip"), "not a zip");
        string path = NewArchive();
        Assert.Empty(Names(path));
        Assert.True(Form.btnAdd.Enabled && Form.btnExtract.Enabled && Form.SetPasswordToolStripMenuItem.Enabled && Form.EncryptWithCertificateToolStripMenuItem.Enabled);
        // Delete stays off until a row is selected.
        Assert.False(Form.mnuActionsDelete.Enabled);
    }

    [Fact]
    public void OpenListsNameTypeDateAndIcon()
    {
        string path = Path.Combine(Folder, "made.zip");
        using (ZipFile zip = new ZipFile(path))
        {
            // The entries are written directly with the engine, so the type, date and icon columns
            // can be checked against known values.
            zip.AddEntry("docs/readme.txt", "text").LastModified = new DateTime(2020, 5, 4, 3, 2, 0);
            zip.AddEntry("noext", "x");
            zip.Save();
        }
        Form.OpenArchive(path);
        ListViewItem item = Form.ListView1.Items.Cast<ListViewItem>().Single(i => i.Text == "docs/readme.txt");
        Assert.Equal("TXT File", item.SubItems[1].Text);
        Assert.Equal(new DateTime(2020, 5, 4, 3, 2, 0).ToString(), item.SubItems[2].Text);
        Assert.Equal("File", Form.ListView1.Items.Cast<ListViewItem>().Single(i => i.Text == "noext").SubItems[1].Text);
        // Two extensions, .txt and none, give two cached icons.
        Assert.Equal(2, Form.imgLstFiles.Images.Count);
        Assert.Equal(Form.imgLstFiles.Images.IndexOfKey(".txt"), item.ImageIndex);
    }

    [Fact]
    public void CloseOnlyWhileOpenAndExit()
    {
        // The handler is private, so it is called through the fixture's Invoke by name.
        Invoke("FileToolStripMenuItem_DropDownOpening");
        Assert.False(Form.mnuFileClose.Enabled);
        NewArchive(MakeFile("a.txt", "a"));
        Assert.True(Form.mnuFileClose.Enabled);
        Form.mnuFileClose.PerformClick();
        Assert.Null(Archive);
        Assert.Empty(Form.ListView1.Items);
        Invoke("FileToolStripMenuItem_DropDownOpening");
        Assert.False(Form.mnuFileClose.Enabled);
        Form.mnuFileExit.PerformClick();
        // Exit closes the window, which disposes it.
        Assert.True(Form.IsDisposed);
    }

    [Fact]
    public void AddKeepsFoldersUnlessExcludePathIsChecked()
    {
        string a = MakeFile("in/a.txt", "a");
        string path = NewArchive(a);
        // Without Exclude Path, the entry carries the file's folder path, compared here with any
        // leading slash removed.
        Assert.Equal(a.TrimStart('/'), Names(path).Single());
        Form.ExcludePathToolStripMenuItem.PerformClick();
        Assert.True(Form.ExcludePathToolStripMenuItem.Checked);
        Form.AddFiles(new[] { MakeFile("in/b.txt", "b") });
        // Once Exclude Path is checked, b.txt goes in at the top level with no folder.
        Assert.Contains("b.txt", Names(path));
        Assert.Equal(2, Form.ListView1.Items.Count);
    }

    [Fact]
    public void AddFolderAddsEveryFileBelowIt()
    {
        MakeFile("tree/one.txt", "1");
        MakeFile("tree/sub/two.txt", "2");
        string path = NewArchive();
        Form.ExcludePathToolStripMenuItem.PerformClick();
        Form.AddFolder(Path.Combine(Folder, "tree"));
        // Files from sub-folders also land at the top, since Exclude Path drops every folder.
        Assert.Equal(new[] { "one.txt", "two.txt" }, Names(path));
    }

    [Fact]
    public void DeleteAndExtractWorkOnTheSelection()
    {
        Form.ExcludePathToolStripMenuItem.PerformClick();
        string path = NewArchive(MakeFile("a.txt", "a"), MakeFile("b.txt", "b"), MakeFile("c.txt", "c"));
        Assert.False(Form.mnuActionsDelete.Enabled);
        // Selecting a row raises SelectedIndexChanged, which enables Delete.
        Form.ListView1.Items.Cast<ListViewItem>().Single(i => i.Text == "a.txt").Selected = true;
        Assert.True(Form.mnuActionsDelete.Enabled);
        Form.mnuActionsDelete.PerformClick();
        Assert.Equal(new[] { "b.txt", "c.txt" }, Names(path));

        string output = Path.Combine(Folder, "out");
        Form.ExtractEntries(new[] { "c.txt" }, output);
        Assert.Equal(new[] { "c.txt" }, Directory.GetFiles(output).Select(Path.GetFileName));
        // Extracting into the same folder again overwrites c.txt silently and adds b.txt.
        Form.ExtractEntries(Archive.EntryFileNames, output);
        Assert.Equal("b", File.ReadAllText(Path.Combine(output, "b.txt")));
    }

    [Fact]
    public void PasswordEncryptsEntriesAddedAfterwardsWithTheChosenMethod()
    {
        Form.ExcludePathToolStripMenuItem.PerformClick();
        string path = NewArchive(MakeFile("plain.txt", "p"));
        // The password applies only from here on, so plain.txt, added earlier, stays unencrypted.
        Form.SetPassword("secret");
        Form.MaximumToolStripMenuItem.PerformClick();
        Assert.True(Form.MaximumToolStripMenuItem.Checked && !Form.MinimumToolStripMenuItem.Checked);
        Form.AddFiles(new[] { MakeFile("aes.txt", "aes") });
        Form.MinimumToolStripMenuItem.PerformClick();
        Form.AddFiles(new[] { MakeFile("weak.txt", "weak") });

        using ZipFile zip = ZipFile.Read(path);
        Assert.Equal(EncryptionAlgorithm.None, zip["plain.txt"].Encryption);
        Assert.Equal(EncryptionAlgorithm.WinZipAes256, zip["aes.txt"].Encryption);
        Assert.Equal(EncryptionAlgorithm.PkzipWeak, zip["weak.txt"].Encryption);
        // Without a password, or with a wrong one, the engine throws BadPasswordException.
        Assert.Throws<BadPasswordException>(() => zip["aes.txt"].Extract(new MemoryStream()));
        Assert.Throws<BadPasswordException>(() => zip["aes.txt"].ExtractWithPassword(new MemoryStream(), "wrong"));
        MemoryStream data = new MemoryStream();
        zip["aes.txt"].ExtractWithPassword(data, "secret");
        Assert.Equal("aes", System.Text.Encoding.UTF8.GetString(data.ToArray()));

        string output = Path.Combine(Folder, "out");
        // A wrong password stops the extract, clears the archive's password and names the entry in
        // the status text.
        Form.SetPassword("wrong");
        Form.ExtractEntries(new[] { "aes.txt" }, output);
        Assert.Null(Archive.Password);
        Assert.StartsWith("Wrong password for aes.txt", Form.lblFeedback.Text);
        Form.SetPassword("secret");
        Form.ExtractEntries(new[] { "aes.txt" }, output);
        Assert.Equal("aes", File.ReadAllText(Path.Combine(output, "aes.txt")));
    }

    [Fact]
    public void CompressionOptionsReachTheSavedEntriesAndBZip2GoesWithoutEncryption()
    {
        Form.ExcludePathToolStripMenuItem.PerformClick();
        // 18 characters × 500 gives 9,000 characters of repeating text, so BZip2 should shrink it
        // below a tenth, 900 bytes.
        string text = string.Concat(Enumerable.Repeat("compressible text ", 500));
        string path = NewArchive();
        Form.SetPassword("secret");
        Form.BZip2ToolStripMenuItem.PerformClick();
        Form.AddFiles(new[] { MakeFile("bzip2.txt", text) });
        Form.NoneToolStripMenuItem.PerformClick();
        // With the password still set and the Encryption option left as it starts, the stored file
        // comes out PkzipWeak while the BZip2 entry stays unencrypted.
        Assert.True(Form.NoneToolStripMenuItem.Checked && !Form.BZip2ToolStripMenuItem.Checked);
        Form.AddFiles(new[] { MakeFile("stored.txt", text) });

        using ZipFile zip = ZipFile.Read(path);
        Assert.Equal(CompressionMethod.BZip2, zip["bzip2.txt"].CompressionMethod);
        Assert.Equal(EncryptionAlgorithm.None, zip["bzip2.txt"].Encryption);
        Assert.True(zip["bzip2.txt"].CompressedSize < text.Length / 10);
        Assert.Equal(CompressionMethod.None, zip["stored.txt"].CompressionMethod);
        Assert.Equal(EncryptionAlgorithm.PkzipWeak, zip["stored.txt"].Encryption);
    }

    [Fact]
    public void SplitToVolumesWritesSegmentsOfTheChosenSize()
    {
        Form.MBToolStripMenuItem.PerformClick();
        Assert.True(Form.MBToolStripMenuItem.Checked && !Form.UnlimitedToolStripMenuItem.Checked);
        Form.NoneToolStripMenuItem.PerformClick();
        // 6 << 20 is 6,291,456 seeded random bytes, stored uncompressed. That is more than the
        // 5,242,880-byte segment size, so at least a .z01 segment is written.
        byte[] data = new byte[6 << 20];
        new Random(1).NextBytes(data);
        string file = Path.Combine(Folder, "big.bin");
        File.WriteAllBytes(file, data);
        string path = NewArchive(file);
        Assert.True(File.Exists(Path.ChangeExtension(path, ".z01")));
        Assert.True(new FileInfo(Path.ChangeExtension(path, ".z01")).Length <= 5 << 20);
    }

    [Fact]
    public void ProgressMovesTheBarAndSaysWhatIsGoingOn()
    {
        List<string> said = new List<string>();
        // Every text the status label shows is recorded, since later messages overwrite earlier
        // ones.
        Form.StatusStrip1.Items["lblFeedback"].TextChanged += (s, e) => said.Add(Form.lblFeedback.Text);
        Form.ExcludePathToolStripMenuItem.PerformClick();
        NewArchive(MakeFile("a.txt", "a"));
        Assert.Contains("Saving: a.txt", said);
        Assert.Contains("Saved test.zip", said);
        Form.ExtractEntries(new[] { "a.txt" }, Path.Combine(Folder, "out"));
        Assert.Contains("Extracting: a.txt", said);
        // After extracting the one entry, the bar has reached its Maximum of 1.
        Assert.Equal(Form.ToolStripProgressBar1.Maximum, Form.ToolStripProgressBar1.Value);
    }

    [Fact]
    public void DraggedEntriesAreExtractedToTheTempFolder()
    {
        Form.ExcludePathToolStripMenuItem.PerformClick();
        NewArchive(MakeFile("drag.txt", "dragged"));
        // ExtractToTemp returns full paths inside the window's temp folder.
        string[] files = Form.ExtractToTemp(new List<string> { "drag.txt" });
        Assert.Equal("dragged", File.ReadAllText(files.Single()));
    }

    [Fact]
    public void ColumnWidthsAreKeptForTheNextStart()
    {
        // Setting the width raises ColumnWidthChanged on the created window, which saves the
        // widths at once.
        Form.colName.Width = 123;
        Assert.StartsWith("123,", Zip.My.MySettingsProperty.Settings.ColumnWidths);
        using frmMain next = Start();
        // A new window restores 123 from the settings, and loading it does not overwrite them.
        Assert.Equal(123, next.colName.Width);
        Assert.StartsWith("123,", Zip.My.MySettingsProperty.Settings.ColumnWidths);
        // The setting is reset so later tests start from the designer's widths.
        Zip.My.MySettingsProperty.Settings.ColumnWidths = "";
        Zip.My.MySettingsProperty.Settings.Save();
    }

    [Fact]
    public void DroppedFilesAreAddedOrADroppedZipIsOpened()
    {
        Form.ExcludePathToolStripMenuItem.PerformClick();
        string path = NewArchive(MakeFile("a.txt", "a"));
        Form.CloseArchive();
        // With no archive open, a dropped file that is not a zip is ignored.
        Form.HandleDroppedFiles(new[] { MakeFile("b.txt", "b") });
        Assert.Null(Archive);
        Form.HandleDroppedFiles(new[] { path });
        Assert.NotNull(Archive);
        // With an archive open, a drop adds its files and saves.
        Form.HandleDroppedFiles(new[] { MakeFile("b.txt", "b") });
        Assert.Equal(new[] { "a.txt", "b.txt" }, Names(path));
        // 0x000F is WM_PAINT, a message that PreFilterMessage must pass on.
        Message paint = Message.Create(Form.Handle, 0x000F, IntPtr.Zero, IntPtr.Zero);
        Assert.False(Form.PreFilterMessage(ref paint));
    }
}
