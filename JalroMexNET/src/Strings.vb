Imports System.Text.RegularExpressions

Module StringModule
    ''' <summary>
    ''' Holds the worker that does the deduplication. The module's public RemoveDuplicatesOfCSR
    ''' wraps it with a one-entry cache and a re-entry flag.
    ''' </summary>
    Private Class StringClass

        ''' <summary>
        ''' TextInfo.ToTitleCase of the current culture raises the first letter of each word and
        ''' lowers the rest. It leaves words written entirely in capitals as they are. Any error is
        ''' swallowed, and the function then returns Nothing.
        ''' </summary>
        Friend Shared Function CapitalizeWords(Inputstr As String) As String
            On Error Resume Next

            CapitalizeWords = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(Inputstr)
            Err.Clear()
        End Function

        Friend Shared Sub RemoveDuplicatesOfCSR(ByRef CommaSeperatedList As String)
            On Error Resume Next

            Dim tmpresult As String = CommaSeperatedList
            Dim ArrayOfStrings() As String = New String() {}
            Dim i As Integer = 0
            Dim sBuffer As String = ""

            If InStr(CommaSeperatedList, ",") > 0 Then

                tmpresult = Trim(tmpresult)
                tmpresult = Trim(Replace(tmpresult, vbLf, ""))
                tmpresult = Trim(Replace(tmpresult, vbCr, ""))
                ArrayOfStrings = Split(tmpresult, ",")

                ' The Collection acts as an ordered set. Its keys give the duplicate test, and its
                ' 1-based index order keeps first appearance, which the rebuild loop below walks.
                Dim HashSetOfStrings As New Collection()
                For i = 0 To ArrayOfStrings.Length - 1
                    If HashSetOfStrings.Contains(LCase(Trim(ArrayOfStrings(i)))) = False Then
                        HashSetOfStrings.Add(ArrayOfStrings(i), LCase(Trim(ArrayOfStrings(i))))
                    End If
                Next

                Array.Resize(ArrayOfStrings, 0)
                If HashSetOfStrings.Count > 0 Then
                    For i = 1 To HashSetOfStrings.Count
                        If sBuffer = "" Then
                            sBuffer = HashSetOfStrings(i)
                        Else
                            sBuffer = sBuffer + "," + HashSetOfStrings(i)
                        End If
                    Next
                End If
                HashSetOfStrings.Clear()
                HashSetOfStrings = Nothing
            End If

            ' Input without a comma, or a run that built nothing, leaves the caller's string
            ' untouched.
            If sBuffer <> "" Then CommaSeperatedList = sBuffer

            Err.Clear()
        End Sub

    End Class


    ''' <summary>
    ''' A one-entry cache of the last list that actually changed and its result. A repeated call
    ''' with the same text gets the stored output without running the worker again.
    ''' </summary>
    Private RemoveDuplicatesOfCSR_Last_Input As String = ""
    Private RemoveDuplicatesOfCSR_Last_Output As String = ""
    ''' <summary>
    ''' Set while the worker runs. A call made while it is set returns without touching the list.
    ''' </summary>
    Private RemoveDuplicatesOfCSR_lock As Boolean
    Public Sub RemoveDuplicatesOfCSR(ByRef CommaSeperatedList As String)
        On Error Resume Next
        If RemoveDuplicatesOfCSR_lock = False And CommaSeperatedList <> "" Then
            If InStr(CommaSeperatedList, ",") > 0 Then
                RemoveDuplicatesOfCSR_lock = True
                ' Only lists whose result differed from the input are stored below. A list that
                ' already has no duplicates therefore passes through the worker on every call.
                If RemoveDuplicatesOfCSR_Last_Input = CommaSeperatedList And RemoveDuplicatesOfCSR_Last_Output <> "" Then
                    CommaSeperatedList = RemoveDuplicatesOfCSR_Last_Output
                Else
                    Dim tmpcsr As String = CommaSeperatedList
                    StringClass.RemoveDuplicatesOfCSR(CommaSeperatedList)
                    If CommaSeperatedList <> tmpcsr Then
                        RemoveDuplicatesOfCSR_Last_Input = tmpcsr
                        RemoveDuplicatesOfCSR_Last_Output = CommaSeperatedList
                    End If
                End If
                RemoveDuplicatesOfCSR_lock = False
            End If
        End If
    End Sub
    Public Function SortRecipientListIntoArray(rList As String) As String()
        On Error Resume Next
        Dim ArrayOfRecipientEmails As String() = New String() {}
        Dim i As Integer = 0
        Dim eMail As String = ""
        Dim domain As String = ""
        Dim SortedList As String() = New String() {}
        Dim c As Integer = 0

        Dim collAllRecipients As New Collection, ii As Integer = 0
        If rList.Length > 0 Then
            If InStr(rList, ",") > 0 Then
                ArrayOfRecipientEmails = Split(rList, ",")
                If ArrayOfRecipientEmails.Length > 0 Then
                    For i = 0 To ArrayOfRecipientEmails.Length - 1
                        ' The domain is the text after the first @ (up to any second @). Its
                        ' trimmed lowercase form is the grouping key, while the addresses
                        ' themselves are stored untrimmed.
                        ' An entry without an @ has no domain and is grouped under the empty key.
                        domain = ""
                        domain = Split(ArrayOfRecipientEmails(i), "@")(1)
                        If collAllRecipients.Contains(LCase(Trim(domain))) = False Then
                            ' The Collection maps each domain key to the index of that domain's
                            ' slot in SortedList. Later addresses with the same key are appended
                            ' to that slot.
                            collAllRecipients.Add(c, LCase(Trim(domain)))
                            Array.Resize(SortedList, c + 1)
                            SortedList(c) = ArrayOfRecipientEmails(i)
                            c = c + 1
                        Else
                            ii = collAllRecipients(LCase(Trim(domain)))
                            SortedList(ii) = SortedList(ii) & "," & ArrayOfRecipientEmails(i)
                        End If
                    Next
                Else
                    Array.Resize(SortedList, 1)
                    SortedList(0) = rList
                End If
            Else
                Array.Resize(SortedList, 1)
                SortedList(0) = rList
            End If
        End If

        SortRecipientListIntoArray = SortedList
        Err.Clear()
    End Function

End Module

''' <summary>
''' RegularExpressions
''' https://dotnetperls.com/regex-vbnet
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Module ReguEx
    ''' <summary>
    ''' Matches case-insensitively. An invalid pattern makes Regex.Matches fail, which leaves
    ''' matchResults as Nothing, so the property returns False. True requires at least one match and
    ''' no pending error.
    ''' </summary>
    Public ReadOnly Property PatternExist(ByVal Pattern As String, ByVal InputText As String) As Boolean
        Get
            On Error Resume Next
            Dim matchResults As MatchCollection = Nothing
            PatternExist = False
            Err.Clear()

            matchResults = Regex.Matches(InputText, Pattern, RegexOptions.IgnoreCase)
            If matchResults Is Nothing Then Exit Property

            If matchResults.Count > 0 Then
                If Err.Number = 0 Then PatternExist = True
            End If
        End Get
    End Property

End Module
