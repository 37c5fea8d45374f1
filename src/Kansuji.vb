' Converts numbers to kanji numerals in two ways. Num2Kanji and its helper Num2Kanji4 spell out a
' value with place words, and CnvKanjiNum applies this to each digit run inside a text.
' Num2KanjiNum and Num2KanjiNum2 instead swap each digit character one for one.
Imports Microsoft.VisualBasic

Module Kansuji
    ''' <summary>
    ''' 数値を漢数字に
    ''' </summary>
    ''' <param name="aNum">漢数字にしたい文字列（数字に限る）</param>
    ''' <returns>漢数字になった文字列</returns>
    Function Num2Kanji(ByVal aNum) As String
        Dim NumStr As String
        Dim numPart As String
        Dim i As Long

        Num2Kanji = ""
        If IsNumeric(aNum) = False Then Exit Function

        If aNum = 0 Then
            Num2Kanji = "〇"
        Else
            ' Reversing puts the ones digit first, so each slice of four is one 万 group. For
            ' example, 12345 becomes 54321, with slices 5432 and 1, giving 一万二千三百四十五.
            NumStr = StrReverse(aNum)
            For i = 1 To Len(NumStr) Step 4
                numPart = Mid(NumStr, i, 4)
                ' A group whose value is zero is skipped, so it gets no unit. (i \ 4) + 1 picks
                ' the unit: i=1 gives the trimmed space, i=5 gives 万 and i=9 gives 億.
                If numPart > 0 Then Num2Kanji = Num2Kanji4(numPart) & LTrim(Mid(" 万億兆京", (i \ 4) + 1, 1)) & Num2Kanji
            Next
        End If
    End Function

    ''' <summary>
    ''' 引数（４桁以下）を漢数字に
    ''' </summary>
    ''' <param name="num4">漢数字にしたい文字列（４桁以下）</param>
    ''' <returns>漢数字になった文字列</returns>
    Private Function Num2Kanji4(ByVal num4 As String) As String
        Dim i As Long
        Dim numKey As String
        Dim Onum As String

        Num2Kanji4 = ""
        For i = 1 To Len(num4)
            numKey = Mid(num4, i, 1)
            If numKey <> "0" Then
                ' Because num4 is reversed, i is the place: 1 is ones, 2 is tens, 3 is hundreds
                ' and 4 is thousands. 一 is dropped before 十 and 百 but kept before 千.
                If (numKey = "1" And (i = 2 Or i = 3)) Then
                    Onum = ""
                Else
                    Onum = Mid("一二三四五六七八九", numKey, 1)
                End If
                ' Prepending places higher digits to the left.
                Num2Kanji4 = Onum & LTrim(Mid(" 十百千", i, 1)) & Num2Kanji4
            End If
        Next
    End Function

    ''' <summary>
    ''' 漢数字表示されている数（文字列）を、数に変更
    ''' </summary>
    ''' <param name="Ad">漢数字文字列</param>
    Public Function CnvKanjiNum(ByVal Ad) As String
        Dim lenS As Long
        Dim i As Long
        Dim j As Long
        Dim sWk As Long
        Dim n As Long
        CnvKanjiNum = ""
        If IsNothing(Ad) = True Then Exit Function
        sWk = 1
        lenS = Len(Ad)
        For i = 1 To lenS
            If Mid(Ad, i, 1) Like "#" Then
                ' Copies the text between the previous digit run and this one.
                CnvKanjiNum += Mid(Ad, sWk, i - sWk)
                ' The digit run starting at i is n characters long. Only the run is narrowed, so
                ' Val reads full-width digits, and i moves past all of it.
                n = 1
                Do While Mid(Ad, i + n, 1) Like "#"
                    n += 1
                Loop
                j = Val(StrConv(Mid(Ad, i, n), vbNarrow))
                CnvKanjiNum += (Num2Kanji(j))
                ' Next also steps past the character after the run, but sWk still includes it in
                ' the next copy.
                i += n
                sWk = i
            End If
        Next
        ' Appends the text after the last run, or nothing when the input ends in digits.
        CnvKanjiNum += Mid(Ad, sWk, i - sWk)
    End Function

    ''' <summary>
    ''' 文字列中の数字を漢数字に
    ''' </summary>
    ''' <remarks>'〇一二三四五六七八九に置き換える</remarks>
    Public Function Num2KanjiNum(s As String) As String
        Dim i As Integer
        Dim position As Integer
        Num2KanjiNum = ""
        If IsNothing(s) Then Exit Function

        Num2KanjiNum = s

        For i = 1 To Len(s)
            ' Each match maps by position to a single character, so the length is kept and a
            ' hyphen becomes a full-width dash.
            position = InStr(1, "0123456789-", Mid(s, i, 1), vbTextCompare)
            If position > 0 Then
                Mid(Num2KanjiNum, i, 1) = Mid("〇一二三四五六七八九－", position, 1)
            End If
        Next
    End Function
    ''' <summary>
    ''' 文字列中の数字を漢数字に
    ''' </summary>
    ''' <remarks>'〇一二三四五六七八九に置き換える</remarks>
    Public Function Num2KanjiNum2(s As String) As String
        Dim i As Integer
        Dim position As Integer
        Num2KanjiNum2 = ""
        If IsNothing(s) Then Exit Function

        Num2KanjiNum2 = s

        For i = 1 To Len(s)
            position = InStr(1, "0123456789", Mid(s, i, 1), vbTextCompare)
            If position > 0 Then
                Mid(Num2KanjiNum2, i, 1) = Mid("〇一二三四五六七八九", position, 1)
            End If
        Next
    End Function

End Module
