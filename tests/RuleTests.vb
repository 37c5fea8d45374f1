''' <summary>
''' 漢数字、和暦の分割、用語変換表の読み込みの規則
''' </summary>
Public Class RuleTests

   <Fact>
   Public Sub Num2KanjiWritesZeroOnesAndEmptyGroups()
      Assert.Equal("〇", Kansuji.Num2Kanji(0))
      ' Hundreds and tens of one drop the leading 一 but thousands keep it, and an all-zero group
      ' below 億 adds nothing.
      Assert.Equal("百十一", Kansuji.Num2Kanji(111))
      Assert.Equal("一千百十一", Kansuji.Num2Kanji(1111))
      Assert.Equal("一億", Kansuji.Num2Kanji(100000000))
   End Sub

   <Fact>
   Public Sub CnvKanjiNumTurnsDigitRunsInText()
      Assert.Equal("令和六年十二月", Kansuji.CnvKanjiNum("令和6年12月"))
      Assert.Equal("令和六年十二月", Kansuji.CnvKanjiNum("令和６年１２月"))
      ' A leading zero is dropped, and a period is kept between two separately converted digit
      ' runs.
      Assert.Equal("九日", Kansuji.CnvKanjiNum("09日"))
      Assert.Equal("一.五", Kansuji.CnvKanjiNum("1.5"))
      Assert.Equal("ガ十二年", Kansuji.CnvKanjiNum("ガ12年"))
   End Sub

   <Fact>
   Public Sub Num2KanjiNumWidensTheHyphenAndNum2KanjiNum2KeepsIt()
      ' Num2KanjiNum turns the ASCII hyphen into the full-width －, while Num2KanjiNum2 keeps it
      ' unchanged.
      Assert.Equal("〇三－一二三四", Kansuji.Num2KanjiNum("03-1234"))
      Assert.Equal("〇三-一二三四", Kansuji.Num2KanjiNum2("03-1234"))
   End Sub

   <Fact>
   Public Sub SetWarekiValSplitsFirstYearAndLeapMonth()
      Dim era = "", nen = "", tuki = "", hi = ""
      ' One instance serves both calls, and the ByRef outputs are overwritten by the second call.
      Dim xml As New ExcelXML
      xml.SetWarekiVal("令和元年5月1日", era, nen, tuki, hi)
      Assert.Equal({"令和", "元", "5", "1"}, {era, nen, tuki, hi})
      ' Year 1 also becomes 元, and 閏 stays attached to the month.
      xml.SetWarekiVal("平成1年閏4月12日", era, nen, tuki, hi)
      Assert.Equal({"平成", "元", "閏4", "12"}, {era, nen, tuki, hi})
   End Sub

   <Fact>
   Public Sub Load用語変換表KeepsQuotedCommasAndTheFirstOfARepeatedHeader()
      Dim xml As New ExcelXML
      ' The quoted first field keeps its comma, and the second row headed h is ignored in favour
      ' of the first.
      xml.Load用語変換表("""a,b"",x" & vbLf & "h,first" & vbLf & "h,second")
      Assert.Equal("x", xml.用語変換表("a,b"))
      Assert.Equal("first", xml.用語変換表("h"))
   End Sub

End Class
