Imports System.Windows.Forms

''' <summary>
''' File dialogs that start in the last load folder.
''' </summary>
Public Class Dialogs

    Public Shared Function GetOpenFileDialog(ByVal FileOpenTitle As String, ByVal MultiSelect As Boolean, ByVal Filter As String) As OpenFileDialog
        Dim Dialog As New OpenFileDialog With {.Title = FileOpenTitle, .Multiselect = MultiSelect, .Filter = Filter}
        My.Settings.Reload()
        If My.Settings.LoadFolder <> "" Then Dialog.InitialDirectory = My.Settings.LoadFolder
        Return Dialog
    End Function

End Class
