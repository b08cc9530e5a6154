/*
 * Drives the main window through its certificate features: encrypting an archive for a certificate
 * created in the current user's store and reading it back, leaving alone an archive whose password
 * is unknown, reporting an archive that no stored certificate opens, a text round trip through the
 * certificate functions, handing over an imported license key, and opening the info pages through
 * a stub browser. Each test gets a fresh window and folder from FormTest, and each certificate
 * made here is taken out of the store again.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Windows.Forms;
using Ionic.Zip;
using JalroMex.NET;
using Xunit;

public class CertificateTests : FormTest
{
    /// <summary>
    /// Opens the current user's personal store for writing and removes the given certificate from
    /// it, so that test certificates do not pile up between runs.
    /// </summary>
    private static void RemoveFromStore(X509Certificate2 Cert)
    {
        X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
        store.Open(OpenFlags.ReadWrite);
        store.Remove(Cert);
        store.Close();
    }

    [Fact]
    public void ACreatedCertificateEncryptsAnArchiveThatThenExtracts()
    {
        X509Certificate2 cert = Crypto.CreateCertificate("Zip Test " + Guid.NewGuid());
        try
        {
            // Compares thumbprints rather than objects, since the collection may hold other
            // instances of the same certificate.
            Assert.Contains(Crypto.get_AllChoosenCerts("01", true).Cast<X509Certificate2>(), c => c.Thumbprint == cert.Thumbprint);
            // Clicked before adding, so the entry is stored as "secret.txt" without its folder,
            // which the lookups below rely on.
            Form.ExcludePathToolStripMenuItem.PerformClick();
            string path = NewArchive(MakeFile("secret.txt", "top secret"));
            Form.EncryptWithCertificate();
            Form.CloseArchive();
            using (ZipFile zip = ZipFile.Read(path))
            {
                Assert.Equal(EncryptionAlgorithm.WinZipAes256, zip["secret.txt"].Encryption);
                // Read through the library alone, without a password, the entry is AES-256 and
                // refuses to extract, so the content really is encrypted.
                Assert.Throws<BadPasswordException>(() => zip["secret.txt"].Extract(new MemoryStream()));
            }

            Form.OpenArchive(path);
            string output = Path.Combine(Folder, "out");
            // Reopened through the form, the archive extracts without a password being given, so
            // the form recovers it itself and yields the original text.
            Form.ExtractEntries(Archive.EntryFileNames, output);
            Assert.Equal("top secret", File.ReadAllText(Path.Combine(output, "secret.txt")));

            // Without the password of an encrypted entry, nothing changes.
            string locked = Path.Combine(Folder, "locked.zip");
            // The password is set between the two entries, so "a.txt" is stored plain and only
            // "b.txt" is encrypted with a password the form does not know.
            using (ZipFile zip = new ZipFile(locked))
            {
                zip.AddEntry("a.txt", "plain");
                zip.Password = "unknown";
                zip.AddEntry("b.txt", "locked");
                zip.Save();
            }
            // The bytes are kept to prove afterwards that the file on disk did not change at all.
            byte[] before = File.ReadAllBytes(locked);
            Form.OpenArchive(locked);
            Form.EncryptWithCertificate();
            Assert.Equal("Wrong or missing password for b.txt: the archive stays as it was", Form.lblFeedback.Text);
            Assert.Equal(EncryptionAlgorithm.None, Archive["a.txt"].Encryption);
            Assert.Equal(before, File.ReadAllBytes(locked));
        }
        finally
        {
            // Runs even when an assertion fails, so the created certificate never stays in the
            // store.
            RemoveFromStore(cert);
        }
    }

    [Fact]
    public void AnArchiveForACertificateNotInTheStoresKeepsItsEntries()
    {
        X509Certificate2 cert = Crypto.CreateCertificate("Zip Gone " + Guid.NewGuid());
        // Removed at once, so no store holds the certificate the archive is encrypted for.
        RemoveFromStore(cert);
        string path = Path.Combine(Folder, "other.zip");
        using (ZipFile zip = new ZipFile(path))
        {
            zip.Password = "random";
            zip.Encryption = EncryptionAlgorithm.WinZipAes256;
            zip.AddEntry("secret.txt", "top secret");
            // The comment holds the Base64 of the password encrypted for that certificate.
            zip.Comment = Convert.ToBase64String(Crypto.EncryptWithCerts("random", new X509Certificate2Collection(cert)));
            zip.Save();
        }
        Form.OpenArchive(path);
        Assert.Equal("No certificate in the stores opens this archive", Form.lblFeedback.Text);
        // With no certificate to decrypt the comment, the form sets no password.
        Assert.Null(Archive.Password);
        Assert.Throws<Org.BouncyCastle.Cms.CmsException>(() => Crypto.DecryptWithCerts(Convert.FromBase64String(Archive.Comment)));
    }

    [Fact]
    public void TheHiddenTestItemMakesItsRoundTrip()
    {
        X509Certificate2 cert = Crypto.CreateCertificate("Zip Round Trip " + Guid.NewGuid());
        try
        {
            // The handler is private, so it is called by reflection.
            Invoke("TestToolStripMenuItem_Click");
            Assert.Equal("hannah", Crypto.DecryptWithCerts(Crypto.EncryptWithCerts("hannah", Crypto.get_AllChoosenCerts("11", false))));
        }
        finally
        {
            RemoveFromStore(cert);
        }
    }

    [Fact]
    public void ImportLicenseHandsTheKeyToTheRefusingModule()
    {
        // Cleared first so that a key saved by an earlier run cannot make the check pass.
        SelravioLic.Licensing.LastSavedKey = "";
        // A Windows Forms timer ticks on the UI thread, so it can fill in the dialog while the
        // click below is still busy; it polls every 200 ms until the dialog is visible.
        System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };
        timer.Tick += (s, e) =>
        {
            Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f is Licensing.LDialog);
            if (dialog is null || !dialog.Visible)
            {
                return;
            }
            timer.Stop();
            dialog.Controls["TextBox1"].Text = new string('K', 59);
            ((Button)dialog.Controls["OK_Button"]).PerformClick();
        };
        timer.Start();
        Form.ImportLicenseToolStripMenuItem.PerformClick();
        // The key must be saved by the time the click returns.
        Assert.Equal(new string('K', 59), SelravioLic.Licensing.LastSavedKey);
        Assert.Equal(0, Crypto.CrypterLicenses);
    }

    [Fact]
    public void InfoLinksOpenTheirPagesInTheBrowser()
    {
        string log = Path.Combine(Folder, "browser.log");
        Environment.SetEnvironmentVariable("XDG_OPEN_LOG", log);
        // Puts the stub folder, found five levels above the test binaries, first on a
        // colon-separated PATH, so the stub answers the browser launch.
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/browser")) + ":" + Environment.GetEnvironmentVariable("PATH"));
        Form.SelravioWebPageToolStripMenuItem.PerformClick();
        Form.SelravioBlogToolStripMenuItem.PerformClick();
        Form.SelravioSecureZIPBlogToolStripMenuItem.PerformClick();
        Form.SelravioHarddiskEncryptionToolStripMenuItem.PerformClick();
        Form.SelravioSmartcardMiddlewareToolStripMenuItem.PerformClick();
        Invoke("DONATEToolStripMenuItem_Click");
        // Polls up to 50 times at 100 ms, about five seconds, for the six expected lines.
        for (int i = 0; i < 50 && (!File.Exists(log) || File.ReadAllLines(log).Length < 6); i++)
        {
            Thread.Sleep(100);
        }
        // Distinct lines are counted, so the six items must each open a different page.
        Assert.Equal(6, File.ReadAllLines(log).Distinct().Count(l => l.StartsWith("https://")));
        Assert.Contains("https://www.selravio.com/", File.ReadAllLines(log));
    }
}
