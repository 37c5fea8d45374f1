''' <summary>
''' 各ジョブを、Form1と同じく用語変換表を渡した新しいExcelXMLからForm1.GoenDicへ読み込んで確かめる
''' </summary>
Public Class JobTests
   Implements IDisposable

   ''' <summary>
   ''' Each test instance gets its own random temp folder, so workbooks from different tests never
   ''' share paths, and Dispose deletes the folder with everything written into it.
   ''' </summary>
   Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

   Public Sub Dispose() Implements IDisposable.Dispose
      Directory.Delete(dir, True)
   End Sub

   ' 1行目を見出しとして、一枚のシートのワークブックを書く
   Private Function Book(name As String, ParamArray rows As Object()()) As String
      ' Returns the saved path; rows(r) goes to sheet row r + 1, so rows(0) is the header, and a
      ' shorter array leaves its trailing cells blank.
      Book = Path.Combine(dir, name)
      Using wb As New XLWorkbook
         Dim ws = wb.AddWorksheet("Sheet1")
         For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To rows(r).Length - 1
               ws.Cell(r + 1, c + 1).Value = rows(r)(c)
            Next
         Next
         wb.SaveAs(Book)
      End Using
   End Function

   Private Shared Function Column(filePath As String, c As Integer) As String()
      Using wb As New XLWorkbook(filePath)
         Dim ws = wb.Worksheet(1)
         ' Reads rows 2 through the last used row, so the header is skipped; a blank row inside
         ' that range comes back as an empty string, which is how the checks below see the gaps
         ' between groups.
         Return Enumerable.Range(2, ws.LastRowUsed.RowNumber - 1).Select(Function(r) ws.Cell(r, c).GetString).ToArray
      End Using
   End Function

   <Fact>
   Public Sub StartListsBothWorkbooksThroughTheTermTable()
      Using f As New Form1
         ' The form is shown so that PerformClick, which acts only on a visible and enabled
         ' button, actually raises the Click event.
         f.Show()
         f.共通ファイル.Text = Book("common.xlsx",
            {"TERM::出力用名称", "TERM::用語", "SETTING::z_口座記号", "CHUINTYPE::出力用名称", "NENKITYPE::出力用名称"},
            {"寺院名", "光明寺"})
         f.Excelファイル.Text = Book("person.xlsx",
            {"person::享年", "person~Indv_CHUIN::z_ChuinExportName", "person~Indv_NENKI::z_NenkiExportName"},
            {88})
         f.読込.PerformClick()
         Assert.Contains("寺院名=光明寺", f.一覧.Lines)
         ' Checks that the 享年 cell 88 reaches the list in kanji form after passing through the
         ' form's own loading path.
         Assert.Contains("享年_漢数字=八十八", f.一覧.Lines)
      End Using
   End Sub

   <Fact>
   Public Sub CommonWorkbookFillsTermsSettingAndTypes()
      ' GoenDic is shared by every ExcelXML, so each test clears it before loading.
      Form1.GoenDic.Clear()
      Form1.NewExcelXML().LoadExcelFileCommon(Book("common.xlsx",
         {"TERM::出力用名称", "TERM::用語", "SETTING::z_口座記号", "SETTING::z_口座番号",
          "CHUINTYPE::出力用名称", "CHUINTYPE::用語", "NENKITYPE::出力用名称", "NENKITYPE::用語"},
         {"郵便番号", "123-4567", "1234", "1234567", "初七日", "しょなのか", "一周忌", "いっしゅうき"},
         {"電話", "03-1234-5678", "", "", "二七日", "ふたなのか"}))
      Dim dc = Form1.GoenDic
      Assert.Equal("123-4567", dc("郵便番号"))
      ' Expected rules: each digit becomes its kanji, the ASCII hyphen is kept, and the value
      ' splits at the hyphen into _左 and _右.
      Assert.Equal("一二三-四五六七", dc("郵便番号_漢数字"))
      Assert.Equal("123", dc("郵便番号_左"))
      Assert.Equal("4567", dc("郵便番号_右"))
      Assert.Equal("〇三-一二三四-五六七八", dc("電話_漢数字"))
      ' The four-digit 口座記号 fills N1 to N6 right-aligned, with spaces in the two front slots, and
      ' the 口座番号 fills N7 to N13 one digit each.
      Assert.Equal({" ", " ", "1", "2", "3", "4"}, Enumerable.Range(1, 6).Select(Function(i) dc("N" & i)))
      Assert.Equal("1234567", String.Concat(Enumerable.Range(7, 7).Select(Function(i) dc("N" & i))))
      Assert.Equal("ふたなのか", dc("二七日_用語"))
      Assert.Equal("いっしゅうき", dc("一周忌_用語"))
   End Sub

   <Fact>
   Public Sub PersonWorkbookSplitsDatesAndEndsSectionsAtAnEmptyName()
      Form1.GoenDic.Clear()
      ' Row 3 leaves the NENKI name blank, so that section is expected to stop there and the 三回忌
      ' entry in row 4 never reaches GoenDic.
      Form1.NewExcelXML().LoadExcelFile(Book("person.xlsx",
         {"person::和暦_日付", "person::享年", "person::和暦_生_年_数値",
          "person~Indv_CHUIN::z_ChuinExportName", "person~Indv_CHUIN::逮夜", "person~Indv_CHUIN::和暦_日付",
          "person~Indv_NENKI::z_NenkiExportName", "person~Indv_NENKI::和暦_日付"},
         {"令和元年5月1日", 88, 1, "初七日", 1, "令和元年5月7日", "一周忌", "令和2年4月30日"},
         {"", "", "", "二七日", 0, "令和元年5月14日"},
         {"", "", "", "", "", "", "三回忌", "令和3年4月30日"}))
      Dim dc = Form1.GoenDic
      ' Expected split of 令和元年5月1日: era, year 元, month, day, with kanji forms 元年, 五月 and 一日.
      Assert.Equal({"令和", "元", "5", "1", "元年", "五月", "一日"},
                   {dc("和暦_元号"), dc("和暦_年"), dc("和暦_月"), dc("和暦_日"), dc("和暦_漢数字_年"), dc("和暦_漢数字_月"), dc("和暦_漢数字_日")})
      Assert.Equal("八十八", dc("享年_漢数字"))
      Assert.Equal({"元年", "元"}, {dc("和暦_漢数字_生_年"), dc("和暦_生_年")})
      ' A 逮夜 value of 1 gives the word 逮夜 and 0 gives an empty string, each keyed under its own
      ' entry name.
      Assert.Equal({"逮夜", ""}, {dc("初七日_逮夜"), dc("二七日_逮夜")})
      Assert.Equal({"七日", "14"}, {dc("初七日_和暦_漢数字_日"), dc("二七日_和暦_日")})
      Assert.Equal({"2", "四月", "三十日"}, {dc("一周忌_和暦_年"), dc("一周忌_和暦_漢数字_月"), dc("一周忌_和暦_漢数字_日")})
      Assert.False(dc.ContainsKey("三回忌_和暦_日付"))
   End Sub

   <Fact>
   Public Sub AnniversaryListWritesFourSortedListsOnce()
      ' The source file name is the base for the four sorted workbooks, which are expected in the
      ' same folder.
      Dim source = Book("個人リスト~年忌.xlsx",
         {"person::_id", "person::_id_家", "person~Indv_NENKI::_id_NenkiType", "person~Indv_NENKI::年忌_Order",
          "person~Indv_NENKI::和暦_年忌対象年", "person::享年", "person::和暦_没_年_数値", "person::和暦_没_月",
          "person::和暦_没_日", "person::西暦_没_月", "person::西暦_没_日"},
         {1, "A", 3, 3, 5, 80, 1, 4, 10, 5, 28},
         {2, "A", 1, 1, 6, 90, 5, "閏4", 2, 6, 9},
         {3, "B", 3, 3, 5, 70, 2, 12, 1, 1, 20},
         {4, "C", 1, 1, 6, 60, 3, 3, 15, 5, 5})
      Form1.NewExcelXML().LoadUpdateNenkiExcelFile(source)

      Using wb As New XLWorkbook(source)
         Dim ws = wb.Worksheet(1)
         ' Ten derived columns follow the eleven inputs, ending at column 21.
         Assert.Equal(21, ws.LastColumnUsed.ColumnNumber)
         Assert.Equal({"和暦_年忌対象年_漢数字", "享年_漢数字", "和暦_漢数字_没_年", "和暦_漢数字_没_月", "和暦_没_月_閏除", "和暦_漢数字_没_月_閏除", "和暦_没_年"},
                      {12, 13, 15, 16, 18, 19, 21}.Select(Function(c) ws.Cell(1, c).GetString))
         ' Row 3 holds person 2: target year 6 becomes 六, age 90 becomes 九十, death year 5 becomes
         ' 五年, month 閏4 becomes 閏四月 with leap-free forms 4 and 四月, and day 2 becomes 二日.
         Assert.Equal({"六", "九十", "五年", "閏四月", "二日", "4", "四月", "5"},
                      {12, 13, 15, 16, 17, 18, 19, 21}.Select(Function(c) ws.Cell(3, c).GetString))
         Assert.Equal({"元年", "元"}, {ws.Cell(2, 15).GetString, ws.Cell(2, 21).GetString})
      End Using
      ' Family order: the two A rows, then B, then C, with a blank row between families.
      Assert.Equal({"1", "2", "", "3", "", "4"}, Column(Path.Combine(dir, "個人リスト~年忌~家順.xlsx"), 1))
      ' Column 3 is the type: persons 2 and 4 have type 1 and persons 1 and 3 have type 3, again
      ' split by a blank row.
      Assert.Equal({"1", "1", "", "3", "3"}, Column(Path.Combine(dir, "個人リスト~年忌~年忌順.xlsx"), 3))
      Assert.Equal({"3", "", "4", "1", "", "2"}, Column(Path.Combine(dir, "個人リスト~年忌~西暦月別順.xlsx"), 1))
      ' Japanese-calendar month order: person 4 in month 3, then persons 2 (閏4, day 2) and 1
      ' (month 4, day 10) in one group because 閏 is dropped, then person 3 in month 12.
      Assert.Equal({"4", "", "2", "1", "", "3"}, Column(Path.Combine(dir, "個人リスト~年忌~和暦月別順.xlsx"), 1))

      ' A second run on the already extended file must leave it untouched, so an unchanged write
      ' time shows the columns are not appended again.
      Dim written = File.GetLastWriteTimeUtc(source)
      Form1.NewExcelXML().LoadUpdateNenkiExcelFile(source)
      Assert.Equal(written, File.GetLastWriteTimeUtc(source))
   End Sub

End Class
