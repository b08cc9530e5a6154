Imports System.Drawing
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' New blank documents and PDF417 barcode images for class PDF.
''' </summary>
Public Class PDFBarcode

    ''' <summary>
    ''' A new PDF with one blank page of X by Y points; 0 for either gives A4.
    ''' </summary>
    Public Function NewDocument(Optional ByVal X As Single = 0, Optional ByVal Y As Single = 0) As IO.MemoryStream
        Dim Output As New IO.MemoryStream
        Dim Doc As New Document(If(X > 0 AndAlso Y > 0, New iTextSharp.text.Rectangle(X, Y), PageSize.A4))
        Dim Writer As PdfWriter = PdfWriter.GetInstance(Doc, Output)
        Writer.CloseStream = False
        Doc.Open()
        Writer.PageEmpty = False
        Doc.Close()
        Output.Position = 0
        Return Output
    End Function

    Public Function NewDocumentBA(Optional ByVal X As Single = 0, Optional ByVal Y As Single = 0) As Byte()
        Return NewDocument(X, Y).ToArray()
    End Function

    ''' <summary>
    ''' The PDF417 barcode of Content as a PNG image; X and Y come back as its width and height in
    ''' pixels. TallRows draws each row three pixels tall, as PDF417 readers expect; False draws
    ''' one pixel a row.
    ''' </summary>
    Public Function BarCodeImage(Optional ByVal Content As String = "Selravio", Optional ByRef X As Single = 0, Optional ByRef Y As Single = 0, Optional ByVal TallRows As Boolean = True) As IO.MemoryStream
        Dim Code As New BarcodePdf417
        Code.SetText(Content)
        Code.PaintCode()
        Dim RowHeight As Integer = If(TallRows, 3, 1)
        Dim BytesPerRow As Integer = (Code.BitColumns + 7) \ 8
        Dim Output As New IO.MemoryStream
        Using Picture As New Bitmap(Code.BitColumns, Code.CodeRows * RowHeight)
            For Row As Integer = 0 To Code.CodeRows - 1
                For Column As Integer = 0 To Code.BitColumns - 1
                    Dim IsBar As Boolean = (Code.OutBits(Row * BytesPerRow + Column \ 8) And (&H80 >> (Column Mod 8))) <> 0
                    For Line As Integer = 0 To RowHeight - 1
                        Picture.SetPixel(Column, Row * RowHeight + Line, If(IsBar, Color.Black, Color.White))
                    Next
                Next
            Next
            X = Picture.Width
            Y = Picture.Height
            Picture.Save(Output, Imaging.ImageFormat.Png)
        End Using
        Output.Position = 0
        Return Output
    End Function

    Public Function BarCodeImageBA(Optional ByVal Content As String = "Selravio", Optional ByRef X As Single = 0, Optional ByRef Y As Single = 0, Optional ByVal TallRows As Boolean = True) As Byte()
        Return BarCodeImage(Content, X, Y, TallRows).ToArray()
    End Function

End Class
