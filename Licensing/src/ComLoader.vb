Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace CreateCOMObject

    ''' <summary>
    ''' Registers COM DLLs and creates their objects. The registration steps are Windows calls; where
    ''' they are missing they raise, and the callers' On Error Resume Next goes on. Objects are made by
    ''' CreateObject with their ProgId.
    ''' </summary>
    Public Class ComLoader

        <DllImport("oleaut32.dll", EntryPoint:="OaEnablePerUserTLibRegistration")>
        Private Shared Sub NativeOaEnablePerUserTLibRegistration()
        End Sub

        <DllImport("advapi32.dll")>
        Private Shared Function RegOverridePredefKey(ByVal hKey As IntPtr, ByVal hNewHKey As IntPtr) As Integer
        End Function

        Private Shared ReadOnly HKEY_CLASSES_ROOT As New IntPtr(&H80000000)

        ''' <summary>
        ''' The Selravio folder under the temp folder.
        ''' </summary>
        Public Shared ReadOnly Property SelravioTemp() As String
            Get
                Return Path.Combine(Path.GetTempPath(), "Selravio")
            End Get
        End Property

        ''' <summary>
        ''' Lets type libraries register per user.
        ''' </summary>
        Public Shared Sub OaEnablePerUserTLibRegistration()
            NativeOaEnablePerUserTLibRegistration()
        End Sub

        ''' <summary>
        ''' Maps HKEY_CLASSES_ROOT to the user's classes, so registration needs no administrator.
        ''' </summary>
        Public Shared Sub MapHCR()
            Dim UserClasses As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Classes")
            RegOverridePredefKey(HKEY_CLASSES_ROOT, UserClasses.Handle.DangerousGetHandle())
        End Sub

        ''' <summary>
        ''' Ends the mapping of MapHCR.
        ''' </summary>
        Public Shared Sub clearMapHCR()
            RegOverridePredefKey(HKEY_CLASSES_ROOT, IntPtr.Zero)
        End Sub

        ''' <summary>
        ''' Registers the COM DLL at DllPath silently with regsvr32.
        ''' </summary>
        Public Shared Sub DllRegister(ByVal DllPath As String)
            Process.Start("regsvr32.exe", "/s """ & DllPath & """").WaitForExit()
        End Sub

        ''' <summary>
        ''' Creates ProgId's object, first registering DllPath when RegisterFirst is True; Nothing
        ''' when it cannot be made.
        ''' </summary>
        Public Shared Function COMObject(ByVal ProgId As String, ByVal DllPath As String, ByVal ClassName As String, Optional ByVal RegisterFirst As Boolean = True) As Object
            On Error Resume Next
            If RegisterFirst Then DllRegister(DllPath)
            Err.Clear()
            COMObject = CreateObject(ProgId)
            Err.Clear()
        End Function

        ''' <summary>
        ''' Registers DllPath whatever the state, then creates ProgId's object.
        ''' </summary>
        Public Shared Function ForcedFileObject(ByVal ProgId As String, ByVal DllPath As String, ByVal ClassName As String) As Object
            Return COMObject(ProgId, DllPath, ClassName, True)
        End Function

    End Class

End Namespace
