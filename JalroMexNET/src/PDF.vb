Imports System.Reflection
Imports System.Text
Imports System.Xml
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.X509
Imports Microsoft.Win32

''' <summary>
''' Wraps one PDF at a time. A reader (DocReader) feeds a stamper that writes into an in-memory
''' stream, and every editing member works on that stamper until the bytes are taken out. The
''' class is marked visible to COM so COM clients can call the same members. Nearly every member
''' runs under On Error Resume Next, so failures show up as False, Nothing or empty results
''' rather than as exceptions.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> _
Public Class PDF

    ''' <summary>
    ''' Set once a reader and stamper pair has been built. UnloadAll clears it, and it is also
    ''' cleared while ReloadToReader swaps the pair.
    ''' </summary>
    Dim _pdfloaded As Boolean = False
    ''' <summary>
    ''' Owner password of the currently loaded document. It is stored after a successful load
    ''' and reset to empty by UnloadAll.
    ''' </summary>
    Dim _password As String = ""
    ''' <summary>
    ''' When True, stampers are opened in append mode, so edits are written as an incremental
    ''' update after the original bytes and the usage-rights removal done on load is skipped.
    ''' The encryption members clear it while encrypting and put the saved value back
    ''' afterwards.
    ''' </summary>
    Dim _appendmode As Boolean = False
    ''' <summary>
    ''' Raised once per batch with the number of entries in the file list. It is raised after
    ''' the free-edition truncation and before any file is processed.
    ''' </summary>
    Public Event StartListEncryption(ByVal FileCount As Integer)
    ''' <summary>
    ''' Raised at the end of each batch, whether files succeeded or failed, once execution
    ''' reaches the end of the method.
    ''' </summary>
    Public Event StopListEncryption()
    ''' <summary>
    ''' Carries a 1-based counter for the file about to be processed. It is raised even for
    ''' paths that turn out not to exist.
    ''' </summary>
    Public Event EncryptionTick(ByVal CurrentDoc As Integer)
    ''' <summary>
    ''' Cached license count. 0 means not yet resolved, 1001 is the value assigned under time
    ''' licensing, and any value below 1 after resolution means the free edition.
    ''' </summary>
    Dim _licenses = 0
    ''' <summary>
    ''' Reader for the loaded document. Every load and every ReloadToReader replaces it, and
    ''' UnloadAll sets it to Nothing.
    ''' </summary>
    Private DocReader As iTextSharp.text.pdf.PdfReader
    ''' <summary>
    ''' Stamper that applies all edits (metadata, form fields, flattening, attachments,
    ''' encryption) to the reader's document. It writes the result into MemStream when it is
    ''' closed.
    ''' </summary>
    Private Stamper As iTextSharp.text.pdf.PdfStamper
    ''' <summary>
    ''' Target of the stamper. It holds the finished PDF only after the stamper has been closed
    ''' with CloseStream set to False, which keeps the stream readable.
    ''' </summary>
    Private MemStream As System.IO.MemoryStream

    ''' <summary>
    ''' Always returns 1 and reads no state.
    ''' </summary>
    Function info() As Integer
        On Error Resume Next

        info = 1

        Err.Clear()
    End Function

    ''' <summary>
    ''' Permission flags for the batch encryption methods, each translated into the matching
    ''' PdfWriter ALLOW_ bit. When both PRINTING and DEGRADED_PRINTING are set, only the full
    ''' printing bit is used.
    ''' </summary>
    Structure PDFPerms
        Public ASSEMBLY As Boolean
        Public COPY As Boolean
        Public DEGRADED_PRINTING As Boolean
        Public FILL_IN As Boolean
        Public MODIFY_ANNOTATIONS As Boolean
        Public MODIFY_CONTENTS As Boolean
        Public PRINTING As Boolean
        Public SCREENREADERS As Boolean
    End Structure

    ''' <summary>
    ''' Removes loaded PDF from memory
    ''' </summary>
    Sub UnloadAll()
        ' Errors are ignored so the cleanup runs to the end even when some of the objects are
        ' already Nothing or disposed.
        On Error Resume Next

        ' Append mode is reset as well, so a later load without ForceLiveCycleMode uses a
        ' normal stamper even if the constructor asked for append mode.
        _appendmode = False
        _password = ""
        _pdfloaded = False

        DocReader.Dispose()
        MemStream.Dispose()
        Stamper.Dispose()
        Stamper.Close()
        DocReader.Close()
        MemStream.Close()
        DocReader.Dispose()
        MemStream.Dispose()
        Stamper.Dispose()
        ' Clearing the references makes the next load start from Nothing. loadPDFFromFile
        ' relies on this, because it tests DocReader even when no new reader was created.
        DocReader = Nothing
        Stamper = Nothing
        MemStream = Nothing

        Err.Clear()
    End Sub

    ''' <summary>
    ''' gets the last folder where a PDF, XML or ZIP was loaded
    ''' Can be used to open a folder in a file open dialog
    ''' </summary>
    Public Property LastLoadFolderProperty() As String
        Get
            On Error Resume Next

            ' Settings are reloaded on every read so that a folder saved by another instance
            ' of this class is seen.
            My.Settings.Reload()

            LastLoadFolderProperty = My.Settings.LoadFolder
        End Get
        Set(ByVal value As String)
            On Error Resume Next

            ' An empty value is ignored and the stored folder stays as it was. Any other value
            ' is stored with a trailing backslash, e.g. "C:\Out" becomes "C:\Out\", so callers
            ' can append a file name directly.
            If value <> "" Then
                If Right(value, 1) <> "\" Then
                    value = value + "\"
                End If

                My.Settings.LoadFolder = value
                My.Settings.Save()
            End If

            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' gets the last folder where a PDF, XML or ZIP was saved
    ''' Can be used to open a folder in a file open dialog
    ''' </summary>
    Public Property LastOutPutFolderProperty() As String
        Get
            On Error Resume Next

            My.Settings.Reload()

            ' When no output folder has been saved yet, the load folder is used and saved as
            ' the output folder, so later reads return it even if the load folder changes
            ' afterwards.
            If My.Settings.OutPutFolder = "" Then
                My.Settings.OutPutFolder = My.Settings.LoadFolder
                My.Settings.Save()
            End If
            LastOutPutFolderProperty = My.Settings.OutPutFolder
        End Get
        Set(ByVal value As String)
            On Error Resume Next

            ' Same rule as the load-folder setter: empty values are ignored and a trailing
            ' backslash is added before saving.
            If value <> "" Then
                If Right(value, 1) <> "\" Then
                    value = value + "\"
                End If

                My.Settings.OutPutFolder = value
                My.Settings.Save()
            End If

            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Passes both arguments straight to Crypto.AllChoosenCerts and returns its collection. On
    ''' error the result is Nothing.
    ''' </summary>
    Public ReadOnly Property AllChoosenCerts(Optional ByVal StoreMask As String = "01", Optional ByVal IsSignatureEnabledOnly As Boolean = False) As X509Certificate2Collection
        Get
            On Error Resume Next

            AllChoosenCerts = Crypto.AllChoosenCerts(StoreMask, IsSignatureEnabledOnly)
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty instance. LiveCycleMode presets append mode for documents loaded later
    ''' through loadPDFFromFile or loadPDFFromMemory.
    ''' </summary>
    Public Sub New(Optional ByVal LiveCycleMode As Boolean = False)
        MyBase.New()

        On Error Resume Next

        _appendmode = LiveCycleMode
        _pdfloaded = False

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Delegates to Dialogs.GetOpenFileDialog, passing the title, multi-select flag and filter
    ''' on unchanged, including an empty filter.
    ''' </summary>
    Function GetOpenFileDialog(Optional ByVal FileOpenTitle As String = "Select file", Optional ByVal MultiSelect As Boolean = False, Optional ByVal Filter As String = "") As System.Windows.Forms.OpenFileDialog
        On Error Resume Next

        GetOpenFileDialog = NET.Dialogs.GetOpenFileDialog(FileOpenTitle, MultiSelect, Filter)

        Err.Clear()
    End Function

    ''' <summary>
    ''' Loads the file at once. ForceLiveCycleMode can only switch append mode on, never off,
    ''' and _pdfloaded mirrors the load result.
    ''' </summary>
    Public Sub New(ByVal PDFPath As String, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False)
        MyBase.New()

        On Error Resume Next

        If ForceLiveCycleMode = True Then _appendmode = True

        _pdfloaded = loadPDFFromFile(PDFPath, OwnwerPass, ForceLiveCycleMode)

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Same as the path constructor, but reads the document from a byte array.
    ''' </summary>
    Public Sub New(ByVal PDFBytes() As Byte, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False)
        MyBase.New()

        On Error Resume Next

        If ForceLiveCycleMode = True Then _appendmode = True

        _pdfloaded = loadPDFFromMemory(PDFBytes, OwnwerPass, ForceLiveCycleMode)

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Opens the PDF at PDFPath, optionally with an owner password, and builds a fresh stamper
    ''' that writes into a new MemStream. Returns True only when the reader has content. A
    ''' document loaded earlier is released first, keeping the instance's append mode, so a
    ''' failed load leaves the instance unloaded.
    ''' </summary>
    Function loadPDFFromFile(ByVal PDFPath As String, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False) As Boolean
        On Error Resume Next

        Dim passwordbyte() As Byte = {}
        Dim NewDocTitle As String = ""

        Dim Result As Integer = 0
        If PlainHelper.TimeLicensed Then
            Result = 1001
        Else
            Result = Crypto.CrypterLicenses
        End If
        If Result < 1 Then
            If HasGemaltoDrive() = True Then
                Result = 1
            End If
        End If

        loadPDFFromFile = False

        Dim apmodeAct As Boolean = _appendmode
        UnloadAll()
        _appendmode = apmodeAct
        If ForceLiveCycleMode = True Then _appendmode = True

        loadPDFFromFile = False

        ' Nothing is opened for an empty or missing path. DocReader then stays Nothing after the
        ' UnloadAll above, and the method returns False.
        If PDFPath <> "" Then
            If System.IO.File.Exists(PDFPath) Then
                If Err.Number = 0 Then
                    If OwnwerPass = "" Then
                        DocReader = New iTextSharp.text.pdf.PdfReader(PDFPath)
                    Else
                        ' The owner password is converted with ASCII encoding, so any
                        ' character outside ASCII is replaced with a question mark before the
                        ' reader sees it.
                        passwordbyte = System.Text.Encoding.ASCII.GetBytes(OwnwerPass)
                        DocReader = New iTextSharp.text.pdf.PdfReader(PDFPath, passwordbyte)

                    End If
                End If
            End If
        End If


        ' Err is cleared so the check below reflects only this condition. If DocReader is Nothing,
        ' the FileLength test raises an error and Resume Next continues inside the If block;
        ' the Err.Number check is what keeps that case out.
        Err.Clear()
        If DocReader.FileLength > 0 Then
            If Err.Number = 0 Then
                ' Outside append mode, usage rights are stripped, because the stamper below
                ' rewrites the whole file instead of appending to it.
                If DocReader.HasUsageRights And _appendmode = False Then
                    DocReader.RemoveUsageRights()
                End If
                ' Encrypted input gets the same removal outside append mode.
                If DocReader.IsEncrypted And _appendmode = False Then
                    DocReader.RemoveUsageRights()
                End If

                ' A new stream and stamper are made for every load. The stamper writes nothing
                ' until ReloadToReader or an encryption member closes it.
                MemStream = New IO.MemoryStream
                If _appendmode = False Then
                    Stamper = New iTextSharp.text.pdf.PdfStamper(DocReader, MemStream)
                Else
                    ' The four-argument form passes a null version character, which keeps the
                    ' source PDF version, and True for append. The output is then the original
                    ' bytes followed by an incremental update.
                    Stamper = New iTextSharp.text.pdf.PdfStamper(DocReader, MemStream, ControlChars.NullChar, True)
                End If

                ' Outside append mode, the Creator and Producer entries are replaced with a
                ' fixed string when they are empty or contain one of the listed substrings,
                ' compared in lower case. In append mode the info dictionary is left
                ' untouched.
                If _appendmode = False Then
                    Dim docInfo As System.util.INullValueDictionary(Of String, String) = DocReader.Info

                    If docInfo.Count > 0 Then
                        NewDocTitle = LCase(docInfo("Creator"))
                        If NewDocTitle = "" Or InStr(NewDocTitle, "itext") > 0 Or InStr(NewDocTitle, "ised") > 0 Or InStr(NewDocTitle, "quick pdf") > 0 Then
                            docInfo("Creator") = "Selravio PDFlib"

                            docInfo("Creator") = "Selravio PDFlib"
                            docInfo.Add("Creator", "Selravio PDFlib")

                            Stamper.MoreInfo = docInfo
                        End If

                        NewDocTitle = LCase(docInfo("Producer"))
                        If NewDocTitle = "" Or InStr(NewDocTitle, "itext") > 0 Or InStr(NewDocTitle, "ised") > 0 Or InStr(NewDocTitle, "quick pdf") > 0 Then
                            docInfo("Producer") = "Selravio PDFlib"

                            docInfo("Producer") = "Selravio PDFlib"
                            docInfo.Add("Producer", "Selravio PDFlib")
                            Stamper.MoreInfo = docInfo
                        End If
                    End If
                End If

                ' The password is stored only once the stamper exists, so a failed load leaves
                ' it empty.
                loadPDFFromFile = True
                _password = OwnwerPass
                _pdfloaded = True
                loadPDFFromFile = True

            End If

        End If

        Err.Clear()

    End Function

    ''' <summary>
    ''' Same steps as loadPDFFromFile but from bytes, and an empty array creates no reader.
    ''' A document loaded earlier is released first, as there.
    ''' Unlike the file version, encrypted input does not trigger a second usage-rights removal.
    ''' The result is a Boolean value even though no return type is declared.
    ''' </summary>
    Function loadPDFFromMemory(ByVal PDFBytes() As Byte, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False)
        On Error Resume Next

        Dim passwordbyte() As Byte = {}
        Dim NewDocTitle As String = ""

        Dim apmodeAct As Boolean = _appendmode
        UnloadAll()
        _appendmode = apmodeAct
        If ForceLiveCycleMode = True Then _appendmode = True

        loadPDFFromMemory = False

        ' If PDFBytes is Nothing, the Length test raises an error and Resume Next enters the
        ' block. The reader constructor then fails as well, leaving DocReader Nothing.
        If PDFBytes.Length > 0 Then
            If OwnwerPass = "" Then
                DocReader = New iTextSharp.text.pdf.PdfReader(PDFBytes)
            Else
                passwordbyte = System.Text.Encoding.ASCII.GetBytes(OwnwerPass)
                DocReader = New iTextSharp.text.pdf.PdfReader(PDFBytes, passwordbyte)
            End If
        End If

        Err.Clear()
        If DocReader.FileLength > 0 Then
            If Err.Number = 0 Then
                If DocReader.HasUsageRights And _appendmode = False Then
                    DocReader.RemoveUsageRights()
                End If

                MemStream = New IO.MemoryStream

                If _appendmode = False Then
                    Stamper = New iTextSharp.text.pdf.PdfStamper(DocReader, MemStream)
                Else
                    Stamper = New iTextSharp.text.pdf.PdfStamper(DocReader, MemStream, ControlChars.NullChar, True)
                End If

                If _appendmode = False Then
                    Dim docInfo As System.util.INullValueDictionary(Of String, String) = DocReader.Info

                    If docInfo.Count > 0 Then
                        NewDocTitle = LCase(docInfo("Creator"))
                        If NewDocTitle = "" Or InStr(NewDocTitle, "itext") > 0 Or InStr(NewDocTitle, "ised") > 0 Or InStr(NewDocTitle, "quick pdf") > 0 Then
                            docInfo("Creator") = "Selravio PDFlib"

                            docInfo("Creator") = "Selravio PDFlib"
                            docInfo.Add("Creator", "Selravio PDFlib")

                            Stamper.MoreInfo = docInfo
                        End If

                        NewDocTitle = LCase(docInfo("Producer"))
                        If NewDocTitle = "" Or InStr(NewDocTitle, "itext") > 0 Or InStr(NewDocTitle, "ised") > 0 Or InStr(NewDocTitle, "quick pdf") > 0 Then
                            docInfo("Producer") = "Selravio PDFlib"

                            docInfo("Producer") = "Selravio PDFlib"
                            docInfo.Add("Producer", "Selravio PDFlib")
                            Stamper.MoreInfo = docInfo
                        End If
                    End If
                End If


                _password = OwnwerPass
                _pdfloaded = True
                loadPDFFromMemory = True

            End If
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Taking the bytes closes the current stamper through ReloadToReader, so every pending
    ''' edit is written. The document is then reopened from those bytes so editing can continue.
    ''' Returns an empty array when nothing was produced.
    ''' </summary>
    ReadOnly Property PDFFileBytes() As Byte()
        Get
            On Error Resume Next

            Dim dummy() As Byte = {}
            Dim retval() As Byte = dummy

            ' ReloadToReader fills dummy through its ByRef parameter. If it fails before that
            ' assignment, dummy stays the empty array and the length test keeps the empty
            ' result.
            ReloadToReader(dummy)
            If dummy.Length > 0 Then retval = dummy

            PDFFileBytes = retval

            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Writes the current document bytes, which also commits pending edits through
    ''' PDFFileBytes. Nothing is written when the file name is empty, no bytes came back, or the
    ''' file exists and overwrite is False. The result says whether the file was written and
    ''' exists at that path after the write.
    ''' </summary>
    Function WritePDF2File(ByVal Filename As String, Optional ByVal overwrite As Boolean = True) As Boolean
        On Error Resume Next

        Dim DocBytes() As Byte = PDFFileBytes

        WritePDF2File = False

        If Filename <> "" And DocBytes.Length > 0 Then

            If overwrite Then
                If System.IO.File.Exists(Filename) Then System.IO.File.Delete(Filename)
            End If

            If Not System.IO.File.Exists(Filename) Then
                System.IO.File.WriteAllBytes(Filename, DocBytes)
                WritePDF2File = System.IO.File.Exists(Filename)
            End If
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Commits the stamper, hands the finished bytes back through PDFBytes, and rebuilds
    ''' reader, stream and stamper from those bytes, so the instance keeps a live, editable
    ''' document. The encryption members call it first so that encryption starts from a document
    ''' that already contains earlier edits. The Creator/Producer rewrite is repeated first so
    ''' that it ends up in the committed bytes.
    ''' </summary>
    Private Sub ReloadToReader(Optional ByRef PDFBytes() As Byte = Nothing)
        On Error Resume Next

        Dim NewDocTitle As String = ""

        If _appendmode = False Then
            Dim docInfo As System.util.INullValueDictionary(Of String, String) = DocReader.Info

            If docInfo.Count > 0 Then
                NewDocTitle = LCase(docInfo("Creator"))
                If NewDocTitle = "" Or InStr(NewDocTitle, "itext") > 0 Or InStr(NewDocTitle, "ised") > 0 Or InStr(NewDocTitle, "quick pdf") > 0 Then
                    docInfo("Creator") = "Selravio PDFlib"
                    docInfo("Creator") = "Selravio PDFlib"

                    Stamper.MoreInfo = docInfo
                End If

                NewDocTitle = LCase(docInfo("Producer"))
                If NewDocTitle = "" Or InStr(NewDocTitle, "itext") > 0 Or InStr(NewDocTitle, "ised") > 0 Or InStr(NewDocTitle, "quick pdf") > 0 Then
                    docInfo("Producer") = "Selravio PDFlib"
                    docInfo("Producer") = "Selravio PDFlib"

                    Stamper.MoreInfo = docInfo
                End If
            End If
        End If

        ' CloseStream must be False, otherwise closing the stamper would also close MemStream.
        ' Both ToArray and the new reader below read from that stream.
        Stamper.Writer.CloseStream = False
        Stamper.Close()
        MemStream.Flush()
        ' Rewinding makes the new reader read the stream from its first byte.
        MemStream.Position = 0
        DocReader.Close()
        DocReader.Dispose()
        DocReader = Nothing
        _pdfloaded = False
        ' Captures the committed bytes before the stream is handed to the new reader.
        PDFBytes = MemStream.ToArray

        ' The stored owner password opens the bytes again, which stay encrypted in append mode.
        DocReader = New iTextSharp.text.pdf.PdfReader(MemStream, System.Text.Encoding.ASCII.GetBytes(_password))

        If DocReader.FileLength > 0 Then
            If Err.Number = 0 Then
                ' Usage rights are removed here outside append mode, as on load.
                If _appendmode = False Then DocReader.RemoveUsageRights()

                ' The reader has already taken the stream's content, so the old stream is
                ' closed and a fresh one receives the next stamper's output.
                MemStream.Close()
                MemStream.Dispose()
                MemStream = New IO.MemoryStream
                If _appendmode = False Then
                    Stamper = New iTextSharp.text.pdf.PdfStamper(DocReader, MemStream)
                Else
                    Stamper = New iTextSharp.text.pdf.PdfStamper(DocReader, MemStream, ControlChars.NullChar, True)
                End If
                _pdfloaded = True
            End If
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Write-only switch. Flattening happens when the stamper is closed, i.e. on the next
    ''' PDFFileBytes, WritePDF2File or encryption call. ReloadToReader then creates a new
    ''' stamper, so the setting applies to a single commit only.
    ''' </summary>
    Public WriteOnly Property FlattenForm() As Boolean
        Set(ByVal value As Boolean)
            On Error Resume Next

            Stamper.FormFlattening = value

            Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes a form field by name on the current stamper.
    ''' </summary>
    Public Property TextField(ByVal FieldName As String) As String
        Get
            On Error Resume Next

            Dim nAcroFields As iTextSharp.text.pdf.AcroFields = Stamper.AcroFields

            ' The getter returns a value only for text fields. For other field types, unknown
            ' names or a document without a form, it returns Nothing.
            If nAcroFields.Fields.Count > 0 Then
                If nAcroFields.GetFieldType(FieldName) = iTextSharp.text.pdf.AcroFields.FIELD_TYPE_TEXT Then
                    Return nAcroFields.GetField(FieldName)
                End If
            End If

            Err.Clear()
        End Get
        Set(ByVal value As String)
            On Error Resume Next

            Dim Fieldname_ds As String = ""
            Dim nAcroFields As iTextSharp.text.pdf.AcroFields = Stamper.AcroFields

            Dim ex_datasetreal As Boolean = False

            ' XFA forms are tried first. If the name maps to an XFA field with a datasets
            ' node, the node text is set and the AcroForm value is left alone.
            Fieldname_ds = nAcroFields.Xfa.FindFieldName(FieldName, nAcroFields)
            If Fieldname_ds <> "" Then
                Err.Clear()

                Dim visibility_node As XmlNode = Nothing

                visibility_node = nAcroFields.Xfa.FindDatasetsNode(Fieldname_ds)

                If Err.Number = 0 Then
                    ' A missing datasets node falls through to the AcroForm path below.
                    If visibility_node Is Nothing Then
                    ElseIf Err.Number = 0 Then
                        ex_datasetreal = True
                        nAcroFields.Xfa.SetNodeText(visibility_node, value)
                    End If
                End If
            End If

            ' AcroForm fallback: only text fields are written, and only when the value
            ' differs, so setting the same value twice changes nothing.
            If nAcroFields.Fields.Count > 0 And ex_datasetreal = False Then
                If nAcroFields.GetFieldType(FieldName) = iTextSharp.text.pdf.AcroFields.FIELD_TYPE_TEXT Then
                    If nAcroFields.GetField(FieldName) <> value Then

                        nAcroFields.SetField(FieldName, value)

                    End If
                End If
            End If

            Err.Clear()
        End Set
    End Property

    Sub Test()
        Dim enc_pass() As Byte = Me.PassEncryptedPDFBytes("", "")
        Dim enc_cer() As Byte = Me.CertEncryptedPDFBytes("c:\cer.cer")

        IO.File.WriteAllBytes("c:\cerencrypted.pdf", enc_cer)
        IO.File.WriteAllBytes("c:\passencrypted.pdf", enc_pass)

    End Sub

    ''' <summary>
    ''' Resolves the license count and caches it in _licenses. Time licensing is checked on
    ''' every read and always yields 1001. Otherwise Crypto is asked only while the cached value
    ''' is below 1, and a positive drive check then grants 1.
    ''' </summary>
    ReadOnly Property CrypterLicenses() As Integer
        Get
            On Error Resume Next

            If Crypto.TimeLicensed Then
                _licenses = 1001
            Else
                If _licenses < 1 Then _licenses = Crypto.CrypterLicenses
                If _licenses < 1 Then
                    If HasGemaltoDrive() = True Then
                        _licenses = 1
                    End If
                End If
            End If

            CrypterLicenses = _licenses

            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Returns the current document encrypted with user and owner passwords, while this
    ''' instance keeps holding the unencrypted document. Perms is a PdfWriter ALLOW_ bitmask and
    ''' EncryptionLevel a PdfWriter encryption constant; the defaults allow form filling at
    ''' 128-bit standard encryption. Returns Nothing if any step fails.
    ''' </summary>
    ReadOnly Property PassEncryptedPDFBytes(ByVal OwnerPass As String, ByVal UserPass As String, Optional ByVal Perms As Integer = PdfWriter.ALLOW_FILL_IN, Optional ByVal EncryptionLevel As Integer = PdfWriter.STANDARD_ENCRYPTION_128) As Byte()
        Get
            On Error Resume Next

            Dim retval() As Byte = Nothing
            Dim retbytes() As Byte = Nothing

            Dim perms2use As Integer = Perms
            Dim enclevel2use As Integer = EncryptionLevel

            Dim UTF8UserPass As UTF8Encoding = New UTF8Encoding()
            Dim UserPassbyte() As Byte = UTF8UserPass.GetBytes(UserPass)
            Dim OwnerPassByte() As Byte = UTF8UserPass.GetBytes(OwnerPass)
            Dim apmodeAct As Boolean = _appendmode
            Dim passAct As String = _password

            Err.Clear()

            If Err.Number = 0 Then
                ' Commits pending edits and keeps the unencrypted bytes in retval. They are
                ' reloaded after the stamper has been used up by encryption.
                _appendmode = False
                ReloadToReader(retval)

                ' Applies password encryption with the chosen level and permission mask. In
                ' PDF terms, the user password opens the document under these permissions and
                ' the owner password lifts them.
                Stamper.SetEncryption(enclevel2use, UserPass, OwnerPass, perms2use)

                ' Closing the stamper writes the encrypted file into MemStream. CloseStream
                ' set to False keeps the stream readable for ToArray.
                Stamper.Writer.CloseStream = False
                Stamper.Close()
                MemStream.Flush()
                MemStream.Position = 0

                retbytes = MemStream.ToArray

                ' The encrypting stamper cannot be reused, so everything is released. The
                ' plain bytes in retval are then loaded again with the document's owner
                ' password, and with the saved append mode restored first so the reloaded
                ' document uses the caller's mode.
                UnloadAll()

                _pdfloaded = False
                _appendmode = apmodeAct
                loadPDFFromMemory(retval, passAct)

            End If

            PassEncryptedPDFBytes = retbytes

            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Returns the current document encrypted for the certificates listed in CSVCertPathList,
    ''' leaving this instance loaded with the unencrypted document. An empty or blank list
    ''' returns Nothing without touching the document.
    ''' </summary>
    ReadOnly Property CertEncryptedPDFBytes(ByVal CSVCertPathList As String, Optional ByVal Perms() As Integer = Nothing, Optional ByVal EncryptionLevel As Integer = PdfWriter.ENCRYPTION_AES_256) As Byte()
        Get
            On Error Resume Next

            Dim retval() As Byte = Nothing
            Dim retbytes() As Byte = Nothing

            Dim perms2use() As Integer = {}
            Dim enclevel2use As Integer = EncryptionLevel
            Dim apmodeAct As Boolean = _appendmode

            If Trim(CSVCertPathList) <> "" Then
                ' Permissions default to a single entry that allows form filling when Perms is
                ' Nothing or empty. An array supplied by the caller is used as is, unless it has
                ' fewer entries than certificates: then each certificate gets its first entry.
                If Perms Is Nothing Then
                    ReDim perms2use(0)
                    perms2use(0) = PdfWriter.ALLOW_FILL_IN
                Else
                    Err.Clear()
                    ' Err is cleared first because a failing Length test would let Resume Next
                    ' enter the block. The Err check then falls back to the default
                    ' permission.
                    If Perms.Length > 0 Then
                        If Err.Number = 0 Then
                            perms2use = Perms
                        Else
                            ReDim perms2use(0)
                            perms2use(0) = PdfWriter.ALLOW_FILL_IN
                        End If
                    Else
                        ReDim perms2use(0)
                        perms2use(0) = PdfWriter.ALLOW_FILL_IN
                    End If
                End If

                ' Certificates.BC_Certificates turns the path list into BouncyCastle
                ' certificates. If none come back, the method returns Nothing.
                Dim testCerts() As Org.BouncyCastle.X509.X509Certificate = Certificates.BC_Certificates(CSVCertPathList)

                Err.Clear()
                If testCerts.Length > 0 Then
                    If Err.Number = 0 Then
                        _appendmode = False
                        ReloadToReader(retval)

                        ' Public-key encryption: the certificates, the permission array and
                        ' the level go to the stamper together. The default level is AES-256.
                        If perms2use.Length < testCerts.Length Then perms2use = Enumerable.Repeat(perms2use(0), testCerts.Length).ToArray()
                        Stamper.SetEncryption(testCerts, perms2use, enclevel2use)

                        Stamper.Writer.CloseStream = False
                        Stamper.Close()
                        MemStream.Flush()
                        MemStream.Position = 0

                        retbytes = MemStream.ToArray

                        ' Same release steps as UnloadAll, except that _password is not reset
                        ' here. The saved append mode is then restored before retval is
                        ' reloaded.
                        DocReader.Dispose()
                        MemStream.Dispose()
                        Stamper.Dispose()
                        Stamper.Close()
                        DocReader.Close()
                        MemStream.Close()
                        DocReader.Dispose()
                        MemStream.Dispose()
                        Stamper.Dispose()
                        DocReader = Nothing
                        Stamper = Nothing
                        MemStream = Nothing
                        _appendmode = apmodeAct
                        _pdfloaded = False
                        loadPDFFromMemory(retval, _password)
                    End If
                End If
            End If

            CertEncryptedPDFBytes = retbytes

            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Overload taking an X509Certificate2Collection. The collection is converted to
    ''' BouncyCastle certificates and the rest follows the path-list version, except that
    ''' cleanup goes through UnloadAll. An empty collection returns Nothing.
    ''' </summary>
    ReadOnly Property CertEncryptedPDFBytes(ByVal CertCollection As X509Certificate2Collection, Optional ByVal Perms() As Integer = Nothing, Optional ByVal EncryptionLevel As Integer = PdfWriter.ENCRYPTION_AES_256) As Byte()
        Get
            On Error Resume Next

            Dim retval() As Byte = Nothing
            Dim retbytes() As Byte = Nothing

            Dim perms2use() As Integer = {}
            Dim enclevel2use As Integer = EncryptionLevel
            Dim apmodeAct As Boolean = _appendmode
            Dim passAct As String = _password

            If CertCollection.Count > 0 Then
                If Perms Is Nothing Then
                    ReDim perms2use(0)
                    perms2use(0) = PdfWriter.ALLOW_FILL_IN
                Else
                    Err.Clear()
                    If Perms.Length > 0 Then
                        If Err.Number = 0 Then
                            perms2use = Perms
                        Else
                            ReDim perms2use(0)
                            perms2use(0) = PdfWriter.ALLOW_FILL_IN
                        End If
                    Else
                        ReDim perms2use(0)
                        perms2use(0) = PdfWriter.ALLOW_FILL_IN
                    End If
                End If

                Dim testCerts() As Org.BouncyCastle.X509.X509Certificate = Certificates.BC_Certificates(CertCollection)

                Err.Clear()
                If testCerts.Length > 0 Then
                    If Err.Number = 0 Then
                        _appendmode = False
                        ReloadToReader(retval)

                        If perms2use.Length < testCerts.Length Then perms2use = Enumerable.Repeat(perms2use(0), testCerts.Length).ToArray()
                        Stamper.SetEncryption(testCerts, perms2use, enclevel2use)
                        Stamper.Writer.CloseStream = False
                        Stamper.Close()
                        MemStream.Flush()
                        MemStream.Position = 0

                        retbytes = MemStream.ToArray

                        UnloadAll()

                        _appendmode = apmodeAct
                        _pdfloaded = False
                        loadPDFFromMemory(retval, passAct)

                    End If
                End If
            End If

            CertEncryptedPDFBytes = retbytes

            Err.Clear()
        End Get
    End Property


    ''' <summary>
    ''' Encrypts each PDF in Files for the given certificates and writes it to Outputfolder.
    ''' When the output folder is the source folder, the file goes beside the source with an
    ''' "encrypted_" prefix. Returns True when at least one file was written and none was
    ''' flagged as failed, otherwise False. The document is unloaded before and after each file,
    ''' so anything loaded earlier on this instance is lost.
    ''' </summary>
    Function EncryptFileListWithCertificateList(ByVal Files() As String, _
                                           ByVal Certificates As X509Certificate2Collection, _
                                                  ByVal Outputfolder As String, _
                                                  ByVal DocumentPermissions As PDF.PDFPerms, _
                                                  Optional ByVal DoOverwrite As Boolean = True, _
                                                  Optional ByVal UseStrongEncryption As Boolean = True)
        On Error Resume Next

        Dim CurrFile_FullPath As String = ""
        Dim NameToSave As String = ""
        Dim Outputfolder_Only As String = ""
        Dim fulldocbytes() As Byte = {}
        Dim ErrorOccured As Boolean = False
        Dim descriptivepermissionlist(0) As Integer
        Dim EncLevel As Integer = PdfWriter.ENCRYPTION_AES_256
        Dim UnlicensedEncrypt As Boolean = False
        Dim doccounter As Integer = 0

        ' License resolution mirrors CrypterLicenses, but runs only while _licenses is 0, so a
        ' count cached by an earlier call is reused.
        If _licenses = 0 Then
            If Crypto.TimeLicensed Then
                _licenses = 1001
            End If
        End If
        If _licenses = 0 Then _licenses = Crypto.CrypterLicenses
        If _licenses < 1 Then
            If HasGemaltoDrive() = True Then
                _licenses = 1
            End If
        End If


        ' Free edition: ReDim Preserve cuts the list to its first entry, e.g. three paths
        ' become one, so only the first file is processed and StartListEncryption reports 1.
        If _licenses < 1 Then
            UnlicensedEncrypt = True
            ReDim Preserve Files(0)
        Else
            UnlicensedEncrypt = False
        End If

        ' A drive found on this second check lifts the free-edition page limit, but the list
        ' has already been cut.
        If UnlicensedEncrypt = True Then
            If HasGemaltoDrive() Then UnlicensedEncrypt = False
        End If

        ' Builds the permission value by adding the ALLOW_ bit of each set flag, e.g. COPY
        ' plus FILL_IN gives ALLOW_COPY + ALLOW_FILL_IN. The value is kept in a one-element
        ' array because the certificate overload takes an array of permissions.
        descriptivepermissionlist(0) = 0

        If DocumentPermissions.ASSEMBLY = True Then descriptivepermissionlist(0) += PdfWriter.ALLOW_ASSEMBLY

        If DocumentPermissions.COPY = True Then descriptivepermissionlist(0) += PdfWriter.ALLOW_COPY

        If DocumentPermissions.PRINTING = True Then
            descriptivepermissionlist(0) += PdfWriter.ALLOW_PRINTING
        ElseIf DocumentPermissions.DEGRADED_PRINTING = True Then
            descriptivepermissionlist(0) += PdfWriter.ALLOW_DEGRADED_PRINTING
        End If

        If DocumentPermissions.FILL_IN = True Then descriptivepermissionlist(0) += PdfWriter.ALLOW_FILL_IN

        If DocumentPermissions.MODIFY_ANNOTATIONS = True Then descriptivepermissionlist(0) += PdfWriter.ALLOW_MODIFY_ANNOTATIONS

        If DocumentPermissions.MODIFY_CONTENTS = True Then descriptivepermissionlist(0) += PdfWriter.ALLOW_MODIFY_CONTENTS

        If DocumentPermissions.SCREENREADERS = True Then descriptivepermissionlist(0) += PdfWriter.ALLOW_SCREENREADERS


        ' An empty output folder means the last saved output folder, which itself falls back
        ' to the last load folder.
        If Outputfolder = "" Then
            Outputfolder = LastOutPutFolderProperty
        End If
        Dim returnval As Object = False

        If Files.Length > 0 Then
            RaiseEvent StartListEncryption(Files.Length)

            ' Nothing is encrypted without at least one certificate, but the start and stop
            ' events are still raised.
            If Certificates.Count > 0 Then

                If Trim(Outputfolder) <> "" Then
                    ' A trailing backslash lets the file name be appended directly, e.g.
                    ' "D:\out" and "a.pdf" become "D:\out\a.pdf".
                    If Right(Outputfolder, 1) <> "\" Then Outputfolder += "\"
                End If
                Dim Outputfolder_Chosen As String = Outputfolder

                For Each CurrFile_FullPath In Files
                    Outputfolder = Outputfolder_Chosen
                    doccounter += 1
                    RaiseEvent EncryptionTick(doccounter)

                    If System.IO.File.Exists(CurrFile_FullPath) Then

                        Outputfolder_Only = ""

                        ' Splits the path at the last backslash: "C:\in\a.pdf" gives folder
                        ' "C:\in\" and name "a.pdf". A path without a backslash gives an empty
                        ' folder and is skipped.
                        Outputfolder_Only = Left(CurrFile_FullPath, InStrRev(CurrFile_FullPath, "\"))

                        If Outputfolder_Only <> "" Then

                            NameToSave = Right(CurrFile_FullPath, Len(CurrFile_FullPath) - Len(Outputfolder_Only))

                            NameToSave = Trim(Replace(NameToSave, "\", ""))

                            If Right(Outputfolder_Only, 1) <> "\" Then Outputfolder_Only += "\"

                            ' If the target equals the source folder, compared without case,
                            ' the output folder is cleared so the file is saved beside its
                            ' source as "encrypted_" plus the name instead of replacing the
                            ' input. Each file starts again from the chosen output folder.
                            If LCase(Trim(Outputfolder)) = LCase(Trim(Outputfolder_Only)) Then Outputfolder = ""

                            ' After the clearing above, this comparison holds for any file
                            ' with a folder part, so every existing file reaches the load
                            ' step.
                            If LCase(Trim(Outputfolder)) <> LCase(Trim(Outputfolder_Only)) Then
                                ' Releases the previous document so the load below cannot fall
                                ' back to a stale reader.
                                UnloadAll()

                                fulldocbytes = Nothing

                                If loadPDFFromFile(CurrFile_FullPath) = True Then
                                    ' Free edition without the drive: documents with more than
                                    ' one page are skipped after a modal message box and are
                                    ' not counted as errors.
                                    If UnlicensedEncrypt = True And DocReader.NumberOfPages > 1 And HasGemaltoDrive() = False Then
                                        MsgBox("Only one page per document allowed in free edition!", MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, "Licensing")
                                    Else
                                        _appendmode = False
                                        ' UseStrongEncryption selects AES-256; otherwise
                                        ' 128-bit standard encryption is used.
                                        If UseStrongEncryption = True Then
                                            EncLevel = PdfWriter.ENCRYPTION_AES_256
                                        Else
                                            EncLevel = PdfWriter.STANDARD_ENCRYPTION_128
                                        End If

                                        ' The same certificate collection and permission array
                                        ' are used for every file in the list.
                                        fulldocbytes = CertEncryptedPDFBytes(Certificates, descriptivepermissionlist, EncLevel)
                                        Err.Clear()
                                        ' Err is cleared first: a Nothing result makes the
                                        ' Length test raise, Resume Next enters the block, and
                                        ' the Err check then skips writing and flags the batch
                                        ' as failed.
                                        If fulldocbytes.Length > 0 Then
                                            If Err.Number = 0 Then
                                                ' With DoOverwrite, an existing target is deleted
                                                ' first. Without it, an existing target is kept and
                                                ' the file is silently skipped, without being
                                                ' flagged as an error.
                                                If DoOverwrite Then
                                                    If Trim(Outputfolder) = "" Then
                                                        If IO.File.Exists(Outputfolder_Only + "encrypted_" + NameToSave) Then
                                                            IO.File.Delete(Outputfolder_Only + "encrypted_" + NameToSave)
                                                        End If
                                                    Else
                                                        If IO.File.Exists(Outputfolder + NameToSave) Then
                                                            IO.File.Delete(Outputfolder + NameToSave)
                                                        End If
                                                    End If
                                                End If
                                                If Not IO.File.Exists(If(Trim(Outputfolder) = "", Outputfolder_Only + "encrypted_", Outputfolder) + NameToSave) Then
                                                    If Trim(Outputfolder) = "" Then
                                                        IO.File.WriteAllBytes(Outputfolder_Only + "encrypted_" + NameToSave, fulldocbytes)
                                                    Else
                                                        IO.File.WriteAllBytes(Outputfolder + NameToSave, fulldocbytes)
                                                    End If

                                                    returnval = True
                                                End If
                                            Else
                                                ErrorOccured = True
                                            End If
                                        Else
                                            ' An empty result or a failed load flags the batch
                                            ' as failed, but the loop still continues with the
                                            ' remaining files.
                                            ErrorOccured = True
                                        End If
                                    End If
                                Else
                                    ErrorOccured = True
                                End If
                                UnloadAll()
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' Any flagged failure overrides earlier successes, so one bad file makes the whole
        ' call return False even when other files were written.
        If ErrorOccured Then
            returnval = False
        End If

        RaiseEvent StopListEncryption()


        Err.Clear()

        Return returnval
    End Function


    ''' <summary>
    ''' Password counterpart of EncryptFileListWithCertificateList, with the same licensing,
    ''' path splitting, prefixing and result rules. Each file goes through PassEncryptedPDFBytes
    ''' with a single integer permission mask. The output folder gets its trailing backslash
    ''' without any certificate precondition.
    ''' </summary>
    Function EncryptFileListWithPassword(ByVal Files() As String, _
                                                  ByVal OwnerPassword As String, _
                                                  ByVal UserPassword As String, _
                                                  ByVal Outputfolder As String, _
                                                  ByVal DocumentPermissions As PDF.PDFPerms, _
                                                  Optional ByVal DoOverwrite As Boolean = True, _
                                                  Optional ByVal UseStrongEncryption As Boolean = True)
        On Error Resume Next

        Dim CurrFile_FullPath As String = ""
        Dim NameToSave As String = ""
        Dim Outputfolder_Only As String = ""
        Dim fulldocbytes() As Byte = {}
        Dim ErrorOccured As Boolean = False
        Dim descriptivepermissionlist As Integer = 0
        Dim EncLevel As Integer = PdfWriter.STANDARD_ENCRYPTION_128
        Dim UnlicensedEncrypt As Boolean = False
        Dim doccounter As Integer = 0

        If _licenses = 0 Then
            If Crypto.TimeLicensed Then
                _licenses = 1001
            End If
        End If
        If _licenses = 0 Then _licenses = Crypto.CrypterLicenses
        If _licenses < 1 Then
            If HasGemaltoDrive() = True Then
                _licenses = 1
            End If
        End If

        If _licenses < 1 Then
            UnlicensedEncrypt = True
            ReDim Preserve Files(0)
        Else
            UnlicensedEncrypt = False
        End If

        If UnlicensedEncrypt = True Then
            If HasGemaltoDrive() Then UnlicensedEncrypt = False
        End If

        ' Same permission mapping as the certificate version, but kept as a plain integer
        ' because the password overload takes a single mask.
        descriptivepermissionlist = 0

        If DocumentPermissions.ASSEMBLY = True Then descriptivepermissionlist += PdfWriter.ALLOW_ASSEMBLY

        If DocumentPermissions.COPY = True Then descriptivepermissionlist += PdfWriter.ALLOW_COPY

        If DocumentPermissions.PRINTING = True Then
            descriptivepermissionlist += PdfWriter.ALLOW_PRINTING
        ElseIf DocumentPermissions.DEGRADED_PRINTING = True Then
            descriptivepermissionlist += PdfWriter.ALLOW_DEGRADED_PRINTING
        End If

        If DocumentPermissions.FILL_IN = True Then descriptivepermissionlist += PdfWriter.ALLOW_FILL_IN

        If DocumentPermissions.MODIFY_ANNOTATIONS = True Then descriptivepermissionlist += PdfWriter.ALLOW_MODIFY_ANNOTATIONS

        If DocumentPermissions.MODIFY_CONTENTS = True Then descriptivepermissionlist += PdfWriter.ALLOW_MODIFY_CONTENTS

        If DocumentPermissions.SCREENREADERS = True Then descriptivepermissionlist += PdfWriter.ALLOW_SCREENREADERS


        If Outputfolder = "" Then
            Outputfolder = LastOutPutFolderProperty
        End If

        PrepVirtual()

        Dim returnval As Object = False

        If Files.Length > 0 Then
            RaiseEvent StartListEncryption(Files.Length)

            If Trim(Outputfolder) <> "" Then
                If Right(Outputfolder, 1) <> "\" Then Outputfolder += "\"
            End If
            Dim Outputfolder_Chosen As String = Outputfolder

            For Each CurrFile_FullPath In Files
                Outputfolder = Outputfolder_Chosen
                doccounter += 1
                RaiseEvent EncryptionTick(doccounter)
                If System.IO.File.Exists(CurrFile_FullPath) Then

                    Outputfolder_Only = ""

                    Outputfolder_Only = Left(CurrFile_FullPath, InStrRev(CurrFile_FullPath, "\"))

                    If Outputfolder_Only <> "" Then

                        NameToSave = Right(CurrFile_FullPath, Len(CurrFile_FullPath) - Len(Outputfolder_Only))

                        NameToSave = Trim(Replace(NameToSave, "\", ""))

                        If Right(Outputfolder_Only, 1) <> "\" Then Outputfolder_Only += "\"

                        If LCase(Trim(Outputfolder)) = LCase(Trim(Outputfolder_Only)) Then Outputfolder = ""

                        If LCase(Trim(Outputfolder)) <> LCase(Trim(Outputfolder_Only)) Then

                            UnloadAll()

                            fulldocbytes = Nothing

                            If loadPDFFromFile(CurrFile_FullPath) = True Then
                                If UnlicensedEncrypt = True And DocReader.NumberOfPages > 1 And HasGemaltoDrive() = False Then
                                    MsgBox("Only one page per document allowed in free edition!", MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, "Licensing")
                                Else

                                    _appendmode = False
                                    If UseStrongEncryption = True Then
                                        EncLevel = PdfWriter.ENCRYPTION_AES_256
                                    Else
                                        EncLevel = PdfWriter.STANDARD_ENCRYPTION_128
                                    End If

                                    ' The same owner and user passwords are used for every
                                    ' file in the list.
                                    fulldocbytes = PassEncryptedPDFBytes(OwnerPassword, UserPassword, descriptivepermissionlist, EncLevel)

                                    Err.Clear()
                                    ' As in the certificate version, a Nothing result is
                                    ' stopped by the Err check and an empty result by the
                                    ' Length test; both skip writing and flag the batch as
                                    ' failed.
                                    If fulldocbytes.Length > 0 Then
                                        If Err.Number = 0 Then

                                            If DoOverwrite Then
                                                If Trim(Outputfolder) = "" Then
                                                    If IO.File.Exists(Outputfolder_Only + "encrypted_" + NameToSave) Then
                                                        IO.File.Delete(Outputfolder_Only + "encrypted_" + NameToSave)
                                                    End If
                                                Else
                                                    If IO.File.Exists(Outputfolder + NameToSave) Then
                                                        IO.File.Delete(Outputfolder + NameToSave)
                                                    End If
                                                End If
                                            End If

                                            If Not IO.File.Exists(If(Trim(Outputfolder) = "", Outputfolder_Only + "encrypted_", Outputfolder) + NameToSave) Then
                                                returnval = True
                                                If Trim(Outputfolder) = "" Then
                                                    IO.File.WriteAllBytes(Outputfolder_Only + "encrypted_" + NameToSave, fulldocbytes)
                                                Else
                                                    IO.File.WriteAllBytes(Outputfolder + NameToSave, fulldocbytes)
                                                End If
                                            End If
                                        Else
                                            ErrorOccured = True
                                        End If
                                    Else
                                        ErrorOccured = True
                                    End If
                                End If
                            Else
                                ErrorOccured = True
                            End If

                            UnloadAll()
                        End If
                    End If
                End If
            Next
        End If

        ' One flagged failure turns the whole result to False.
        If ErrorOccured Then
            returnval = False
        End If

        RaiseEvent StopListEncryption()


        Err.Clear()

        Return returnval
    End Function

    ''' <summary>
    ''' Creates a PDFBarcode helper, passes X and Y to it, and returns the byte array it builds;
    ''' on error the result is Nothing.
    ''' </summary>
    ReadOnly Property NewDocumentBA(Optional ByVal X As Single = 0, Optional ByVal Y As Single = 0) As Byte()
        Get
            On Error Resume Next

            Dim newBarcode As PDFBarcode = New PDFBarcode

            Dim result() As Byte = newBarcode.NewDocumentBA(X, Y)

            newBarcode = Nothing

            NewDocumentBA = result

            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Stream variant of NewDocumentBA, delegating in the same way to PDFBarcode.NewDocument.
    ''' </summary>
    ReadOnly Property NewDocument(Optional ByVal X As Single = 0, Optional ByVal Y As Single = 0) As IO.MemoryStream
        Get
            On Error Resume Next

            Dim newBarcode As PDFBarcode = New PDFBarcode
            Dim result As IO.MemoryStream = newBarcode.NewDocument(X, Y)

            newBarcode = Nothing

            NewDocument = result

            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Delegates to PDFBarcode.BarCodeImageBA with the content, X, Y and a fixed fourth
    ''' argument of True; on error the result is Nothing.
    ''' </summary>
    Public Function BarCodeImageBA(Optional ByVal Content As String = "Selravio", Optional ByRef X As Single = 0, Optional ByRef Y As Single = 0) As Byte()
        On Error Resume Next

        Dim newBarcode As PDFBarcode = New PDFBarcode

        Dim result() As Byte = newBarcode.BarCodeImageBA(Content, X, Y, True)

        newBarcode = Nothing

        BarCodeImageBA = result

        Err.Clear()
    End Function

    ''' <summary>
    ''' Stream variant of BarCodeImageBA, with the same arguments passed to
    ''' PDFBarcode.BarCodeImage.
    ''' </summary>
    Public Function BarCodeImage(Optional ByVal Content As String = "Selravio", Optional ByRef X As Single = 0, Optional ByRef Y As Single = 0) As IO.MemoryStream
        On Error Resume Next

        Dim newBarcode As PDFBarcode = New PDFBarcode
        Dim result As IO.MemoryStream = newBarcode.BarCodeImage(Content, X, Y, True)

        newBarcode = Nothing

        BarCodeImage = result

        Err.Clear()
    End Function

    ''' <summary>
    ''' One embedded file as returned by FileAttachments: the decoded stream bytes and the name
    ''' stored in the file specification.
    ''' </summary>
    Structure File_Attachment
        Public FileBytes() As Byte
        Public FileName As String
    End Structure


    ''' <summary>
    ''' Loads InputPDF, reads the files embedded through the document's name tree and returns
    ''' them. The instance is unloaded afterwards whether or not reading succeeded, so a
    ''' document loaded before the call is gone. Returns an empty array for a path without
    ''' ".pdf", a missing file, a failed load or a document with no embedded files.
    ''' </summary>
    Public Function FileAttachments(ByVal InputPDF As String, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False) As File_Attachment()
        On Error Resume Next

        Dim pdfcatalog As PdfDictionary = Nothing
        Dim namesdic As PdfDictionary = Nothing
        Dim embeddedfilesdic As PdfDictionary = Nothing
        Dim efarray As PdfArray = Nothing
        Dim efdict As PdfDictionary = Nothing
        Dim efitem As PdfDictionary = Nothing

        Dim rstream As PRStream = Nothing
        Dim rname As PdfName = Nothing

        Dim lastname As String = ""
        Dim lastsize As Long = 0
        Dim allret() As File_Attachment = {}
        Dim arrC As Integer = 0

        If InputPDF <> "" Then
            ' The ".pdf" test matches anywhere in the path and ignores case, so "C:\x.PDF.bak"
            ' passes as well.
            If InStr(LCase(InputPDF), ".pdf") > 0 Then
                If System.IO.File.Exists(InputPDF) Then
                    If loadPDFFromFile(InputPDF, OwnwerPass, ForceLiveCycleMode) Then
                        'First, obtain reference to embedded files dictionary
                        Err.Clear()

                        ' A document with no pages is treated like a failed load and yields an
                        ' empty array.
                        If DocReader.FileLength > 0 And DocReader.NumberOfPages > 0 Then
                            If Err.Number = 0 Then
                                pdfcatalog = DocReader.Catalog

                                'navigate down to catalog/namestree/embeddedfiles
                                namesdic = pdfcatalog.GetAsDict(PdfName.NAMES)
                                embeddedfilesdic = namesdic.GetAsDict(PdfName.EMBEDDEDFILES)

                                'now iterate the array of file specifications
                                'each entry consists of <name, filespecobj> pairs
                                '(filespecobj maps to the actual file stream)
                                efarray = embeddedfilesdic.GetAsArray(PdfName.NAMES)
                                Dim i As Integer
                                ' The names array alternates name strings and
                                ' file-specification dictionaries. GetAsDict returns Nothing
                                ' for the string entries, so they are skipped.
                                For i = 0 To efarray.Size - i
                                    efarray.GetAsString(i)
                                    efitem = efarray.GetAsDict(i)
                                    If Not efitem Is Nothing Then
                                        'iterate the embedded files dictionary
                                        'note: the same embedded file can appear under different names
                                        efdict = efitem.GetAsDict(PdfName.EF)
                                        If Not efdict Is Nothing Then
                                            ' Each key of the EF dictionary, for example F and
                                            ' UF, points to a stream. The file name is taken
                                            ' from the file-specification entry with the same
                                            ' key.
                                            For Each rname In efdict.Keys
                                                ' The stream is fetched through the indirect
                                                ' reference stored under the key, and GetStreamBytes
                                                ' returns its decoded content.
                                                rstream = CType(PdfReader.GetPdfObject(CType(efdict.GetAsIndirectObject(rname), PdfObject)), PRStream)
                                                Dim filename As String = efitem.GetAsString(rname).ToString
                                                Dim filebytes() As Byte = PdfReader.GetStreamBytes(rstream)

                                                Err.Clear()

                                                If filename <> "" Then
                                                    If Not filebytes Is Nothing Then
                                                        If filebytes.Length > 0 Then
                                                            If Err.Number = 0 Then
                                                                ' An entry is skipped only when both its name
                                                                ' (case-insensitive, trimmed) and its size equal
                                                                ' those of the last added entry; the first file is
                                                                ' always added. Example: F and UF both "invoice.xml"
                                                                ' with 1200 bytes give one entry. Because only the
                                                                ' last added entry is compared, duplicates further
                                                                ' apart are kept.
                                                                If Trim(lastname) = "" Or Not Trim(LCase(lastname)) = Trim(LCase(filename)) Or Not filebytes.Length = lastsize Then
                                                                    arrC += 1
                                                                    ' The array grows by one for each accepted file, so
                                                                    ' its length equals the number of files returned.
                                                                    ReDim Preserve allret(arrC - 1)
                                                                    allret(arrC - 1).FileBytes = filebytes
                                                                    allret(arrC - 1).FileName = filename
                                                                    lastname = filename
                                                                    lastsize = filebytes.Length
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End If

                    End If
                End If
            End If
        End If

        ' Releases the loaded document in every case, including the failure paths above.
        UnloadAll()

        FileAttachments = allret

        Err.Clear()
    End Function

    ''' <summary>
    ''' Embeds an invoice XML, and optionally one more file, into InputPDF and saves the result
    ''' as OutPutPDF through AddAttachments2PDF. ZugFerdProfile and ZugFerdVersionStr are passed
    ''' on for the XMP metadata; profiles outside 0 to 2 skip the metadata step.
    ''' </summary>
    Public Function AddZUGFeRD2PDF(ByVal InputPDF As String, ByVal XMLPath As String, ByVal OutPutPDF As String, ByVal ZugFerdProfile As Long, Optional ByVal ZugFerdVersionStr As String = "1p0", Optional ByVal DoOverWrite As Boolean = False, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False, Optional ByVal AdditionalFile As String = "") As Boolean
        On Error Resume Next

        Dim AttachmentFileList() As PDF.FileAttachment = Nothing

        AddZUGFeRD2PDF = False

        If InputPDF <> "" Then
            ' An extra file that does not exist is dropped instead of failing the call.
            If Trim(AdditionalFile) <> "" Then
                If System.IO.File.Exists(AdditionalFile) = False Then
                    AdditionalFile = ""
                End If
            End If

            If Trim(AdditionalFile) = "" Then
                ReDim Preserve AttachmentFileList(0)
            Else
                ReDim Preserve AttachmentFileList(1)
            End If

            AttachmentFileList(0).FileCompletePath = XMLPath
            ' The XML is always listed under this fixed attachment name, whatever its file
            ' name on disk.
            AttachmentFileList(0).FileCommentOrName = "ZUGFeRD-invoice.xml"

            If Trim(AdditionalFile) <> "" Then
                AttachmentFileList(1).FileCompletePath = AdditionalFile
                ' The extra file is named after the last backslash-separated part of its path,
                ' e.g. "C:\docs\terms.pdf" gives "terms.pdf".
                AttachmentFileList(1).FileCommentOrName = Split(AdditionalFile, "\")(UBound(Split(AdditionalFile, "\")))
            End If

            AddZUGFeRD2PDF = AddAttachments2PDF(InputPDF, AttachmentFileList, OutPutPDF, DoOverWrite, OwnwerPass, ForceLiveCycleMode, ZugFerdProfile, ZugFerdVersionStr)
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Loads InputPDF, embeds every file in AttachmentFileList, lists them in the catalog's AF
    ''' array, optionally adds ZUGFeRD XMP metadata, then writes OutPutPDF and unloads. Both
    ''' paths must contain ".pdf". Returns the result of WritePDF2File, and False when nothing
    ''' is written.
    ''' </summary>
    Public Function AddAttachments2PDF(ByVal InputPDF As String, ByVal AttachmentFileList() As PDF.FileAttachment, ByVal OutPutPDF As String, Optional ByVal DoOverWrite As Boolean = False, Optional ByVal OwnwerPass As String = "", Optional ByVal ForceLiveCycleMode As Boolean = False, Optional ByVal ZugFerdProfile As Long = -1, Optional ByVal ZugFerdVersionStr As String = "1p0") As Boolean
        On Error Resume Next

        Dim CCount As Integer = 0
        Dim xmBytes() As Byte = {}
        Dim cfBytes() As Byte = {}
        Dim AFArray As PdfArray = Nothing
        Dim EmbDate As PdfDictionary = Nothing
        Dim RelationModel As PdfName = Nothing

        Dim chosenextension() As String = {}
        Dim chosencontenttype() As String = {}

        If InputPDF <> "" And OutPutPDF <> "" Then
            If InStr(LCase(InputPDF), ".pdf") > 0 And InStr(LCase(OutPutPDF), ".pdf") > 0 Then
                If Not AttachmentFileList Is Nothing Then

                    Err.Clear()

                    If AttachmentFileList.Length > 0 Then
                        If Err.Number = 0 Then
                            If System.IO.File.Exists(InputPDF) Then
                                If loadPDFFromFile(InputPDF, OwnwerPass, ForceLiveCycleMode) Then
                                    ' Only the first attachment's path is checked. If it is
                                    ' empty or missing, no attachments are added, but the jump
                                    ' target below still writes the loaded document to
                                    ' OutPutPDF.
                                    If AttachmentFileList(0).FileCompletePath <> "" Then

                                        If System.IO.File.Exists(AttachmentFileList(0).FileCompletePath) Then

                                            ' One params dictionary, holding the current time as
                                            ' modification date, is shared by every embedded
                                            ' file.
                                            EmbDate = New PdfDictionary(PdfName.MODDATE)

                                            EmbDate.Put(PdfName.MODDATE, New PdfDate(Now))

                                            ReDim chosenextension(UBound(AttachmentFileList))
                                            ReDim chosencontenttype(UBound(AttachmentFileList))

                                            For CCount = 0 To UBound(AttachmentFileList)
                                                ' Entries without a display name get the file name
                                                ' from their path.
                                                If Trim(AttachmentFileList(CCount).FileCommentOrName) = "" Then AttachmentFileList(CCount).FileCommentOrName = Split(AttachmentFileList(CCount).FileCompletePath, "\")(UBound(Split(AttachmentFileList(CCount).FileCompletePath, "\")))
                                                ' The extension is the text after the last dot, e.g.
                                                ' "a.tar.gz" gives "gz". The MIME type is then read
                                                ' from the "Content Type" value under
                                                ' HKEY_CLASSES_ROOT\.gz; if that key is missing, the
                                                ' error is ignored and the entry stays Nothing.
                                                chosenextension(CCount) = Split(AttachmentFileList(CCount).FileCompletePath, ".")(UBound(Split(AttachmentFileList(CCount).FileCompletePath, ".")))
                                                Dim ExtensionKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("." & chosenextension(CCount), False)
                                                chosencontenttype(CCount) = ExtensionKey.GetValue("Content Type")
                                                ExtensionKey.Close()
                                            Next

                                            Dim fileArray(UBound(AttachmentFileList)) As PdfFileSpecification

                                            For CCount = 0 To UBound(AttachmentFileList)
                                                fileArray(CCount) = New PdfFileSpecification()

                                                cfBytes = IO.File.ReadAllBytes(AttachmentFileList(CCount).FileCompletePath)

                                                ' Paths ending in ".xml" always get text/xml,
                                                ' whatever the registry says. Other files get the
                                                ' registry type, or an empty MIME type when none was
                                                ' found.
                                                If Right(LCase(Trim(AttachmentFileList(CCount).FileCompletePath)), 4) = ".xml" Then
                                                    fileArray(CCount) = PdfFileSpecification.FileEmbedded(Stamper.Writer, AttachmentFileList(CCount).FileCompletePath, AttachmentFileList(CCount).FileCommentOrName, cfBytes, True, "text/xml", EmbDate)
                                                Else
                                                    If chosencontenttype(CCount) Is Nothing Then
                                                        fileArray(CCount) = PdfFileSpecification.FileEmbedded(Stamper.Writer, AttachmentFileList(CCount).FileCompletePath, AttachmentFileList(CCount).FileCommentOrName, cfBytes, True, "", EmbDate)
                                                    ElseIf Trim(chosencontenttype(CCount)) = "" Then
                                                        fileArray(CCount) = PdfFileSpecification.FileEmbedded(Stamper.Writer, AttachmentFileList(CCount).FileCompletePath, AttachmentFileList(CCount).FileCommentOrName, cfBytes, True, "", EmbDate)
                                                    Else
                                                        fileArray(CCount) = PdfFileSpecification.FileEmbedded(Stamper.Writer, AttachmentFileList(CCount).FileCompletePath, AttachmentFileList(CCount).FileCommentOrName, cfBytes, True, chosencontenttype(CCount), EmbDate)
                                                    End If
                                                End If

                                                ' Every attachment, not only the XML, is marked with
                                                ' the AFRelationship value Alternative.
                                                fileArray(CCount).Put(New PdfName("AFRelationship"), New PdfName("Alternative"))

                                                ' Adds the file to the document's embedded-files
                                                ' name tree under its display name.
                                                Stamper.Writer.AddFileAttachment(AttachmentFileList(CCount).FileCommentOrName, fileArray(CCount))
                                            Next

                                            AFArray = New PdfArray()

                                            ' The catalog's AF array gets an indirect reference
                                            ' to each file specification, in list order, so each
                                            ' attachment appears both in the name tree and in
                                            ' AF.
                                            For CCount = 0 To UBound(AttachmentFileList)
                                                AFArray.Add(fileArray(CCount).Reference)
                                            Next

                                            RelationModel = New PdfName("AF")

                                            DocReader.Catalog.Put(RelationModel, AFArray)

                                            ' Adding ZugFer-D related Metadata
                                            If (ZugFerdProfile > -1 And ZugFerdProfile < 3) Then

                                                If ZugFerdVersionStr = "" Then ZugFerdVersionStr = "1p0"

                                                ' An existing XMP packet is required. If there is
                                                ' none, or the packet is not longer than 10 bytes
                                                ' before or after the change, the metadata update is
                                                ' skipped and the file is still written with its
                                                ' attachments.
                                                xmBytes = DocReader.Metadata
                                                If xmBytes Is Nothing Then
                                                    GoTo abortit
                                                End If
                                                Err.Clear()
                                                If xmBytes.Length > 10 Then
                                                    If Err.Number = 0 Then
                                                        ' The packet goes to easyXMP.XMP_AddZUGFeRD together
                                                        ' with the profile, cast to easyXMP.ZUGFeRDProfile,
                                                        ' and the version string. Its result replaces the
                                                        ' document's XMP.
                                                        xmBytes = easyXMP.XMP_AddZUGFeRD(xmBytes, CType(ZugFerdProfile, easyXMP.ZUGFeRDProfile), ZugFerdVersionStr)
                                                        If xmBytes Is Nothing Then
                                                            GoTo abortit
                                                        End If
                                                        Err.Clear()
                                                        If xmBytes.Length > 10 Then
                                                            If Err.Number = 0 Then
                                                                Stamper.Writer.XmpMetadata = xmBytes
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            End If

                                        End If

                                    End If
abortit:
                                    ' Writing goes through WritePDF2File, which commits the
                                    ' stamper, so attachments and metadata reach OutPutPDF.
                                    ' Without DoOverWrite an existing file is kept and the
                                    ' result is False.
                                    AddAttachments2PDF = WritePDF2File(OutPutPDF, DoOverWrite)

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Unloads whatever was loaded, so the instance is empty after the call.
        UnloadAll()

        Err.Clear()
    End Function

    ''' <summary>
    ''' Cuts trailing zero bytes in place, e.g. {1, 2, 0, 0} becomes {1, 2}. An array of only
    ''' zeros, or one with no trailing zero, is left unchanged.
    ''' </summary>
    Private Sub RemoveZerosFromEnd(ByRef Data() As Byte)
        On Error Resume Next

        If Data.Length > 0 Then
            Dim CCount As Integer = 0

            For CCount = Data.Length - 1 To 0 Step -1
                If Data(CCount) <> 0 Then
                    ReDim Preserve Data(CCount)
                    Exit For
                End If
            Next
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Builds a PDF from plain text through a COM object and returns that object's Ascii2PDF
    ''' result. Returns False when no object could be created.
    ''' </summary>
    Public Function Ascii2PDF(ByVal AsciiText As String, Optional ByVal OutputFile As String = "", Optional ByVal Font_name As String = "", Optional ByVal Font_Size As Double = 0, Optional ByVal Line_Distance As Double = 0, Optional LetterHeadPath As String = "", Optional ByVal LetterheadOnFirstPageOnly As Boolean = False) As Boolean
        Err.Clear()
        Dim A2PDF As Object = Nothing

        Err.Clear()
        ' When WindowsRunningMode returns 64, the CreateCOMObject helper is tried first and
        ' plain CreateObject second; otherwise the order is reversed.
        If WindowsRunningMode() = 64 Then
            A2PDF = CreateCOMObject("jalromex.edit", True, "", "")
            If Err.Number <> 0 Or A2PDF Is Nothing Then
                Err.Clear()
                A2PDF = CreateObject("jalromex.edit")
            End If
        Else
            A2PDF = CreateObject("jalromex.edit")
            If Err.Number <> 0 Or A2PDF Is Nothing Then
                Err.Clear()
                A2PDF = CreateCOMObject("jalromex.edit", True, "", "")
            End If
        End If

        If A2PDF Is Nothing Then

        Else
            If Err.Number = 0 Then
                ' The letterhead is set only when the path names an existing file; otherwise
                ' an empty string is passed.
                If Not LetterHeadPath = "" Then
                    If IO.File.Exists(LetterHeadPath) Then
                        A2PDF.Ascii2PDFLetterhead = LetterHeadPath
                    Else
                        A2PDF.Ascii2PDFLetterhead = ""
                    End If
                Else
                    A2PDF.Ascii2PDFLetterhead = ""
                End If

                ' LetterheadOnFirstPageOnly is passed even when no letterhead is set.
                A2PDF.Ascii2PDFLetterheadOnlyFirstPage = LetterheadOnFirstPageOnly
                ' Font name, size and line distance are passed on unchanged, including their
                ' empty and 0 defaults.
                Ascii2PDF = A2PDF.Ascii2PDF(AsciiText, OutputFile, Font_name, Font_Size, Line_Distance)
            End If
        End If

        Err.Clear()
    End Function

    ''' <summary>
    ''' Input for AddAttachments2PDF: the full path of the file to embed and the name it is
    ''' listed under. An empty name is replaced by the file name taken from the path.
    ''' </summary>
    Structure FileAttachment
        Public FileCompletePath As String
        Public FileCommentOrName As String
    End Structure

End Class
