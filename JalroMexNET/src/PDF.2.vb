' Wraps iTextSharp to load a PDF from a path or byte array, edit its form fields, save it, and
' produce password- or certificate-encrypted copies, one at a time or for a list of files. A load
' creates a PdfReader plus a PdfStamper that writes into a MemoryStream. Those three fields are
' the shared state every other member works on. Getting the bytes goes through ReloadToReader,
' which closes the stamper, captures the output and reopens a new reader and stamper on it, so
' editing can continue. Encryption reloads in full-rewrite mode, encrypts a final copy, then
' reloads the unencrypted bytes so the object stays usable. Nearly every member uses On Error
' Resume Next and reports failure through return values instead of exceptions.
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports iTextSharp.text.pdf
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
''' <summary>
''' Holds at most one loaded document at a time; loading another one releases the current reader,
''' stamper and stream first.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> Public Class PDF
    ''' <summary>
    ''' Set only after both a reader and a stamper exist; ReloadToReader clears it while the stamper
    ''' is being replaced.
    ''' </summary>
    Private _pdfloaded As Boolean = False
    ''' <summary>
    ''' Owner password of the loaded document, reused as the reader password whenever the output
    ''' bytes are opened again.
    ''' </summary>
    Private _password As String = ""
    ''' <summary>
    ''' When True, stampers are opened for an incremental update, and usage rights and the
    ''' Creator/Producer entries are left as they were.
    ''' </summary>
    Private _appendmode As Boolean = False
    ''' <summary>
    ''' Cached license count, typed Object and starting at 0; a value of 0 makes the list methods
    ''' run in free-edition mode.
    ''' </summary>
    Private _licenses As Object = 0
    ''' <summary>
    ''' The stamper always writes into MemStream, and its bytes are complete only after the stamper
    ''' is closed, which ReloadToReader does.
    ''' </summary>
    Private DocReader As PdfReader
    Private Stamper As PdfStamper
    Private MemStream As MemoryStream
#Region "Events"
    ''' <summary>
    ''' Raised once per list run with the length of the file array after any free-edition trimming.
    ''' </summary>
    Public Event StartListEncryption(ByVal FileCount As Integer)
    Public Event StopListEncryption()
    ''' <summary>
    ''' CurrentDoc is 1-based and counts every entry, including files that are later skipped.
    ''' </summary>
    Public Event EncryptionTick(ByVal CurrentDoc As Integer)
#End Region
#Region "Destroyers"
    ''' <summary>
    ''' Releases reader, stream and stamper in a sequence that tolerates fields that are already
    ''' Nothing or already closed, because each failing call is skipped. It also resets append mode
    ''' and the password, so callers that need them afterwards must save them first, as the load and
    ''' encryption methods do.
    ''' </summary>
    Public Sub UnloadAll()
        On Error Resume Next
        Me._appendmode = False
        Me._password = ""
        Me._pdfloaded = False
        Me.DocReader.Dispose()
        Me.MemStream.Dispose()
        Me.Stamper.Dispose()
        Me.Stamper.Close()
        Me.DocReader.Close()
        Me.MemStream.Close()
        Me.DocReader.Dispose()
        Me.MemStream.Dispose()
        Me.Stamper.Dispose()
        ' With the references cleared, later FileLength checks fail, and the load methods treat
        ' that as not loaded.
        Me.DocReader = Nothing
        Me.Stamper = Nothing
        Me.MemStream = Nothing
        Err.Clear()
    End Sub
#End Region
#Region "Generic Properties"
    Public Property LastLoadFolderProperty() As String
        Get
            On Error Resume Next
            ' Reload picks up values saved by other instances before the value is read.
            My.Settings.Reload()
            Return My.Settings.LoadFolder
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            ' Empty input is ignored so a stored folder is never blanked; otherwise a trailing
            ' backslash is ensured, e.g. C:\out becomes C:\out\.
            If value <> "" Then
                If Microsoft.VisualBasic.Right(value, 1) <> "\" Then
                    value = value & "\"
                End If
                My.Settings.LoadFolder = value
                My.Settings.Save()
            End If
            Err.Clear()
        End Set
    End Property
    Public Property LastOutPutFolderProperty() As String
        Get
            On Error Resume Next
            My.Settings.Reload()
            ' When no output folder is stored yet, the load folder becomes the output folder and
            ' is saved, so the next read returns it directly.
            If My.Settings.OutPutFolder = "" Then
                My.Settings.OutPutFolder = My.Settings.LoadFolder
                My.Settings.Save()
            End If
            Return My.Settings.OutPutFolder
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            If value <> "" Then
                If Microsoft.VisualBasic.Right(value, 1) <> "\" Then
                    value = value & "\"
                End If
                My.Settings.OutPutFolder = value
                My.Settings.Save()
            End If
            Err.Clear()
        End Set
    End Property
    Public ReadOnly Property AllChoosenCerts(Optional ByVal StoreMask As String = "01", Optional ByVal IsSignatureEnabledOnly As Boolean = False) As X509Certificate2Collection
        Get
            On Error Resume Next
            ' Any error leaves c as Nothing, so callers receive Nothing instead of an exception.
            Dim c As X509Certificate2Collection = Crypto.AllChoosenCerts(StoreMask, IsSignatureEnabledOnly)
            Err.Clear()
            Return c
        End Get
    End Property
#End Region
#Region "Load / Save"
    ''' <summary>
    ''' Creates an empty object; LiveCycleMode sets append mode for documents loaded later.
    ''' </summary>
    Public Sub New(Optional ByVal LiveCycleMode As Boolean = False)
        On Error Resume Next
        Me._appendmode = LiveCycleMode
        Me._pdfloaded = False
        Err.Clear()
    End Sub
    Public Function GetOpenFileDialog(Optional ByVal FileOpenTitle As String = "Select file", Optional ByVal MultiSelect As Boolean = False, Optional ByVal Filter As String = "") As OpenFileDialog
        On Error Resume Next
        ' A failure in the shared dialog helper leaves c as Nothing, which is returned.
        Dim c As OpenFileDialog = Dialogs.GetOpenFileDialog(FileOpenTitle, MultiSelect, Filter)
        Err.Clear()
        Return c
    End Function
    Public Sub New(ByVal PDFPath As String, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False)
        On Error Resume Next
        ' Setting append mode before the load means it stays on even when loading fails early.
        If ForceLiveCycleMode Then
            Me._appendmode = True
        End If
        Me._pdfloaded = loadPDFFromFile(PDFPath, OwnwerPass, ForceLiveCycleMode)
        Err.Clear()
    End Sub
    Public Sub New(ByVal PDFBytes() As Byte, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False)
        On Error Resume Next
        If ForceLiveCycleMode Then
            Me._appendmode = True
        End If
        Me._pdfloaded = loadPDFFromMemory(PDFBytes, OwnwerPass, ForceLiveCycleMode)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Returns True only when a reader and a stamper were both created. Failures never raise. When
    ''' ForceLiveCycleMode is set, append mode stays on for this object afterwards. A document
    ''' loaded earlier is released first, so a failed load leaves the object unloaded.
    ''' </summary>
    Public Function loadPDFFromFile(ByVal PDFPath As String, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False) As Boolean
        On Error Resume Next
        Dim pass() As Byte = New Byte() {}
        Dim prod As String = ""
        Dim auth As Integer = Crypto.CrypterLicenses
        ' UnloadAll clears append mode, so the current value is saved here and restored right
        ' after.
        Dim bAppend As Boolean = Me._appendmode
        UnloadAll()
        Me._appendmode = bAppend
        If ForceLiveCycleMode Then
            Me._appendmode = True
        End If

        loadPDFFromFile = False
        If PDFPath <> "" Then
            If File.Exists(PDFPath) Then
                If Err.Number = 0 Then
                    If OwnwerPass = "" Then
                        Me.DocReader = New iTextSharp.text.pdf.PdfReader(PDFPath)
                    Else
                        ' The owner password is passed as ASCII bytes; under this encoding,
                        ' characters outside ASCII become question marks.
                        pass = System.Text.Encoding.ASCII.GetBytes(OwnwerPass)
                        Me.DocReader = New iTextSharp.text.pdf.PdfReader(PDFPath, pass)
                    End If
                End If
            End If
        End If
        ' Clears errors from a missing file or a bad password; if no reader was built, the
        ' FileLength access below raises instead.
        Err.Clear()
        ' If this condition itself raises, Resume Next continues inside the block, so the
        ' Err.Number test below is what actually stops a failed load.
        If Me.DocReader.FileLength > 0 Then
            If Err.Number = 0 Then
                ' Usage rights are removed only when the document will be fully rewritten; in
                ' append mode the original bytes and their rights are kept.
                If Me.DocReader.HasUsageRights And Not Me._appendmode Then
                    Me.DocReader.RemoveUsageRights()
                End If
                If Me.DocReader.IsEncrypted And Not Me._appendmode Then
                    Me.DocReader.RemoveUsageRights()
                End If
                Me.MemStream = New MemoryStream
                If Not Me._appendmode Then
                    Me.Stamper = New iTextSharp.text.pdf.PdfStamper(Me.DocReader, Me.MemStream)
                Else
                    ' ChrW(0) keeps the source PDF version, and True makes the stamper append an
                    ' incremental update after the original bytes.
                    Me.Stamper = New iTextSharp.text.pdf.PdfStamper(Me.DocReader, Me.MemStream, ChrW(0), True)
                End If
                If Not Me._appendmode Then
                    ' Creator and Producer are replaced with a fixed product string when they are
                    ' empty or contain any of three lowercase markers. LCase makes the test
                    ' case-insensitive, so a Producer of "iText 5" is replaced. MoreInfo takes
                    ' effect when the stamper closes.
                    Dim inf As System.util.INullValueDictionary(Of String, String) = Me.DocReader.Info
                    If inf.Count > 0 Then
                        prod = LCase(inf("Creator"))
                        If prod = "" Or InStr(prod, "itext") > 0 Or InStr(prod, "ised") > 0 Or InStr(prod, "quick pdf") > 0 Then
                            inf("Creator") = "Selravio PDFlib"
                            inf("Creator") = "Selravio PDFlib"
                            inf.Add("Creator", "Selravio PDFlib")
                            Me.Stamper.MoreInfo = inf
                        End If
                        prod = LCase(inf("Producer"))
                        If prod = "" Or InStr(prod, "itext") > 0 Or InStr(prod, "ised") > 0 Or InStr(prod, "quick pdf") > 0 Then
                            inf("Producer") = "Selravio PDFlib"
                            inf("Producer") = "Selravio PDFlib"
                            inf.Add("Producer", "Selravio PDFlib")
                            Me.Stamper.MoreInfo = inf
                        End If
                    End If
                End If
                loadPDFFromFile = True
                Me._password = OwnwerPass
                Me._pdfloaded = True
                loadPDFFromFile = True
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Byte-array twin of loadPDFFromFile with the same steps, except that encrypted input does not
    ''' also trigger RemoveUsageRights. It is declared without a return type, so it returns a boxed
    ''' Boolean.
    ''' </summary>
    Public Function loadPDFFromMemory(ByVal PDFBytes() As Byte, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False)
        On Error Resume Next
        Dim pass() As Byte = New Byte() {}
        Dim prod As String = ""
        Dim bAppend As Boolean = Me._appendmode
        UnloadAll()
        Me._appendmode = bAppend
        If ForceLiveCycleMode Then
            Me._appendmode = True
        End If
        loadPDFFromMemory = False
        ' An empty array builds no reader; a Nothing array raises here, the error is skipped, and
        ' the result is the same not-loaded outcome.
        If PDFBytes.Length > 0 Then
            If OwnwerPass = "" Then
                Me.DocReader = New iTextSharp.text.pdf.PdfReader(PDFBytes)
            Else
                pass = System.Text.Encoding.ASCII.GetBytes(OwnwerPass)
                Me.DocReader = New iTextSharp.text.pdf.PdfReader(PDFBytes, pass)
            End If
        End If
        Err.Clear()
        If Me.DocReader.FileLength > 0 Then
            If Err.Number = 0 Then
                If Me.DocReader.HasUsageRights And Not Me._appendmode Then
                    Me.DocReader.RemoveUsageRights()
                End If
                Me.MemStream = New MemoryStream
                If Not Me._appendmode Then
                    Me.Stamper = New iTextSharp.text.pdf.PdfStamper(Me.DocReader, Me.MemStream)
                Else
                    Me.Stamper = New iTextSharp.text.pdf.PdfStamper(Me.DocReader, Me.MemStream, ChrW(0), True)
                End If
                If Not Me._appendmode Then
                    Dim inf As System.util.INullValueDictionary(Of String, String) = Me.DocReader.Info
                    If inf.Count > 0 Then
                        prod = LCase(inf("Creator"))
                        If prod = "" Or InStr(prod, "itext") > 0 Or InStr(prod, "ised") > 0 Or InStr(prod, "quick pdf") > 0 Then
                            inf("Creator") = "Selravio PDFlib"
                            inf("Creator") = "Selravio PDFlib"
                            inf.Add("Creator", "Selravio PDFlib")
                            Me.Stamper.MoreInfo = inf
                        End If
                        prod = LCase(inf("Producer"))
                        If prod = "" Or InStr(prod, "itext") > 0 Or InStr(prod, "ised") > 0 Or InStr(prod, "quick pdf") > 0 Then
                            inf("Producer") = "Selravio PDFlib"
                            inf("Producer") = "Selravio PDFlib"
                            inf.Add("Producer", "Selravio PDFlib")
                            Me.Stamper.MoreInfo = inf
                        End If
                    End If
                End If
                Me._password = OwnwerPass
                Me._pdfloaded = True
                loadPDFFromMemory = True
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Reading this property has side effects. It closes the current stamper, so pending edits and
    ''' FlattenForm are written, and then reopens a fresh reader and stamper on the result. It
    ''' returns an empty array when nothing is loaded or the reload fails.
    ''' </summary>
    Public ReadOnly Property PDFFileBytes() As Byte()
        Get
            On Error Resume Next
            ' bytHold(-1) is a zero-length array, and it is returned unchanged if ReloadToReader
            ' produces nothing.
            Dim bytHold(-1) As Byte
            Dim bytFinal() As Byte = bytHold
            ReloadToReader(bytHold)
            If bytHold.Length > 0 Then
                bytFinal = bytHold
            End If
            Err.Clear()
            Return bytFinal
        End Get
    End Property
    ''' <summary>
    ''' Returns True only if the file was written and exists after writing. An empty document, an
    ''' empty name, or an existing file with overwrite off writes nothing.
    ''' </summary>
    Public Function WritePDF2File(ByVal Filename As String, Optional ByVal overwrite As Boolean = True) As Boolean
        On Error Resume Next
        ' Getting the bytes also reloads the document, so the object stays editable after writing.
        Dim bytPDF() As Byte = PDFFileBytes
        WritePDF2File = False
        If Filename <> "" And bytPDF.Length > 0 Then
            If overwrite Then
                ' If the delete fails, the file still exists and the check below writes nothing.
                If File.Exists(Filename) Then
                    File.Delete(Filename)
                End If
            End If
            If Not File.Exists(Filename) Then
                File.WriteAllBytes(Filename, bytPDF)
                WritePDF2File = File.Exists(Filename)
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Finalizes the stamper output into PDFBytes and rebuilds the reader and stamper on it, so the
    ''' object stays loaded for more edits. The encryption properties rely on PDFBytes holding the
    ''' unencrypted bytes before they set encryption on the new stamper.
    ''' </summary>
    Private Sub ReloadToReader(Optional ByRef PDFBytes() As Byte = Nothing)
        On Error Resume Next
        Dim prod As String = ""
        Dim auth As Integer = 0
        ' Applies the same Creator/Producer replacement rule as at load time, without the Add
        ' calls.
        If Not Me._appendmode Then
            Dim inf As System.util.INullValueDictionary(Of String, String) = Me.DocReader.Info
            If inf.Count > 0 Then
                prod = LCase(inf("Creator"))
                If prod = "" Or InStr(prod, "itext") > 0 Or InStr(prod, "ised") > 0 Or InStr(prod, "quick pdf") > 0 Then
                    inf("Creator") = "Selravio PDFlib"
                    inf("Creator") = "Selravio PDFlib"
                    Me.Stamper.MoreInfo = inf
                End If
                prod = LCase(inf("Producer"))
                If prod = "" Or InStr(prod, "itext") > 0 Or InStr(prod, "ised") > 0 Or InStr(prod, "quick pdf") > 0 Then
                    inf("Producer") = "Selravio PDFlib"
                    inf("Producer") = "Selravio PDFlib"
                    Me.Stamper.MoreInfo = inf
                End If
            End If
        End If
        ' Keeps MemStream open when the stamper closes, because its contents are copied out and
        ' parsed again below.
        Me.Stamper.Writer.CloseStream = False
        Me.Stamper.Close()
        Me.MemStream.Flush()
        ' Rewinds the stream so the new PdfReader below reads it from the beginning.
        Me.MemStream.Position = 0
        Me.DocReader.Close()
        Me.DocReader.Dispose()
        Me.DocReader = Nothing
        ' Stays False until a new stamper exists, so a failed reopen leaves the object marked
        ' unloaded.
        Me._pdfloaded = False
        PDFBytes = Me.MemStream.ToArray
        ' The stored owner password opens the bytes again, which stay encrypted in append mode.
        Me.DocReader = New iTextSharp.text.pdf.PdfReader(Me.MemStream, System.Text.Encoding.ASCII.GetBytes(Me._password))
        If Me.DocReader.FileLength > 0 Then
            If Err.Number = 0 Then
                ' Usage rights are removed here outside append mode, as at load time.
                If Not Me._appendmode Then Me.DocReader.RemoveUsageRights()
                ' The old stream is closed only after the new reader has been built from it; the
                ' new stamper writes into a fresh stream so the output of successive reloads never
                ' mixes.
                Me.MemStream.Close()
                Me.MemStream.Dispose()
                Me.MemStream = New MemoryStream
                If Not Me._appendmode Then
                    Me.Stamper = New iTextSharp.text.pdf.PdfStamper(Me.DocReader, Me.MemStream)
                Else
                    Me.Stamper = New iTextSharp.text.pdf.PdfStamper(Me.DocReader, Me.MemStream, ChrW(0), True)
                End If
                Me._pdfloaded = True
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Applies only to the current stamper and takes effect when that stamper closes, e.g. on the
    ''' next PDFFileBytes read. A reload creates a new stamper with flattening off, so set it again
    ''' after reading bytes.
    ''' </summary>
    Public WriteOnly Property FlattenForm() As Boolean
        Set(ByVal value As Boolean)
            On Error Resume Next
            Me.Stamper.FormFlattening = value
            Err.Clear()
        End Set
    End Property
#End Region
#Region "Reader Functions"
    Public Property TextField(ByVal FieldName As String) As String
        Get
            On Error Resume Next
            ' The getter returns a value only for AcroForm text fields (iText field type 4); any
            ' other type, a missing field or a form without fields returns Nothing.
            Dim acrof As iTextSharp.text.pdf.AcroFields = Me.Stamper.AcroFields
            If acrof.Fields.Count > 0 Then
                If acrof.GetFieldType(FieldName) = 4 Then
                    Return acrof.GetField(FieldName)
                End If
            End If
            Err.Clear()
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim xf As String = ""
            Dim acrof As iTextSharp.text.pdf.AcroFields = Me.Stamper.AcroFields
            Dim bXFADone As Boolean = False
            ' XFA takes precedence: if the name resolves to a node in the XFA datasets, only that
            ' node is set and the AcroForm field is left as it is.
            xf = acrof.Xfa.FindFieldName(FieldName, acrof)
            If xf <> "" Then
                Err.Clear()
                Dim nod As XmlNode = Nothing
                nod = acrof.Xfa.FindDatasetsNode(xf)
                If Err.Number = 0 Then
                    If Not nod Is Nothing Then
                        If Err.Number = 0 Then
                            bXFADone = True
                            acrof.Xfa.SetNodeText(nod, value)
                        End If
                    End If
                End If
            End If
            ' Falls back to AcroForm and writes only when the value differs, so an unchanged field
            ' is not touched.
            If acrof.Fields.Count > 0 And Not bXFADone Then
                If acrof.GetFieldType(FieldName) = 4 Then
                    If acrof.GetField(FieldName) <> value Then
                        acrof.SetField(FieldName, value)
                    End If
                End If
            End If
            Err.Clear()
        End Set
    End Property
#End Region
#Region "Test stuff"
    ''' <summary>
    ''' Writes a password-encrypted copy with empty passwords and a copy encrypted for one
    ''' certificate file to fixed paths. It has no error handler, so any failure raises to the
    ''' caller.
    ''' </summary>
    Public Sub Test()
        ' Both calls reload the unencrypted document afterwards, so the second call encrypts the
        ' same content as the first.
        Dim pwd() As Byte = PassEncryptedPDFBytes("", "")
        Dim cert() As Byte = CertEncryptedPDFBytes("c:\cer.cer")
        File.WriteAllBytes("c:\cerencrypted.pdf", cert)
        File.WriteAllBytes("c:\passencrypted.pdf", pwd)
    End Sub
