' Stand-in for the SelravioLic COM licence module, which is not to be had here.
' It always refuses: no key, setting or date makes it report a licence.
Namespace SelravioLic

    <Runtime.InteropServices.ProgId("SelravioLic.Licensing")>
    Public Class Licensing

        ''' <summary>The last key handed to save_key, so a run can see what reached the module.</summary>
        Public Shared Property LastSavedKey As String = ""

        Public Function info() As Integer
            Return 1
        End Function

        Public Sub save_key(ByVal Key As String)
            LastSavedKey = Key
            Console.WriteLine("SelravioLic stand-in: save_key " & Key)
        End Sub

        Public Function licenses(ByVal Product As Object) As Integer
            Return 0
        End Function

        Public Function timelicensed() As Boolean
            Return False
        End Function

    End Class

End Namespace
