/*
 * Gives each test a main window, created and shown as at start, and its own folder under the temp
 * path, and lets tests read the window's private archive and call its private handlers by
 * reflection.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Zip;

/// <summary>
/// A main window as the start creates it, shown so that it loads, and a folder for the test's files.
/// </summary>
public abstract class FormTest : IDisposable
{
    /// <summary>
    /// A new GUID in "N" form, without hyphens, makes the folder unique per test instance.
    /// </summary>
    protected readonly string Folder = Path.Combine(Path.GetTempPath(), "zip-tests", Guid.NewGuid().ToString("N"));
    protected frmMain Form;

    protected FormTest()
    {
        Directory.CreateDirectory(Folder);
        Form = Start();
    }

    protected static frmMain Start()
    {
        frmMain form = new frmMain();
        form.Show();
        Application.DoEvents();
        return form;
    }

    /// <summary>
    /// Only the window is disposed; the test folder stays on disk.
    /// </summary>
    public void Dispose() => Form.Dispose();

    /// <summary>
    /// Read anew on each access, so it always returns the archive the window currently holds.
    /// </summary>
    protected BriroRel.BriroRel Archive => (BriroRel.BriroRel)typeof(frmMain).GetProperty("AZipFile", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Form);

    /// <summary>
    /// Passes the window as sender and empty event arguments, as a click would.
    /// </summary>
    protected void Invoke(string Handler) => typeof(frmMain).GetMethod(Handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Form, new object[] { Form, EventArgs.Empty });

    protected string MakeFile(string RelativePath, string Content)
    {
        string path = Path.Combine(Folder, RelativePath);
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.WriteAllText(path, Content);
        return path;
    }

    /// <summary>
    /// Always the same name in the test folder, so a second call in one test reuses that path.
    /// </summary>
    protected string NewArchive(params string[] Files)
    {
        string path = Path.Combine(Folder, "test.zip");
        Form.NewArchive(path);
        if (Files.Length > 0)
        {
            Form.AddFiles(Files);
        }
        return path;
    }
}
