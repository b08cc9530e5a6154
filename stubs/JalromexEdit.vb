' Stand-in for the "jalromex.edit" COM object, which is not to be had here. It does the
' text-to-PDF work itself with iTextSharp.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace jalromex

    <Runtime.InteropServices.ProgId("jalromex.edit")>
    Public Class edit
        Inherits PdfPageEventHelper

        ''' <summary>A PDF whose first page is laid under the text; empty for none.</summary>
        Public Property Ascii2PDFLetterhead As String = ""
        ''' <summary>True lays the letterhead under the first page only.</summary>
        Public Property Ascii2PDFLetterheadOnlyFirstPage As Boolean = False

        Private Letterhead As PdfImportedPage

        ''' <summary>
        ''' Writes the text to OutputFile, one paragraph a line, in the font (Courier when empty or
        ''' unknown), size (10 when 0) and line distance (1.2 times the size when 0).
        ''' </summary>
        Public Function Ascii2PDF(ByVal Text As String, ByVal OutputFile As String, ByVal FontName As String, ByVal FontSize As Double, ByVal LineDistance As Double) As Boolean
            If OutputFile = "" Then Return False
            If FontSize <= 0 Then FontSize = 10
            If LineDistance <= 0 Then LineDistance = FontSize * 1.2
            Dim TextFont As Font = FontFactory.GetFont(If(FontName = "", FontFactory.COURIER, FontName), CSng(FontSize))
            If TextFont.BaseFont Is Nothing Then TextFont = FontFactory.GetFont(FontFactory.COURIER, CSng(FontSize))
            Using Output As New IO.FileStream(OutputFile, IO.FileMode.Create)
                Dim Doc As New Document(PageSize.A4)
                Dim Writer As PdfWriter = PdfWriter.GetInstance(Doc, Output)
                If Ascii2PDFLetterhead <> "" Then
                    Letterhead = Writer.GetImportedPage(New PdfReader(Ascii2PDFLetterhead), 1)
                    Writer.PageEvent = Me
                End If
                Doc.Open()
                For Each Line As String In Split(Replace(Text, vbCrLf, vbLf), vbLf)
                    Doc.Add(New Paragraph(CSng(LineDistance), If(Line = "", " ", Line), TextFont))
                Next
                Doc.Close()
            End Using
            Return IO.File.Exists(OutputFile)
        End Function

        Public Overrides Sub OnEndPage(ByVal Writer As PdfWriter, ByVal Doc As Document)
            If Ascii2PDFLetterheadOnlyFirstPage AndAlso Writer.PageNumber > 1 Then Return
            Writer.DirectContentUnder.AddTemplate(Letterhead, 0, 0)
        End Sub

    End Class

End Namespace
