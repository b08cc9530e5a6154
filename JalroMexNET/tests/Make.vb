' Builds what the tests need: small PDFs made in memory with iTextSharp, files in fresh folders
' under the temp folder, self-signed RSA certificates with their private keys made with
' BouncyCastle, and a check of whether PDF bytes open with a password. File writes into a new
' Folder unless InFolder is given, so calls that keep the default name never collide.
Imports BC = Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Security

''' <summary>
''' PDFs, certificates and folders the tests make for themselves.
''' </summary>
Friend Module Make

    ''' <summary>
    ''' Pages 3 gives three A4 pages reading "Page 1" to "Page 3"; a page break comes only before
    ''' the pages after the first.
    ''' </summary>
    Function Pdf(Optional ByVal Pages As Integer = 1, Optional ByVal WithField As Boolean = False, Optional ByVal WithXmp As Boolean = False, Optional ByVal OwnerPass As String = "") As Byte()
        Dim Output As New IO.MemoryStream
        Dim Doc As New Document(PageSize.A4)
        Dim Writer As PdfWriter = PdfWriter.GetInstance(Doc, Output)
        ' No user password is set, so the result opens without a password while the owner password
        ' guards the rights; printing is the only right allowed.
        If OwnerPass <> "" Then Writer.SetEncryption(Nothing, Text.Encoding.ASCII.GetBytes(OwnerPass), PdfWriter.ALLOW_PRINTING, PdfWriter.STANDARD_ENCRYPTION_128)
        If WithXmp Then Writer.CreateXmpMetadata()
        Doc.Open()
        For Page As Integer = 1 To Pages
            If Page > 1 Then Doc.NewPage()
            Doc.Add(New Paragraph("Page " & Page))
        Next
        If WithField Then
            Writer.AddAnnotation(New TextField(Writer, New Rectangle(50, 700, 250, 720), "name").GetTextField())
        End If
        Doc.Close()
        ' ToArray still works after Doc.Close has closed the stream.
        Return Output.ToArray()
    End Function

    ''' <summary>A new empty folder under the temp folder.</summary>
    Function Folder() As String
        ' A GUID in "N" form makes each folder new; CreateDirectory also makes the shared parent
        ' when it is missing.
        Dim Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "jalromex-tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Path)
        Return Path
    End Function

    Function File(ByVal Bytes() As Byte, Optional ByVal Name As String = "a.pdf", Optional ByVal InFolder As String = "") As String
        Dim Path As String = IO.Path.Combine(If(InFolder = "", Folder(), InFolder), Name)
        IO.File.WriteAllBytes(Path, Bytes)
        Return Path
    End Function

    ''' <summary>The same path written with backslashes, as the batch methods split paths.</summary>
    Function Windows(ByVal Path As String) As String
        ' Only forward slashes change: "/tmp/x/a.pdf" becomes "\tmp\x\a.pdf".
        Return Replace(Path, "/", "\")
    End Function

    ''' <summary>A self-signed certificate (DER) and its private key.</summary>
    Function Certificate(ByRef PrivateKey As BC.AsymmetricKeyParameter) As Byte()
        Dim Generator As New BC.Generators.RsaKeyPairGenerator
        Generator.Init(New BC.KeyGenerationParameters(New SecureRandom, 2048))
        Dim Keys As BC.AsymmetricCipherKeyPair = Generator.GenerateKeyPair()
        Dim Name As New Org.BouncyCastle.Asn1.X509.X509Name("CN=JalroMex Test")
        Dim CertGenerator As New Org.BouncyCastle.X509.X509V3CertificateGenerator
        ' A random serial of up to 64 bits tells apart certificates that share this subject, since
        ' CMS finds recipients by issuer and serial.
        CertGenerator.SetSerialNumber(New Org.BouncyCastle.Math.BigInteger(64, New SecureRandom))
        CertGenerator.SetIssuerDN(Name)
        CertGenerator.SetSubjectDN(Name)
        CertGenerator.SetNotBefore(Date.UtcNow.AddDays(-1))
        CertGenerator.SetNotAfter(Date.UtcNow.AddYears(1))
        CertGenerator.SetPublicKey(Keys.Public)
        PrivateKey = Keys.Private
        Return CertGenerator.Generate(New BC.Operators.Asn1SignatureFactory("SHA256WITHRSA", Keys.Private)).GetEncoded()
    End Function

    Function OpensWith(ByVal Bytes() As Byte, ByVal Password As String) As Boolean
        Try
            ' A PDF with an empty user password opens with Nothing as well; any exception, such as
            ' one from a wrong password, counts as not opening.
            Dim Reader As New PdfReader(Bytes, If(Password Is Nothing, Nothing, Text.Encoding.ASCII.GetBytes(Password)))
            Return Reader.NumberOfPages > 0
        Catch
            Return False
        End Try
    End Function

End Module
