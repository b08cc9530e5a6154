' Usage: Examples.exe licence
'        Examples.exe pdf input.pdf invoice.xml output.pdf
Module Examples

    Sub Main(ByVal Args() As String)
        If Args.Length > 0 AndAlso Args(0) = "licence" Then
            ' Shows the licence dialog; a key typed there goes to the licence module.
            Licensing.EasyLicensing.ShowLicenseDialog()
            Console.WriteLine("licence module: " & Licensing.EasyLicensing.LicenseModule.GetType().FullName)
        ElseIf Args.Length = 4 AndAlso Args(0) = "pdf" Then
            ' A COM client's part: fill a field, add a ZUGFeRD invoice, write the result.
            Dim Filled As String = IO.Path.GetTempFileName() & ".pdf"
            Dim Doc As New JalroMex.NET.PDF(Args(1))
            Doc.TextField("name") = "Jane Doe"
            Doc.WritePDF2File(Filled)
            Console.WriteLine("ZUGFeRD added: " & New JalroMex.NET.PDF().AddZUGFeRD2PDF(Filled, Args(2), Args(3), 1, "1.0", True))
            For Each Attached As JalroMex.NET.PDF.File_Attachment In New JalroMex.NET.PDF().FileAttachments(Args(3))
                Console.WriteLine("attached: " & Attached.FileName)
            Next
        Else
            Console.WriteLine("Usage: Examples.exe licence | pdf input.pdf invoice.xml output.pdf")
        End If
    End Sub

End Module
