' xUnit tests that drive class PDF through its public members: loading and saving, password and
' certificate encryption, batch runs, attachments with ZUGFeRD, barcodes, text pages and folder
' settings, plus the licence count and a regex helper. Each test makes its inputs with Make and
' checks the results by reading them back, mostly with PdfReader. Parallel runs are off for the
' whole assembly, so the folder settings that one test writes, and that a new PDF reads back, are
' not changed under another test.
Imports System.Security.Cryptography.X509Certificates
Imports BC = Org.BouncyCastle.Crypto

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PDFTests

    <Fact>
    Public Sub LoadsFromFileAndMemoryWithOrWithoutOwnerPassword()
        Dim Path As String = Make.File(Make.Pdf())
        Assert.True(New PDF().loadPDFFromFile(Path))
        Assert.True(CBool(New PDF().loadPDFFromMemory(IO.File.ReadAllBytes(Path))))
        Assert.True(New PDF().loadPDFFromFile(Make.File(Make.Pdf(OwnerPass:="owner")), "owner"))
        Assert.True(CBool(New PDF().loadPDFFromMemory(Make.Pdf(OwnerPass:="owner"), "owner", True)))
        ' A failed load gives False rather than raising, both for an empty path and for a missing
        ' file.
        Assert.False(New PDF().loadPDFFromFile(""))
        Assert.False(New PDF().loadPDFFromFile(Path & ".missing"))
        Dim Loaded As New PDF(Path)
        ' A failed load on a PDF that is already loaded drops the earlier document, so
        ' PDFFileBytes comes back empty.
        Assert.False(Loaded.loadPDFFromFile(Path & ".missing"))
        Assert.Empty(Loaded.PDFFileBytes)
        Assert.True(New PDF(Path).PDFFileBytes.Length > 0)
        Assert.True(New PDF(IO.File.ReadAllBytes(Path), "", True).PDFFileBytes.Length > 0)
    End Sub

    <Fact>
    Public Sub AppendModeKeepsTheOriginalBytes()
        Dim Original() As Byte = Make.Pdf(WithField:=True)
        ' With the third argument True, saving adds an update after the untouched original bytes.
        Dim Doc As New PDF(Original, "", True)
        Doc.TextField("name") = "appended"
        Dim Saved() As Byte = Doc.PDFFileBytes
        Assert.True(Saved.Length > Original.Length)
        Assert.Equal(Original, Saved.Take(Original.Length).ToArray())
        ' Without that argument the document is rewritten, so even its first Original.Length bytes
        ' differ.
        Dim Rewritten() As Byte = New PDF(Original).PDFFileBytes
        Assert.NotEqual(Original, Rewritten.Take(Original.Length).ToArray())
    End Sub

    <Fact>
    Public Sub SavesTheEditsWithTheCreatorAndProducerRewritten()
        Dim Doc As New PDF(Make.Pdf(WithField:=True))
        Doc.TextField("name") = "saved"
        Dim Path As String = IO.Path.Combine(Make.Folder(), "out.pdf")
        Assert.True(Doc.WritePDF2File(Path))
        Dim Reader As New PdfReader(Path)
        Assert.Equal("saved", Reader.AcroFields.GetField("name"))
        ' On save the Creator entry is rewritten to a fixed value.
        Assert.Equal("Selravio PDFlib", Reader.Info("Creator"))
        Assert.False(Doc.WritePDF2File(""))
        IO.File.WriteAllText(Path, "kept")
        ' With the second argument False an existing file is left alone: the call gives False and
        ' the file still holds "kept".
        Assert.False(Doc.WritePDF2File(Path, False))
        Assert.Equal("kept", IO.File.ReadAllText(Path))
    End Sub

    <Fact>
    Public Sub SetsReadsAndFlattensTextFields()
        Dim Doc As New PDF(Make.Pdf(WithField:=True))
        Doc.TextField("name") = "Jane"
        Assert.Equal("Jane", Doc.TextField("name"))
        ' An unknown field name reads as Nothing instead of raising.
        Assert.Null(Doc.TextField("unknown"))
        Doc.FlattenForm = True
        ' With FlattenForm on, no form fields remain in the saved bytes.
        Dim Reader As New PdfReader(Doc.PDFFileBytes)
        Assert.Equal(0, Reader.AcroFields.Fields.Count)
    End Sub

    <Fact>
    Public Sub PasswordEncryptionOpensOnlyWithItsPasswordAndKeepsThePlainDocument()
        ' The three sources are a plain rewrite, append mode, and append mode on a file already
        ' encrypted with the owner password "first".
        For Each Doc As PDF In {New PDF(Make.Pdf()), New PDF(Make.Pdf(), "", True), New PDF(Make.Pdf(OwnerPass:="first"), "first", True)}
            Dim Encrypted() As Byte = Doc.PassEncryptedPDFBytes("owner", "user")
            Assert.False(Make.OpensWith(Encrypted, Nothing))
            Assert.False(Make.OpensWith(Encrypted, "wrong"))
            ' Only the user password opens the result; no password and a wrong one both fail.
            Assert.True(Make.OpensWith(Encrypted, "user"))
            ' The encryption works on a copy: the loaded document still opens with no password.
            Assert.True(Make.OpensWith(Doc.PDFFileBytes, Nothing))
        Next
    End Sub

    <Fact>
    Public Sub CertificateEncryptionForFilesAndCollections()
        ' Keys(0) and Keys(1) are filled ByRef with the private keys of the two certificates.
        Dim Keys(1) As BC.AsymmetricKeyParameter
        Dim Ders()() As Byte = {Make.Certificate(Keys(0)), Make.Certificate(Keys(1))}
        ' b.pem holds DER bytes too; the parser tells DER from PEM by content, not by file name.
        Dim CertPaths() As String = {Make.File(Ders(0), "a.der"), Make.File(Ders(1), "b.pem")}
        Dim Both As New X509Certificate2Collection({New X509Certificate2(Ders(0)), New X509Certificate2(Ders(1))})
        For Each Doc As PDF In {New PDF(Make.Pdf()), New PDF(Make.Pdf(), "", True)}
            ' ForBoth names both recipients twice: once as a comma list with a space after the
            ' comma, once as a collection.
            Dim ForBoth()() As Byte = {Doc.CertEncryptedPDFBytes(CertPaths(0) & ", " & CertPaths(1)), Doc.CertEncryptedPDFBytes(Both)}
            ' Each result, made for both recipients or for the first alone, must open with the
            ' first certificate and its key, and must not open without them.
            For Each Encrypted() As Byte In ForBoth.Concat({Doc.CertEncryptedPDFBytes(CertPaths(0)), Doc.CertEncryptedPDFBytes(New X509Certificate2Collection(New X509Certificate2(Ders(0))))})
                Assert.False(Make.OpensWith(Encrypted, Nothing))
                Dim Reader As New PdfReader(New IO.MemoryStream(Encrypted), New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(Ders(0)), Keys(0))
                Assert.Equal(1, Reader.NumberOfPages)
            Next
            ' Only the two-recipient results are checked with the second key, because the others
            ' do not list it.
            For Each Encrypted() As Byte In ForBoth
                Dim Reader As New PdfReader(New IO.MemoryStream(Encrypted), New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(Ders(1)), Keys(1))
                Assert.Equal(1, Reader.NumberOfPages)
            Next
            ' A list that holds only blanks names no certificate and gives Nothing.
            Assert.Null(Doc.CertEncryptedPDFBytes(" "))
            Assert.True(Make.OpensWith(Doc.PDFFileBytes, Nothing))
        Next
    End Sub

    <Fact>
    Public Sub FreeEditionBatchEncryptsTheFirstFileOnly()
        Dim Source As String = Make.Folder()
        Dim Files() As String = {Make.Windows(Make.File(Make.Pdf(), "a.pdf", Source)), Make.Windows(Make.File(Make.Pdf(), "b.pdf", Source))}
        Dim Doc As New PDF
        Dim Counts As New List(Of Integer)
        ' Ticks are stored negated so that starts and ticks share one list: {1, -1} means one file
        ' announced and one file done.
        AddHandler Doc.StartListEncryption, Sub(Count) Counts.Add(Count)
        AddHandler Doc.EncryptionTick, Sub(Current) Counts.Add(-Current)
        ' With the licence module refusing, the batch encrypts only the first file; output into
        ' the source folder gets the "encrypted_" prefix.
        Assert.True(CBool(Doc.EncryptFileListWithPassword(Files, "owner", "user", Make.Windows(Source) & "\", New PDF.PDFPerms With {.PRINTING = True})))
        Assert.Equal({1, -1}, Counts.ToArray())
        Assert.True(Make.OpensWith(IO.File.ReadAllBytes(IO.Path.Combine(Source, "encrypted_a.pdf")), "user"))
        Assert.False(Make.OpensWith(IO.File.ReadAllBytes(IO.Path.Combine(Source, "encrypted_a.pdf")), Nothing))
        Assert.False(IO.File.Exists(IO.Path.Combine(Source, "encrypted_b.pdf")))

        Dim Output As String = Make.Folder()
        Dim Key As BC.AsymmetricKeyParameter = Nothing
        ' The two certificates come from separate key pairs; Key ends up with the second call's
        ' private key.
        Dim Certs As New X509Certificate2Collection({New X509Certificate2(Make.Certificate(Key)), New X509Certificate2(Make.Certificate(Key))})
        ' An existing "encrypted_" file beside the source is kept when DoOverwrite is False.
        Doc.EncryptFileListWithPassword(Files, "other", "other", Make.Windows(Source), New PDF.PDFPerms, False)
        ' With DoOverwrite False the file is kept: encrypted_a.pdf still opens with "user"
        ' afterwards, so neither batch replaced it.
        Doc.EncryptFileListWithCertificateList(Files, Certs, Make.Windows(Source), New PDF.PDFPerms, False)
        Assert.True(Make.OpensWith(IO.File.ReadAllBytes(IO.Path.Combine(Source, "encrypted_a.pdf")), "user"))
        ' In another folder the encrypted file keeps its name a.pdf, and again only the first file
        ' is written.
        Assert.True(CBool(Doc.EncryptFileListWithCertificateList(Files, Certs, Make.Windows(Output), New PDF.PDFPerms)))
        Assert.False(Make.OpensWith(IO.File.ReadAllBytes(IO.Path.Combine(Output, "a.pdf")), Nothing))
        Assert.False(IO.File.Exists(IO.Path.Combine(Output, "b.pdf")))
        ' An empty certificate collection makes the batch give False.
        Assert.False(CBool(Doc.EncryptFileListWithCertificateList(Files, New X509Certificate2Collection, Make.Windows(Output), New PDF.PDFPerms)))
    End Sub

    <Fact>
    Public Sub AttachmentsAndZUGFeRDAreEmbeddedAndReadBack()
        Dim Folder As String = Make.Folder()
        Dim Input As String = Make.File(Make.Pdf(WithXmp:=True), "in.pdf", Folder)
        Dim Xml As String = Make.File(Text.Encoding.UTF8.GetBytes("<Invoice>1</Invoice>"), "invoice.xml", Folder)
        Dim Extra As String = Make.File(Text.Encoding.UTF8.GetBytes("terms"), "terms.txt", Folder)
        Dim Output As String = IO.Path.Combine(Folder, "out.pdf")
        Dim Doc As New PDF
        Assert.True(Doc.AddZUGFeRD2PDF(Input, Xml, Output, 1, "1.0", True, "", False, Make.Windows(Extra)))

        Dim Attached() As PDF.File_Attachment = Doc.FileAttachments(Output)
        ' The invoice XML is attached as "ZUGFeRD-invoice.xml" and the extra file under its own
        ' name; sorting ordinally makes the check independent of the order returned.
        Assert.Equal({"ZUGFeRD-invoice.xml", "terms.txt"}, Attached.Select(Function(A) A.FileName).OrderBy(Function(N) N, StringComparer.Ordinal).ToArray())
        Assert.Equal("<Invoice>1</Invoice>", Text.Encoding.UTF8.GetString(Attached.First(Function(A) A.FileName.EndsWith(".xml")).FileBytes))

        Dim Reader As New PdfReader(Output)
        ' The catalog's AF array lists both embedded files.
        Assert.Equal(2, Reader.Catalog.GetAsArray(New PdfName("AF")).Size)
        Dim Xmp As String = Text.Encoding.UTF8.GetString(Reader.Metadata)
        Assert.Contains("urn:ferd:pdfa:CrossIndustryDocument:invoice:1p0#", Xmp)
        Assert.Contains("COMFORT", Xmp)
        Assert.Empty(Doc.FileAttachments(Input))
        ' Both files are four bytes long, and both must be kept in the order given.
        Dim SameSize() As PDF.FileAttachment = {New PDF.FileAttachment With {.FileCompletePath = Make.Windows(Make.File(Text.Encoding.UTF8.GetBytes("aaaa"), "one.txt", Folder))},
                                                New PDF.FileAttachment With {.FileCompletePath = Make.Windows(Make.File(Text.Encoding.UTF8.GetBytes("bbbb"), "two.txt", Folder))}}
        Assert.True(Doc.AddAttachments2PDF(Input, SameSize, Output, True))
        Assert.Equal({"one.txt", "two.txt"}, Doc.FileAttachments(Output).Select(Function(A) A.FileName).ToArray())
        ' A Nothing attachment list gives False.
        Assert.False(Doc.AddAttachments2PDF(Input, Nothing, Output))
    End Sub

    <Fact>
    Public Sub BarcodesAndNewDocuments()
        Dim Doc As New PDF
        Dim X As Single, Y As Single
        ' X and Y come back ByRef as the image's width and height in pixels; for this content the
        ' image is wider than it is tall.
        Dim Png() As Byte = Doc.BarCodeImageBA("Invoice 42", X, Y)
        Using Picture As New Drawing.Bitmap(New IO.MemoryStream(Png))
            Assert.Equal(CInt(X), Picture.Width)
            Assert.Equal(CInt(Y), Picture.Height)
            Assert.True(Y > 0 AndAlso X > Y)
        End Using
        ' The stream form gives the same PNG bytes as the byte form for the same content and
        ' defaults.
        Assert.Equal(Png, Doc.BarCodeImage("Invoice 42").ToArray())
        ' A given size is in points: 200 by 300 comes back as the first page's size, and no size
        ' gives A4.
        Dim Page As Rectangle = New PdfReader(Doc.NewDocumentBA(200, 300)).GetPageSize(1)
        Assert.Equal({200.0F, 300.0F}, {Page.Width, Page.Height})
        Assert.Equal(PageSize.A4.Height, New PdfReader(Doc.NewDocument().ToArray()).GetPageSize(1).Height)
    End Sub

    <Fact>
    Public Sub Ascii2PDFWritesTheTextWithALetterhead()
        Dim Folder As String = Make.Folder()
        Dim Letterhead As String = Make.File(Make.Pdf(), "head.pdf", Folder)
        Dim Output As String = IO.Path.Combine(Folder, "text.pdf")
        ' There are 120 lines, more than one page holds, so the text must run over several pages.
        Dim Text As String = String.Join(vbCrLf, Enumerable.Repeat("A line of text", 120))
        Assert.True(New PDF().Ascii2PDF(Text, Output, "Helvetica", 11, 14, Letterhead, True))
        Dim Reader As New PdfReader(Output)
        Assert.True(Reader.NumberOfPages > 1)
        ' The letterhead shows up as an XObject in the resources of page 1 only; page 2 has none.
        Assert.NotNull(Reader.GetPageN(1).GetAsDict(PdfName.Resources).GetAsDict(PdfName.Xobject))
        Assert.Null(Reader.GetPageN(2).GetAsDict(PdfName.Resources).GetAsDict(PdfName.Xobject))
        Assert.False(New PDF().Ascii2PDF(Text, ""))
    End Sub

    <Fact>
    Public Sub FolderSettingsAndTheOpenDialog()
        Dim Folder As String = Make.Folder()
        Dim Doc As New PDF
        Doc.LastLoadFolderProperty = Folder
        ' The setter adds a trailing backslash.
        Assert.Equal(Folder & "\", Doc.LastLoadFolderProperty)
        Doc.LastLoadFolderProperty = ""
        ' Setting an empty folder keeps the stored one, and a new PDF reads it back, so the value
        ' outlives the instance.
        Assert.Equal(Folder & "\", New PDF().LastLoadFolderProperty)
        Doc.LastOutPutFolderProperty = Folder & "out"
        Assert.Equal(Folder & "out\", Doc.LastOutPutFolderProperty)
        Dim Dialog As Windows.Forms.OpenFileDialog = Doc.GetOpenFileDialog("Pick", True, "PDF|*.pdf")
        ' The dialog starts in the stored load folder, trailing backslash included.
        Assert.Equal({"Pick", "PDF|*.pdf", Folder & "\"}, {Dialog.Title, Dialog.Filter, Dialog.InitialDirectory})
        Assert.True(Dialog.Multiselect)
    End Sub

    <Fact>
    Public Sub TheRefusingLicenceModuleGivesNoLicences()
        ' The licence module in this setup gives no licences, so both counts are 0 and no time
        ' licence holds.
        Assert.Equal(0, New PDF().CrypterLicenses)
        Assert.Equal(0, Crypto.CrypterLicenses)
        Assert.False(Crypto.TimeLicensed)
    End Sub

    <Fact>
    Public Sub PatternExistMatchesWithoutCase()
        ' Matching ignores case: "ab+c" finds "ABBC".
        Assert.True(ReguEx.PatternExist("ab+c", "xABBCx"))
        Assert.False(ReguEx.PatternExist("ab+c", "xACx"))
        ' An invalid pattern gives False rather than raising.
        Assert.False(ReguEx.PatternExist("(", "x(x"))
    End Sub

End Class