#End Region
#Region "Com functions"
    Public ReadOnly Property CrypterLicenses() As Integer
        Get
            On Error Resume Next
            ' Caches the count once it is 1 or more; a result of 0 or less is fetched again on the
            ' next read.
            If Me._licenses < 1 Then Me._licenses = Crypto.CrypterLicenses
            Dim cnt As Integer = Me._licenses
            Err.Clear()
            Return cnt
        End Get
    End Property
    ''' <summary>
    ''' Returns encrypted bytes while leaving the object loaded with the unencrypted document and
    ''' its original append mode and password. Returns Nothing if any step fails.
    ''' </summary>
    Public ReadOnly Property PassEncryptedPDFBytes(ByVal OwnerPass As String, ByVal UserPass As String, Optional ByVal Perms As Integer = 256, Optional ByVal EncryptionLevel As Integer = 1) As Byte()
        Get
            On Error Resume Next
            Dim ret() As Byte = Nothing
            Dim retFinal() As Byte = Nothing
            Dim iPerms As Integer = Perms
            Dim iEncLevel As Integer = EncryptionLevel
            Dim ustf8 As New System.Text.UTF8Encoding
            Dim bUser() As Byte = ustf8.GetBytes(UserPass)
            Dim bOwner() As Byte = ustf8.GetBytes(OwnerPass)
            ' Append mode and password are saved here because UnloadAll below clears both.
            Dim bAppend As Boolean = Me._appendmode
            Dim sPassword As String = Me._password

            Err.Clear()
            If Err.Number = 0 Then
                ' Append mode is turned off for the reload, so the stamper that receives
                ' SetEncryption rewrites the whole document.
                Me._appendmode = False
                ' ret receives the unencrypted bytes, which are used below to restore the object.
                ReloadToReader(ret)
                ' SetEncryption takes the user password before the owner password, the reverse of
                ' this property's parameter order.
                Me.Stamper.SetEncryption(iEncLevel, UserPass, OwnerPass, iPerms)
                Me.Stamper.Writer.CloseStream = False
                ' Closing the stamper writes the encrypted output into MemStream, which stays open
                ' because CloseStream is False.
                Me.Stamper.Close()
                Me.MemStream.Flush()
                Me.MemStream.Position = 0
                retFinal = Me.MemStream.ToArray
                UnloadAll()
                Me._pdfloaded = False
                Me._appendmode = bAppend
                ' The reload uses the saved original password, not the new ones, because ret is
                ' the unencrypted copy.
                loadPDFFromMemory(ret, sPassword)
            End If
            Err.Clear()
            Return retFinal
        End Get
    End Property
    ''' <summary>
    ''' Perms defaults to a single entry of 256 when it is Nothing or empty, and with fewer entries
    ''' than certificates each certificate gets its first entry. Returns Nothing when
    ''' the list is blank or yields no certificate. Like the password variant, it leaves the object
    ''' holding the unencrypted document.
    ''' </summary>
    Public ReadOnly Property CertEncryptedPDFBytes(ByVal CSVCertPathList As String, Optional ByVal Perms() As Integer = Nothing, Optional ByVal EncryptionLevel As Integer = 3) As Byte()
        Get
            On Error Resume Next
            Dim ret() As Byte = Nothing
            Dim retFinal() As Byte = Nothing
            Dim iPerms() As Integer = New Integer() {}
            Dim iEncLevel As Integer = EncryptionLevel
            Dim bAppend As Boolean = Me._appendmode
            If Trim(CSVCertPathList) <> "" Then
                If Perms Is Nothing Then
                    ReDim iPerms(0)
                    iPerms(0) = 256
                Else
                    Err.Clear()
                    ' Length is read under an error check; if it raised, a single 256 entry is
                    ' used instead.
                    If Perms.Length > 0 Then
                        If Err.Number = 0 Then
                            iPerms = Perms
                        Else
                            ReDim iPerms(0)
                            iPerms(0) = 256
                        End If
                    Else
                        ReDim iPerms(0)
                        iPerms(0) = 256
                    End If
                End If
                ' Parses the comma-separated paths into certificates; an empty result or an error
                ' skips encryption and returns Nothing.
                Dim certs() As Org.BouncyCastle.X509.X509Certificate = Certificates.BC_Certificates(CSVCertPathList)
                Err.Clear()
                If certs.Length > 0 Then
                    If Err.Number = 0 Then
                        Me._appendmode = False
                        ReloadToReader(ret)
                        If iPerms.Length < certs.Length Then iPerms = Enumerable.Repeat(iPerms(0), certs.Length).ToArray()
                        Me.Stamper.SetEncryption(certs, iPerms, iEncLevel)
                        Me.Stamper.Writer.CloseStream = False
                        Me.Stamper.Close()
                        Me.MemStream.Flush()
                        Me.MemStream.Position = 0
                        retFinal = Me.MemStream.ToArray
                        ' Manual teardown matching UnloadAll's calls, but it keeps _password so
                        ' the reload below can use it.
                        Me.DocReader.Dispose()
                        Me.MemStream.Dispose()
                        Me.Stamper.Dispose()
                        Me.Stamper.Close()
                        Me.DocReader.Close()
                        Me.MemStream.Close()
                        Me.DocReader.Dispose()
                        Me.MemStream.Dispose()
                        Me.Stamper.Dispose()
                        Me.DocReader = Nothing
                        Me.Stamper = Nothing
                        Me.MemStream = Nothing
                        Me._appendmode = bAppend
                        Me._pdfloaded = False
                        loadPDFFromMemory(ret, Me._password)
                    End If
                End If
            End If
            Err.Clear()
            Return retFinal
        End Get
    End Property
    ''' <summary>
    ''' Follows the same steps as the path-list variant, but the certificates come from an
    ''' X509Certificate2Collection converted to BouncyCastle form. A Nothing or empty collection
    ''' returns Nothing without touching the document.
    ''' </summary>
    Public ReadOnly Property CertEncryptedPDFBytes(ByVal CertCollection As X509Certificate2Collection, Optional ByVal Perms() As Integer = Nothing, Optional ByVal EncryptionLevel As Integer = 3) As Byte()
        Get
            On Error Resume Next
            Dim ret() As Byte = Nothing
            Dim retFinal() As Byte = Nothing
            Dim iPerms() As Integer = New Integer() {}
            Dim iEncLevel As Integer = EncryptionLevel
            Dim bAppend As Boolean = Me._appendmode
            ' Saved because UnloadAll below clears the password before the reload.
            Dim sPassword As String = Me._password
            If CertCollection.Count > 0 Then
                If Perms Is Nothing Then
                    ReDim iPerms(0)
                    iPerms(0) = 256
                Else
                    Err.Clear()
                    If Perms.Length > 0 Then
                        If Err.Number = 0 Then
                            iPerms = Perms
                        Else
                            ReDim iPerms(0)
                            iPerms(0) = 256
                        End If
                    Else
                        ReDim iPerms(0)
                        iPerms(0) = 256
                    End If
                End If
                Dim certs() As Org.BouncyCastle.X509.X509Certificate = Certificates.BC_Certificates(CertCollection)
                Err.Clear()
                If certs.Length > 0 Then
                    If Err.Number = 0 Then
                        Me._appendmode = False
                        ReloadToReader(ret)
                        ' For two certificates and Perms {256}, iPerms becomes {256, 256}; a Perms
                        ' array at least as long as the certificate list is passed unchanged.
                        If iPerms.Length < certs.Length Then iPerms = Enumerable.Repeat(iPerms(0), certs.Length).ToArray()
                        Me.Stamper.SetEncryption(certs, iPerms, iEncLevel)
                        Me.Stamper.Writer.CloseStream = False
                        Me.Stamper.Close()
                        Me.MemStream.Flush()
                        Me.MemStream.Position = 0
                        retFinal = Me.MemStream.ToArray
                        UnloadAll()
                        Me._appendmode = bAppend
                        Me._pdfloaded = False
                        loadPDFFromMemory(ret, sPassword)
                    End If
                End If
            End If
            Err.Clear()
            Return retFinal
        End Get
    End Property
    ''' <summary>
    ''' Encrypts each listed PDF for the certificates into Outputfolder under the same file name.
    ''' Returns True only if at least one file was written and no file failed. It is declared
    ''' without a type, so it returns a boxed Boolean. The object is left unloaded afterwards.
    ''' </summary>
    Public Function EncryptFileListWithCertificateList(ByVal Files As String(), ByVal Certificates As X509Certificate2Collection, ByVal Outputfolder As String, ByVal DocumentPermissions As PDFPerms, Optional ByVal DoOverwrite As Boolean = True, Optional ByVal UseStrongEncryption As Boolean = True)
        On Error Resume Next
        Dim ff As String = ""
        Dim sf As String = ""
        Dim sFilePath As String = ""
        Dim bErrors As Boolean = False
        Dim pdfbytes() As Byte = New Byte() {}
        Dim IsFreeEdition As Boolean = False
        Dim iPerms(0) As Integer
        Dim densityscale As Integer = 3
        If Me._licenses = 0 Then
            Me._licenses = Crypto.CrypterLicenses
        End If
        ' With no license only the first file is processed: ReDim Preserve Files(0) shrinks, e.g.,
        ' a five-entry array to a single entry.
        If Me._licenses = 0 Then
            IsFreeEdition = True
            ReDim Preserve Files(0)
        End If
        iPerms(0) = 0
        ' Flags are summed rather than Or-ed, so each must be added at most once. The Else keeps
        ' DEGRADED_PRINTING from being added on top of PRINTING. For example, COPY and PRINTING
        ' give &H10 + &H804 = &H814.
        If DocumentPermissions.ASSEMBLY Then iPerms(0) = iPerms(0) + &H400
        If DocumentPermissions.COPY Then iPerms(0) = iPerms(0) + &H10
        If DocumentPermissions.PRINTING Then
            iPerms(0) = iPerms(0) + &H804
        Else
            If DocumentPermissions.DEGRADED_PRINTING Then
                iPerms(0) = iPerms(0) + PdfWriter.ALLOW_DEGRADED_PRINTING
            End If
        End If
        If DocumentPermissions.FILL_IN Then iPerms(0) = iPerms(0) + PdfWriter.ALLOW_FILL_IN
        If DocumentPermissions.MODIFY_ANNOTATIONS Then iPerms(0) = iPerms(0) + PdfWriter.ALLOW_MODIFY_ANNOTATIONS
        If DocumentPermissions.MODIFY_CONTENTS Then iPerms(0) = iPerms(0) + PdfWriter.ALLOW_MODIFY_CONTENTS
        If DocumentPermissions.SCREENREADERS Then iPerms(0) = iPerms(0) + PdfWriter.ALLOW_SCREENREADERS
        ' An empty output folder falls back to the stored output folder.
        If Outputfolder = "" Then Outputfolder = LastOutPutFolderProperty
        EncryptFileListWithCertificateList = False
        If Files.Length > 0 And Outputfolder <> "" Then
            RaiseEvent StartListEncryption(Files.Length)
            ' Requiring a backslash rejects bare names, and the folder must already exist because
            ' nothing here creates it.
            If Certificates.Count > 0 And InStr(Outputfolder, "\") > 0 Then
                If Right(Outputfolder, 1) <> "\" Then
                    Outputfolder = Outputfolder & "\"
                End If
                If Directory.Exists(Outputfolder) Then
                    Dim cnt As Integer = 0
                    For Each ff In Files
                        cnt = cnt + 1
                        RaiseEvent EncryptionTick(cnt)
                        If File.Exists(ff) Then
                            sFilePath = ""
                            ' Splits the path at its last backslash: C:\in\a.pdf gives folder
                            ' C:\in\ and name a.pdf. A path without a backslash yields an empty
                            ' folder and is skipped.
                            sFilePath = Left(ff, InStrRev(ff, "\"))
                            If sFilePath <> "" Then
                                sf = Right(ff, Len(ff) - Len(sFilePath))
                                sf = Trim(Replace(sf, "\", ""))
                                If Right(sFilePath, 1) <> "\" Then
                                    sFilePath = sFilePath & "\"
                                End If
                                ' Files whose folder equals the output folder, compared
                                ' case-insensitively, are skipped so a source file is never
                                ' overwritten.
                                If LCase(Trim(Outputfolder)) <> LCase(Trim(sFilePath)) Then
                                    ' UnloadAll also clears append mode, so every file here loads
                                    ' for a full rewrite.
                                    UnloadAll()
                                    pdfbytes = Nothing
                                    If loadPDFFromFile(ff) Then
                                        ' In the free edition, multi-page files show a message and
                                        ' are skipped without counting as an error.
                                        If IsFreeEdition And Me.DocReader.NumberOfPages > 1 Then
                                            MsgBox("Only one page per document allowed in free edition!", vbInformation + vbSystemModal, "Licensing")
                                        Else
                                            Me._appendmode = False
                                            If UseStrongEncryption Then
                                                densityscale = 3
                                            Else
                                                densityscale = 1
                                            End If
                                            ' The encryption call restores the unencrypted
                                            ' document afterwards, and the UnloadAll below
                                            ' discards it before the next file.
                                            pdfbytes = CertEncryptedPDFBytes(Certificates, iPerms, densityscale)
                                            Err.Clear()
                                            If pdfbytes.Length > 0 Then
                                                If Err.Number = 0 Then
                                                    ' With DoOverwrite off, an existing output file is
                                                    ' kept and this file is skipped without counting as
                                                    ' an error.
                                                    If DoOverwrite Then
                                                        If File.Exists(Outputfolder & sf) Then
                                                            File.Delete(Outputfolder & sf)
                                                        End If
                                                    End If
                                                    If Not File.Exists(Outputfolder & sf) Then
                                                        EncryptFileListWithCertificateList = True
                                                        File.WriteAllBytes(Outputfolder & sf, pdfbytes)
                                                    End If
                                                Else
                                                    ' A Nothing result fails the Length test.
                                                    bErrors = True
                                                End If
                                            Else
                                                bErrors = True
                                            End If
                                        End If
                                    Else
                                        bErrors = True
                                    End If
                                    UnloadAll()
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' A single failure makes the whole result False, even if other files were written.
        If bErrors Then
            EncryptFileListWithCertificateList = False
        End If
        ' Raised on every call, including runs where StartListEncryption was never raised.
        RaiseEvent StopListEncryption()
        Err.Clear()
    End Function
    ''' <summary>
    ''' Password counterpart of the certificate list method, with the same folder rules, skips and
    ''' result. It passes a single permission Integer instead of an array and does not require
    ''' certificates.
    ''' </summary>
    Public Function EncryptFileListWithPassword(ByVal Files As String(), ByVal OwnerPassword As String, ByVal UserPassword As String, ByVal Outputfolder As String, ByVal DocumentPermissions As PDFPerms, Optional ByVal DoOverwrite As Boolean = True, Optional ByVal UseStrongEncryption As Boolean = True)
        On Error Resume Next
        Dim ff As String = ""
        Dim sf As String = ""
        Dim sFilePath As String = ""
        Dim bErrors As Boolean = False
        Dim pdfbytes() As Byte = New Byte() {}
        Dim iPerms As Integer = 0
        Dim densityscale As Integer = 1
        Dim IsFreeEdition As Boolean = False
        If Me._licenses = 0 Then
            Me._licenses = Crypto.CrypterLicenses
        End If
        If Me._licenses = 0 Then
            IsFreeEdition = True
            ReDim Preserve Files(0)
        End If
        iPerms = 0
        If DocumentPermissions.ASSEMBLY Then iPerms = iPerms + &H400
        If DocumentPermissions.COPY Then iPerms = iPerms + &H10
        If DocumentPermissions.PRINTING Then
            iPerms = iPerms + &H804
        Else
            If DocumentPermissions.DEGRADED_PRINTING Then
                iPerms = iPerms + PdfWriter.ALLOW_DEGRADED_PRINTING
            End If
        End If
        If DocumentPermissions.FILL_IN Then iPerms = iPerms + PdfWriter.ALLOW_FILL_IN
        If DocumentPermissions.MODIFY_ANNOTATIONS Then iPerms = iPerms + PdfWriter.ALLOW_MODIFY_ANNOTATIONS
        If DocumentPermissions.MODIFY_CONTENTS Then iPerms = iPerms + PdfWriter.ALLOW_MODIFY_CONTENTS
        If DocumentPermissions.SCREENREADERS Then iPerms = iPerms + PdfWriter.ALLOW_SCREENREADERS
        If Outputfolder = "" Then Outputfolder = LastOutPutFolderProperty
        EncryptFileListWithPassword = False
        If Files.Length > 0 And Outputfolder <> "" Then
            RaiseEvent StartListEncryption(Files.Length)
            If InStr(Outputfolder, "\") > 0 Then
                If Right(Outputfolder, 1) <> "\" Then
                    Outputfolder = Outputfolder & "\"
                End If
                If Directory.Exists(Outputfolder) Then
                    Dim cnt As Integer = 0
                    For Each ff In Files
                        cnt = cnt + 1
                        RaiseEvent EncryptionTick(cnt)
                        If File.Exists(ff) Then
                            sFilePath = ""
                            sFilePath = Left(ff, InStrRev(ff, "\"))
                            If sFilePath <> "" Then
                                sf = Right(ff, Len(ff) - Len(sFilePath))
                                sf = Trim(Replace(sf, "\", ""))
                                If Right(sFilePath, 1) <> "\" Then
                                    sFilePath = sFilePath & "\"
                                End If
                                If LCase(Trim(Outputfolder)) <> LCase(Trim(sFilePath)) Then
                                    UnloadAll()
                                    pdfbytes = Nothing
                                    If loadPDFFromFile(ff) Then
                                        If IsFreeEdition And Me.DocReader.NumberOfPages > 1 Then
                                            MsgBox("Only one page per document allowed in free edition!", vbInformation + vbSystemModal, "Licensing")
                                        Else
                                            Me._appendmode = False
                                            If UseStrongEncryption Then
                                                densityscale = 3
                                            Else
                                                densityscale = 1
                                            End If
                                            pdfbytes = PassEncryptedPDFBytes(OwnerPassword, UserPassword, iPerms, densityscale)
                                            Err.Clear()
                                            If pdfbytes.Length > 0 Then
                                                If Err.Number = 0 Then
                                                    If DoOverwrite Then
                                                        If File.Exists(Outputfolder & sf) Then
                                                            File.Delete(Outputfolder & sf)
                                                        End If
                                                    End If
                                                    If Not File.Exists(Outputfolder & sf) Then
                                                        EncryptFileListWithPassword = True
                                                        File.WriteAllBytes(Outputfolder & sf, pdfbytes)
                                                    End If
                                                Else
                                                    bErrors = True
                                                End If
                                            Else
                                                bErrors = True
                                            End If
                                        End If
                                    Else
                                        bErrors = True
                                    End If
                                    UnloadAll()
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        If bErrors Then
            EncryptFileListWithPassword = False
        End If
        RaiseEvent StopListEncryption()
        Err.Clear()
    End Function
    ''' <summary>
    ''' Caller-facing permission choices; the list methods turn the fields that are set into the
    ''' permission value passed to encryption, with PRINTING overriding DEGRADED_PRINTING.
    ''' </summary>
    Public Structure PDFPerms
        Public ASSEMBLY As Boolean
        Public COPY As Boolean
        Public DEGRADED_PRINTING As Boolean
        Public FILL_IN As Boolean
        Public MODIFY_ANNOTATIONS As Boolean
        Public MODIFY_CONTENTS As Boolean
        Public PRINTING As Boolean
        Public SCREENREADERS As Boolean
    End Structure
#End Region
End Class
