Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LicensingTests

    Private Const Key59 As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZABCDEFGHIJKLMNOPQRSTUVWXYZ1234567"

    ''' <summary>Runs Drive on the open licence dialog once ShowLicenseDialog has shown it.</summary>
    Private Shared Sub ShowDialogDrivenBy(ByVal Drive As Action(Of LDialog))
        ' A Windows Forms timer ticks only while a message loop runs, which is how Drive gets to
        ' act during the ShowLicenseDialog call.
        Dim Timer As New Timer With {.Interval = 200}
        AddHandler Timer.Tick, Sub()
                                   Dim Dialog As LDialog = Application.OpenForms.OfType(Of LDialog)().FirstOrDefault()
                                   ' Ticks that come before the dialog is found and visible return
                                   ' and wait for the next tick, 200 ms later.
                                   If Dialog Is Nothing OrElse Not Dialog.Visible Then Return
                                   ' Stopping before Drive keeps Drive to one run, even if it lets
                                   ' messages through.
                                   Timer.Stop()
                                   Drive(Dialog)
                               End Sub
        Timer.Start()
        EasyLicensing.ShowLicenseDialog()
        Timer.Dispose()
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal Dialog As LDialog, ByVal Name As String) As T
        ' Searches only the dialog's direct controls; a missing name fails when the result is
        ' used.
        Return CType(Dialog.Controls(Name), T)
    End Function

    <Fact>
    Public Sub LicenceDialogSavesTheTypedKeyAndClosesWithOK()
        SelravioLic.Licensing.LastSavedKey = ""
        Dim Result As DialogResult
        ShowDialogDrivenBy(Sub(Dialog)
                               ' Eleven groups of five and one of four make 59 characters once the
                               ' spaces are gone, which equals Key59.
                               Find(Of TextBox)(Dialog, "TextBox1").Text = "ABCDE FGHIJ KLMNO PQRST UVWXY ZABCD EFGHI JKLMN OPQRS TUVWX YZ123 4567"
                               Find(Of Button)(Dialog, "OK_Button").PerformClick()
                               Result = Dialog.DialogResult
                           End Sub)
        Assert.Equal(DialogResult.OK, Result)
        Assert.Equal(Key59, SelravioLic.Licensing.LastSavedKey)
    End Sub

    <Fact>
    Public Sub LicenceDialogStaysOpenOnBlankInputAndCancels()
        SelravioLic.Licensing.LastSavedKey = ""
        Dim OpenAfterBlank As Boolean
        Dim Result As DialogResult
        ShowDialogDrivenBy(Sub(Dialog)
                               Find(Of TextBox)(Dialog, "TextBox1").Text = "   "
                               Find(Of Button)(Dialog, "OK_Button").PerformClick()
                               ' A blank key must leave the dialog shown with no result.
                               OpenAfterBlank = Dialog.Visible AndAlso Dialog.DialogResult = DialogResult.None
                               Find(Of Button)(Dialog, "Cancel_Button").PerformClick()
                               Result = Dialog.DialogResult
                           End Sub)
        Assert.True(OpenAfterBlank)
        Assert.Equal(DialogResult.Cancel, Result)
        Assert.Equal("", SelravioLic.Licensing.LastSavedKey)
    End Sub

    <Fact>
    Public Sub SaveKeyPassesOnlyCleanedKeysOf59Characters()
        SelravioLic.Licensing.LastSavedKey = ""
        ' 58 and 60 characters are both refused.
        EasyLicensing.save_key(Left(Key59, 58))
        Assert.Equal("", SelravioLic.Licensing.LastSavedKey)
        EasyLicensing.save_key(Key59 & "8")
        Assert.Equal("", SelravioLic.Licensing.LastSavedKey)
        ' 30 + 20 + 9 characters, with spaces and line breaks removed, give Key59.
        EasyLicensing.save_key(" " & Left(Key59, 30) & vbCrLf & Mid(Key59, 31, 20) & vbLf & " " & Mid(Key59, 51) & vbCr)
        Assert.Equal(Key59, SelravioLic.Licensing.LastSavedKey)
    End Sub

    <Fact>
    Public Sub LicenseModuleIsTheStandInThatRefuses()
        Dim Module1 As Object = EasyLicensing.LicenseModule
        Assert.IsType(Of SelravioLic.Licensing)(Module1)
        Assert.IsType(Of SelravioLic.Licensing)(New SelravioLicensing().LicenseModule)
        Assert.Equal(0, CInt(Module1.licenses("Crypter")))
        Assert.False(PlainHelper.TimeLicensed)
    End Sub

    <Fact>
    Public Sub PrepVirtualCreatesTheWorkingFolders()
        PlainHelper.PrepVirtual()
        Assert.True(IO.Directory.Exists(PlainHelper.GetSelravioCommonDir()))
        Assert.True(IO.Directory.Exists(CreateCOMObject.ComLoader.SelravioTemp))
    End Sub

    <Fact>
    Public Sub SearchByteArrayFindsPatternsWithinTheRange()
        Dim Data() As Byte = {1, 2, 3, 1, 2, 3, 4}
        Dim Pattern() As Byte = {2, 3}
        Assert.Equal(1L, PlainHelper.SearchByteArray(Data, Pattern, -1, -1, False))
        ' Pattern {2,3} is at 1 and at 4; FromEnd keeps the last one.
        Assert.Equal(4L, PlainHelper.SearchByteArray(Data, Pattern, -1, -1, True))
        Assert.Equal(4L, PlainHelper.SearchByteArray(Data, Pattern, 2, -1, False))
        ' With EndPos 4, LastStart is 4 - 2 + 1 = 3, so the match at 4 lies outside.
        Assert.Equal(-1L, PlainHelper.SearchByteArray(Data, Pattern, 2, 4, False))
        Assert.Equal(5L, PlainHelper.SearchByteArray(Data, New Byte() {3, 4}, -1, -1, False))
        Assert.Equal(0L, PlainHelper.SearchByteArray(Data, New Byte() {1}, -1, -1, False))
        Assert.Equal(-1L, PlainHelper.SearchByteArray(Data, New Byte() {9}, -1, -1, False))
        Assert.Equal(-1L, PlainHelper.SearchByteArray(Data, New Byte() {}, -1, -1, False))
        ' With a one-byte Data, LastStart is -1 and the loop never runs.
        Assert.Equal(-1L, PlainHelper.SearchByteArray(New Byte() {2}, Pattern, -1, -1, False))
    End Sub

End Class
