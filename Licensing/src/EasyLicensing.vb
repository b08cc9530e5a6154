' Gets a late-bound licensing COM object. It first tries the registered ProgID. If that fails, it
' copies the DLLs embedded as resources into a temp folder and a common folder, registers them and
' works through several loader fallbacks. SelravioLicensing does the loading, and EasyLicensing
' builds a new SelravioLicensing on each shared read. save_key cleans a typed key before passing
' it to that module. Errors are swallowed with On Error Resume Next, so callers get Nothing or a
' silently skipped call rather than an exception.
Imports System.IO
Public Class SelravioLicensing
    ''' <summary>
    ''' LicModule and LicModuleLoaded are set only in the constructor, from a read of LicenseModule
    ''' and its info check.
    ''' </summary>
    Private LicModule As Object = Nothing
    Private LicModuleLoaded As Boolean = False
    ''' <summary>
    ''' Returns 1, the positive value that the info checks in this file treat as a working object.
    ''' </summary>
    Function info() As Integer
        On Error Resume Next
        Return 1
    End Function
    ''' <summary>
    ''' Compares a file with resource bytes byte by byte. A missing file, Nothing data, a length
    ''' mismatch or any read error gives False, so callers rewrite the file. For example, a 3-byte
    ''' file against a 4-byte resource returns False at the length check.
    ''' </summary>
    Private Shared Function SameContent(ByVal path As String, ByVal data As Byte()) As Boolean
        Try
            If data Is Nothing OrElse Not File.Exists(path) Then Return False
            Dim existing As Byte() = File.ReadAllBytes(path)
            If existing.Length <> data.Length Then Return False
            For i As Integer = 0 To data.Length - 1
                If existing(i) <> data(i) Then Return False
            Next
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Nothing is cached, so each read repeats every directory, copy, registration and creation
    ''' step below.
    ''' </summary>
    Public ReadOnly Property LicenseModule() As Object
        Get
            ' With Resume Next a failing line just moves on, so success is judged by Nothing
            ' checks and Err.Number. That is why Err.Clear comes before most creation attempts.
            On Error Resume Next
            Dim LCM As Object = Nothing
            Dim ToDir As String = ""
            Dim CDir As String = PlainHelper.GetSelravioCommonDir()
            Dim InsDir As String = PlainHelper.GetInstallPath()
            Dim AloSymmetric As Object = Nothing

            If InsDir <> "" Then
                ' Adds a trailing backslash so file names can be appended by concatenation;
                ' "C:\App" becomes "C:\App\".
                If Right(InsDir, 1) <> "\" Then
                    InsDir = InsDir + "\"
                End If
                ' Permissions are set only on a directory this code has just created, not on one
                ' that already existed.
                If Not Directory.Exists(InsDir) Then
                    Directory.CreateDirectory(InsDir)
                    PlainHelper.SetPermissionsDirectory(InsDir)
                End If
                If Directory.Exists(InsDir) Then
                    ' The icon is written only when absent; an existing file is not compared with
                    ' the resource.
                    If Not File.Exists(InsDir + "selravio.ico") Then
                        File.WriteAllBytes(InsDir + "selravio.ico", My.Resources.selravio_ico)
                    End If
                End If
            End If

            ' If the common directory is empty, the later CDir paths reduce to bare file names
            ' such as "SelravioLic.dll".
            If CDir <> "" Then
                If Right(CDir, 1) <> "\" Then
                    CDir = CDir + "\"
                End If
                If Not Directory.Exists(CDir) Then
                    Directory.CreateDirectory(CDir)
                    PlainHelper.SetPermissionsDirectory(CDir)
                End If
            End If

            Err.Clear()
            ' First attempt uses the registered ProgID. The object is kept only if creation raised
            ' no error and info returns a positive value.
            LCM = CreateObject("SelravioLic.Licensing")
            If Err.Number <> 0 Then
                LCM = Nothing
                Err.Clear()
            Else
                ' If evaluating info raises, Resume Next carries on into the Then branch, which is
                ' why the error number is checked there.
                If LCM.info > 0 Then
                    If Err.Number <> 0 Then
                        LCM = Nothing
                        Err.Clear()
                    End If
                Else
                    LCM = Nothing
                    Err.Clear()
                End If
            End If

            If LCM Is Nothing Then

                ' CreateDirectory does nothing when the folder already exists, so this is needed
                ' only on first use.
                ToDir = CStr(CreateCOMObject.ComLoader.SelravioTemp)
                Directory.CreateDirectory(ToDir)
                If Right(ToDir, 1) <> "\" Then
                    ToDir = ToDir + "\"
                End If

                ' Each DLL goes to both folders, and a copy whose bytes already match the resource
                ' is left untouched rather than rewritten.
                If Not SameContent(ToDir + "SelravioLic.dll", My.Resources.SelravioLic) Then
                    File.WriteAllBytes(ToDir + "SelravioLic.dll", My.Resources.SelravioLic)
                End If
                If Not SameContent(CDir + "SelravioLic.dll", My.Resources.SelravioLic) Then
                    File.WriteAllBytes(CDir + "SelravioLic.dll", My.Resources.SelravioLic)
                End If

                If Not SameContent(ToDir + "alosecurcom.dll", My.Resources.alosecurcom) Then
                    File.WriteAllBytes(ToDir + "alosecurcom.dll", My.Resources.alosecurcom)
                End If
                If Not SameContent(CDir + "alosecurcom.dll", My.Resources.alosecurcom) Then
                    File.WriteAllBytes(CDir + "alosecurcom.dll", My.Resources.alosecurcom)
                End If

                ' These calls pair with clearMapHCR at the end of this branch, and all
                ' registration and object creation in the fallback happen between them.
                CreateCOMObject.ComLoader.OaEnablePerUserTLibRegistration()
                CreateCOMObject.ComLoader.MapHCR()

                Err.Clear()
                ' The versioned ProgID is tried first, then the unversioned one.
                AloSymmetric = CreateObject("alosecurcom.AloSymmetric.1")
                If AloSymmetric Is Nothing Or Err.Number <> 0 Then
                    AloSymmetric = Nothing
                    Err.Clear()
                    AloSymmetric = CreateObject("alosecurcom.AloSymmetric")
                End If
                ' When both ProgIDs still fail, the DLL is registered from the common folder if
                ' that copy matches the resource, otherwise from the temp copy. Loading then
                ' escalates through ComLoader.COMObject and ForcedFileObject with each ProgID,
                ' stopping at the first non-Nothing result.
                If AloSymmetric Is Nothing Or Err.Number <> 0 Then

                    If SameContent(CDir + "alosecurcom.dll", My.Resources.alosecurcom) Then
                        CreateCOMObject.ComLoader.DllRegister(CDir + "alosecurcom.dll")
                        AloSymmetric = CreateObject("alosecurcom.AloSymmetric.1")
                        If AloSymmetric Is Nothing Or Err.Number <> 0 Then
                            AloSymmetric = Nothing
                            Err.Clear()
                            AloSymmetric = CreateObject("alosecurcom.AloSymmetric")
                        End If
                        Err.Clear()
                        If AloSymmetric Is Nothing Then
                            AloSymmetric = CreateCOMObject.ComLoader.COMObject("alosecurcom.AloSymmetric.1", CDir + "alosecurcom.dll", "AloSymmetric", True)
                        End If
                        If AloSymmetric Is Nothing Then
                            AloSymmetric = CreateCOMObject.ComLoader.COMObject("alosecurcom.AloSymmetric", CDir + "alosecurcom.dll", "AloSymmetric", True)
                        End If
                        If AloSymmetric Is Nothing Then
                            AloSymmetric = CreateCOMObject.ComLoader.ForcedFileObject("alosecurcom.AloSymmetric", CDir + "alosecurcom.dll", "AloSymmetric")
                        End If
                        If AloSymmetric Is Nothing Then
                            AloSymmetric = CreateCOMObject.ComLoader.ForcedFileObject("alosecurcom.AloSymmetric.1", CDir + "alosecurcom.dll", "AloSymmetric")
                        End If
                        Err.Clear()
                    ElseIf SameContent(ToDir + "alosecurcom.dll", My.Resources.alosecurcom) Then
                        CreateCOMObject.ComLoader.DllRegister(ToDir + "alosecurcom.dll")
                        AloSymmetric = CreateObject("alosecurcom.AloSymmetric.1")
                        If AloSymmetric Is Nothing Or Err.Number <> 0 Then
                            AloSymmetric = Nothing
                            Err.Clear()
                            AloSymmetric = CreateObject("alosecurcom.AloSymmetric")
                        End If
                        Err.Clear()
                        If AloSymmetric Is Nothing Then
                            AloSymmetric = CreateCOMObject.ComLoader.COMObject("alosecurcom.AloSymmetric.1", ToDir + "alosecurcom.dll", "AloSymmetric", True)
                        End If
                        If AloSymmetric Is Nothing Then
                            AloSymmetric = CreateCOMObject.ComLoader.COMObject("alosecurcom.AloSymmetric", ToDir + "alosecurcom.dll", "AloSymmetric", True)
                        End If

                        If AloSymmetric Is Nothing Then
                            AloSymmetric = CreateCOMObject.ComLoader.ForcedFileObject("alosecurcom.AloSymmetric", ToDir + "alosecurcom.dll", "AloSymmetric")
                        End If
                        If AloSymmetric Is Nothing Then
                            AloSymmetric = CreateCOMObject.ComLoader.ForcedFileObject("alosecurcom.AloSymmetric.1", ToDir + "alosecurcom.dll", "AloSymmetric")
                        End If
                        Err.Clear()
                    End If

                End If

                ' The licensing DLL follows the same order: the common-folder copy is preferred if
                ' it matches, then the temp copy. Each path tries registration, CreateObject,
                ' COMObject and finally ForcedFileObject.
                If SameContent(CDir + "SelravioLic.dll", My.Resources.SelravioLic) Then
                    CreateCOMObject.ComLoader.DllRegister(CDir + "SelravioLic.dll")
                    LCM = CreateObject("SelravioLic.Licensing")
                    If LCM Is Nothing Or Err.Number <> 0 Then
                        LCM = Nothing
                        Err.Clear()
                        LCM = CreateCOMObject.ComLoader.COMObject("SelravioLic.Licensing", CDir + "SelravioLic.dll", "Licensing", True)
                        If LCM Is Nothing Then
                            LCM = CreateCOMObject.ComLoader.ForcedFileObject("SelravioLic.Licensing", CDir + "SelravioLic.dll", "Licensing")
                        End If
                        Err.Clear()
                    End If
                ElseIf SameContent(ToDir + "SelravioLic.dll", My.Resources.SelravioLic) Then
                    CreateCOMObject.ComLoader.DllRegister(ToDir + "SelravioLic.dll")
                    LCM = CreateObject("SelravioLic.Licensing")
                    If LCM Is Nothing Or Err.Number <> 0 Then
                        LCM = Nothing
                        Err.Clear()
                        LCM = CreateCOMObject.ComLoader.COMObject("SelravioLic.Licensing", ToDir + "SelravioLic.dll", "Licensing", True)
                        If LCM Is Nothing Then
                            LCM = CreateCOMObject.ComLoader.ForcedFileObject("SelravioLic.Licensing", ToDir + "SelravioLic.dll", "Licensing")
                        End If
                    End If
                End If
                CreateCOMObject.ComLoader.clearMapHCR()
            End If

            ' LCM stays Nothing unless one of the attempts returned an object.
            Return LCM
        End Get
    End Property
    ''' <summary>
    ''' Failures end with LicModule set to Nothing and LicModuleLoaded False, and the pending error
    ''' is cleared before returning.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        LicModule = LicenseModule
        ' If the property returned Nothing, calling info raises. Resume Next then enters the Then
        ' branch, where the nonzero error number clears both fields.
        If LicenseModule.info > 0 Then
            If Err.Number = 0 Then
                LicModuleLoaded = True
            Else
                LicModule = Nothing
                LicModuleLoaded = False
            End If
        Else
            LicModule = Nothing
            LicModuleLoaded = False
        End If
        Err.Clear()
    End Sub
End Class

Public Class EasyLicensing

    ''' <summary>
    ''' Returns 1, matching the value that SelravioLicensing.info gives.
    ''' </summary>
    Function info() As Integer
        info = 1
    End Function

    ''' <summary>
    ''' Each read builds a new SelravioLicensing, whose constructor already loads the module before
    ''' it is read again here.
    ''' </summary>
    Public Shared ReadOnly Property LicenseModule() As Object
        Get
            Dim Lic As New SelravioLicensing
            Dim LCM As Object = Lic.LicenseModule
            ' The module is returned only when info is positive and Err.Number is zero; otherwise
            ' the caller gets Nothing.
            If LCM.info > 0 Then
                If Err.Number = 0 Then
                    Return LCM
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' A Nothing owner shows the dialog without a parent window; otherwise it is modal to the given
    ''' window.
    ''' </summary>
    Public Shared Sub ShowLicenseDialog(Optional ByRef owner As System.Windows.Forms.IWin32Window = Nothing)
        On Error Resume Next
        Dim Dlg As New LDialog
        If owner Is Nothing Then
            Dlg.ShowDialog()
        Else
            Dlg.ShowDialog(owner)
        End If
    End Sub

    ''' <summary>
    ''' The key reaches the module only if the install path is non-empty and already exists, since
    ''' this method never creates that directory.
    ''' </summary>
    Public Shared Sub save_key(ByVal KeyToSave As String)
        On Error Resume Next
        Dim LCM As Object = LicenseModule
        Dim InsDir As String = PlainHelper.GetInstallPath()

        If InsDir <> "" Then
            If Right(InsDir, 1) <> "\" Then
                InsDir = InsDir + "\"
            End If
        End If

        If InsDir <> "" Then
            If Directory.Exists(InsDir) Then
                If Not File.Exists(InsDir + "selravio.ico") Then
                    File.WriteAllBytes(InsDir + "selravio.ico", My.Resources.selravio_ico)
                End If

                ' Spaces, line feeds and carriage returns are removed anywhere in the key. For
                ' example, " AB CD" followed by a line break and "EF " becomes "ABCDEF".
                KeyToSave = Trim(KeyToSave)
                KeyToSave = Replace(KeyToSave, " ", "")
                KeyToSave = Replace(KeyToSave, Chr(10), "")
                KeyToSave = Replace(KeyToSave, Chr(13), "")
                KeyToSave = Replace(KeyToSave, vbNewLine, "")

                ' Only a cleaned key of exactly 59 characters is passed on; any other length is
                ' dropped without notice. Tabs are not stripped and still count toward the length.
                If Len(Trim(KeyToSave)) = 59 Then
                    On Error Resume Next
                    ' A failing call is retried once, and a second failure is cleared below. If
                    ' LCM is Nothing, both calls fail silently.
                    LCM.save_key(KeyToSave)
                    If Err.Number <> 0 Then
                        Err.Clear()
                        LCM.save_key(KeyToSave)
                    End If
                End If

            End If
        End If

        Err.Clear()
    End Sub

End Class
