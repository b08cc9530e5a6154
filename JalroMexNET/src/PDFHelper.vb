Imports System.Runtime.CompilerServices
Imports iTextSharp.text.pdf

''' <summary>
''' The platform checks of class PDF, its COM loading and what the PDF library lacks.
''' </summary>
Module PDFHelper

    ''' <summary>
    ''' True when the drive of a Gemalto smart-card token is present.
    ''' </summary>
    Public Function HasGemaltoDrive() As Boolean
        On Error Resume Next
        HasGemaltoDrive = False
        For Each Drive As IO.DriveInfo In IO.DriveInfo.GetDrives()
            If Drive.IsReady AndAlso InStr(LCase(Drive.VolumeLabel), "gemalto") > 0 Then Return True
        Next
        Err.Clear()
    End Function

    ''' <summary>
    ''' 64 or 32: the bitness of the running process.
    ''' </summary>
    Public Function WindowsRunningMode() As Integer
        Return If(Environment.Is64BitProcess, 64, 32)
    End Function

    ''' <summary>
    ''' Creates a COM object through the loader; RegisterFirst registers DllPath first.
    ''' </summary>
    Public Function CreateCOMObject(ByVal ProgId As String, ByVal RegisterFirst As Boolean, ByVal DllPath As String, ByVal ClassName As String) As Object
        Return Global.Licensing.CreateCOMObject.ComLoader.COMObject(ProgId, DllPath, ClassName, RegisterFirst)
    End Function

    ''' <summary>
    ''' True when the catalog's Perms holds usage rights (UR or UR3).
    ''' </summary>
    <Extension()>
    Public Function HasUsageRights(ByVal Reader As PdfReader) As Boolean
        Dim Perms As PdfDictionary = Reader.Catalog.GetAsDict(PdfName.Perms)
        Return Perms IsNot Nothing AndAlso (Perms.Contains(New PdfName("UR")) OrElse Perms.Contains(New PdfName("UR3")))
    End Function

End Module
