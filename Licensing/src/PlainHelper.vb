Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' Folder and licence helpers shared by EasyLicensing, the PDF library and the Zip program.
''' </summary>
Public Module PlainHelper

    ''' <summary>
    ''' The Selravio folder under the common application data folder.
    ''' </summary>
    Public Function GetSelravioCommonDir() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Selravio")
    End Function

    ''' <summary>
    ''' The folder the running program's files are in.
    ''' </summary>
    Public Function GetInstallPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' Gives all users full control of the folder. Raises where the platform has no ACLs.
    ''' </summary>
    Public Sub SetPermissionsDirectory(ByVal DirPath As String)
        Dim Info As New DirectoryInfo(DirPath)
        Dim Security As DirectorySecurity = Info.GetAccessControl()
        Security.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing), FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
        Info.SetAccessControl(Security)
    End Sub

    ''' <summary>
    ''' Creates the common folder and the temp folder of the COM loader where they are missing.
    ''' </summary>
    Public Sub PrepVirtual()
        On Error Resume Next
        For Each Folder As String In {GetSelravioCommonDir(), CreateCOMObject.ComLoader.SelravioTemp}
            If Not Directory.Exists(Folder) Then
                Directory.CreateDirectory(Folder)
                SetPermissionsDirectory(Folder)
            End If
        Next
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Asks the licence module for a time licence; False when there is no module or no licence.
    ''' </summary>
    Public Function TimeLicensed() As Boolean
        On Error Resume Next
        TimeLicensed = False
        TimeLicensed = CBool(EasyLicensing.LicenseModule.timelicensed)
        Err.Clear()
    End Function

    ''' <summary>
    ''' Zero-based position of Pattern in Data, where the whole match lies between StartPos and
    ''' EndPos (inclusive; -1 for either means the start or the end of the array). Returns -1 when
    ''' it is not found. FromEnd True returns the last match instead of the first.
    ''' </summary>
    Public Function SearchByteArray(ByVal Data() As Byte, ByVal Pattern() As Byte, Optional ByVal StartPos As Long = -1, Optional ByVal EndPos As Long = -1, Optional ByVal FromEnd As Boolean = False) As Long
        If Data Is Nothing OrElse Pattern Is Nothing OrElse Pattern.Length = 0 Then Return -1
        If StartPos < 0 Then StartPos = 0
        If EndPos < 0 OrElse EndPos > Data.Length - 1 Then EndPos = Data.Length - 1
        Dim LastStart As Long = EndPos - Pattern.Length + 1
        Dim Found As Long = -1
        For Pos As Long = StartPos To LastStart
            Dim Hit As Boolean = True
            For i As Integer = 0 To Pattern.Length - 1
                If Data(CInt(Pos + i)) <> Pattern(i) Then
                    Hit = False
                    Exit For
                End If
            Next
            If Hit Then
                Found = Pos
                If Not FromEnd Then Exit For
            End If
        Next
        Return Found
    End Function

End Module

''' <summary>
''' Facts about the running program.
''' </summary>
Public Module LiceHelper

    ''' <summary>
    ''' File name of the running program's executable, e.g. "Zip.exe".
    ''' </summary>
    Public ReadOnly Property CallingExeName() As String
        Get
            Return Path.GetFileName(Environment.GetCommandLineArgs()(0))
        End Get
    End Property

End Module
