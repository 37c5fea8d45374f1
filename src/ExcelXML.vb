' Reads a one-sheet Excel workbook with ClosedXML and turns selected sections of it into key/value
' entries in Form1.GoenDic. The sheet's row 1 holds prefixed headers, and headers are renamed
' through 用語変換表, which Load用語変換表 fills from CSV text before any loading. LoadExcelFile and
' LoadExcelFileCommon copy the header row into fieldName, then call LoopField once per section and
' pass the column cursor xx ByRef through each call. LoadUpdateNenkiExcelFile rewrites the sheet
' instead: it renames headers and appends ten derived columns, then saves four sorted copies with
' blank rows between groups. All of these routines share wb and ws, so each successful open
' replaces the workbook held before.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Imports ClosedXML.Excel

Public Class ExcelXML

   ''' <summary>
   ''' Open workbook. LoadUpdateNenkiExcelFile reopens it from disk before each sorted copy, so
   ''' every copy starts from the same saved data.
   ''' </summary>
   Private wb As XLWorkbook
   Private ws As IXLWorksheet

   ''' <summary>
   ''' Header texts of row 1 in column order, so index i holds the header of column i+1. LoopField
   ''' maps a header name to its one-based column with IndexOf plus one.
   ''' </summary>
   Private fieldName As New ArrayList

   ''' <summary>
   ''' Maps a raw header name to its output name. Add throws on a repeated key and Load用語変換表
   ''' swallows that error, so the first CSV row for a key wins.
   ''' </summary>
   Public 用語変換表 As New Dictionary(Of String, String)

   ''' <summary>
   ''' CSV形式の文字列から用語変換表を読み込む
   ''' </summary>
   Public Sub Load用語変換表(ByVal resource As String)
      ' The CSV text is encoded as UTF-8 bytes so TextFieldParser can read it as a stream.
      Dim strmReader As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(resource))
      Using PARSER As New Microsoft.VisualBasic.FileIO.TextFieldParser(strmReader)
         ' CSVの形式にDelimited(区切り文字形式)をセット
         ' FieldTypeは、Delimited(区切り文字)かFixedWidth(幅が固定)しか選べない
         PARSER.TextFieldType = FileIO.FieldType.Delimited
         'フィールドが文字で区切られているとする
         PARSER.SetDelimiters(New String() {","})

         'フィールドが"で囲まれているか調べる
         PARSER.HasFieldsEnclosedInQuotes = True

         '各フィールドの前後からスペースを削除するか
         PARSER.TrimWhiteSpace = False
         Do Until PARSER.EndOfData
            '一行読み込む
            Dim VALUES() As String = PARSER.ReadFields
            ' Each row needs at least two fields, and extra fields are ignored. A shorter row or a
            ' repeated key raises an error that the empty Catch swallows, so that row is skipped.
            ' For example, a row "a,b,c" adds the pair a→b.
            Try
               用語変換表.Add(VALUES(0), VALUES(1))
            Catch ex As Exception
            End Try
         Loop
      End Using
   End Sub

   ''' <summary>
   ''' エクセルファイルをテーブル構造のようにシンプルに読み込む
   ''' </summary>
   Public Sub LoadExcelFileCommon(ByVal filePath As String)

      'エクセルファイルをオープンする
      Try
         ' If the open fails, a message is shown and the routine returns, and wb and ws keep their
         ' earlier values.
         wb = New XLWorkbook(filePath)
      Catch ex As Exception
         MsgBox("ワークブックを開くことができませんでした。Excelファイルがすでに開いている可能性があります。")
         Exit Sub
      End Try
      'シートは一枚限定
      ws = wb.Worksheets(0)

      'フィールド名の配列に列名を格納する
      Dim lc As Integer = ws.LastColumnUsed.ColumnNumber()

      ' Row 1 is the header row, and its values are appended to fieldName so LoopField can find
      ' section columns by name.
      Dim r As Integer = 1
      For c As Integer = 1 To lc
         fieldName.Add(ws.Cell(r, c).Value)
      Next

      ' Each of the four calls below replaces xx with the start column of its own section, so this
      ' starting value is not read.
      Dim xx As Integer = 1

      ' All sections add to the same dictionary, so a key added by an earlier section can make a
      ' later Add for that key fail.
      LoopField(ExcelXML.FiledName.用語, xx, lc)
      LoopField(ExcelXML.FiledName.設定, xx, lc)
      LoopField(ExcelXML.FiledName.中陰タイプ, xx, lc)
      LoopField(ExcelXML.FiledName.年忌タイプ, xx, lc)

   End Sub

   ''' <summary>
   ''' エクセルファイルをテーブル構造のようにシンプルに読み込む
   ''' </summary>
   Public Sub LoadExcelFile(ByVal filePath As String)

      ' Only this loader checks for an empty path before opening.
      If filePath = "" Then
         MsgBox("Excelファイルパスが指定されていませんでした。")
         Exit Sub
      End If

      'エクセルファイルをオープンする
      Try
         wb = New XLWorkbook(filePath)
      Catch ex As Exception
         MsgBox("ワークブックを開くことができませんでした。Excelファイルがすでに開いている可能性があります。")
         Exit Sub
      End Try
      'シートは一枚限定
      ws = wb.Worksheets(0)

      'フィールド名の配列に列名を格納する
      Dim lc As Integer = ws.LastColumnUsed.ColumnNumber()

      Dim r As Integer = 1
      For c As Integer = 1 To lc
         fieldName.Add(ws.Cell(r, c).Value)
      Next

      ' For 通常, LoopField looks up no header and uses xx as it arrives, so the 通常 section starts
      ' at column 1. The 中陰 and 年忌 calls then overwrite xx with their own start columns.
      Dim xx As Integer = 1

      LoopField(ExcelXML.FiledName.通常, xx, lc)
      LoopField(ExcelXML.FiledName.中陰, xx, lc)
      LoopField(ExcelXML.FiledName.年忌, xx, lc)

   End Sub

   ''' <summary>
   ''' 年忌ファイルを読み込んで列を追加して書き込む
   ''' </summary>
   Public Sub LoadUpdateNenkiExcelFile(ByVal filePath As String)

      'エクセルファイルをオープンする
      Try
         wb = New XLWorkbook(filePath)
      Catch ex As Exception
         MsgBox("ワークブックを開くことができませんでした。Excelファイルがすでに開いている可能性があります。")
         Exit Sub
      End Try
      ' 個人リスト~年忌~家順.xlsx があれば読み込まない
      Dim orderPath As String = My.Computer.FileSystem.GetParentPath(filePath)
      ' The family-order copy is the first output written below. If it already exists, the
      ' workbook is closed and nothing in the folder is rewritten.
      orderPath = My.Computer.FileSystem.CombinePath(orderPath, "個人リスト~年忌~家順.xlsx")
      If My.Computer.FileSystem.FileExists(orderPath) Then
         wb.Dispose()
         Exit Sub
      End If

      'シートは一枚限定
      ws = wb.Worksheets(0)

      'フィールド名の配列に列名を格納する
      Dim lc As Integer = ws.LastColumnUsed.ColumnNumber()

      ' y stays 1 while headers are scanned. The data loop below reuses it as its row counter.
      Dim y As Integer = 1

      Dim xOrder As Integer
      Dim xId As Integer
      Dim xKeyMonth As Integer
      Dim xKeyDay As Integer
      Dim xKeyDayWareki As Integer

      Dim outputName As String
      ' Each header is renamed first and then compared, so the key columns are found by their
      ' output names. A key header that is absent leaves its index at 0.
      For x As Integer = 1 To lc
         outputName = ""
         If 用語変換表.TryGetValue(CStr(ws.Cell(y, x).Value), outputName) Then
            ws.Cell(y, x).Value = outputName
         End If
         If ws.Cell(y, x).Value = "年忌_Order" Then
            xOrder = x
         ElseIf ws.Cell(y, x).Value = "_id_NenkiType" Then
            xId = x
         ElseIf ws.Cell(y, x).Value = "西暦_没_月" Then
            xKeyMonth = x
         ElseIf ws.Cell(y, x).Value = "西暦_没_日" Then
            xKeyDay = x
         ElseIf ws.Cell(y, x).Value = "和暦_没_日" Then
            xKeyDayWareki = x
         End If
      Next
      ' Ten derived columns go right after the last used column, at lc+1 through lc+10. Later
      ' steps find them only by these offsets.
      ws.Cell(1, lc + 1).Value = "和暦_年忌対象年_漢数字"
      ws.Cell(1, lc + 2).Value = "享年_漢数字"
      ws.Cell(1, lc + 3).Value = "没時_満年齢_漢数字"
      ws.Cell(1, lc + 4).Value = "和暦_漢数字_没_年"
      ws.Cell(1, lc + 5).Value = "和暦_漢数字_没_月"
      ws.Cell(1, lc + 6).Value = "和暦_漢数字_没_日"
      ws.Cell(1, lc + 7).Value = "和暦_没_月_閏除"
      ws.Cell(1, lc + 8).Value = "和暦_漢数字_没_月_閏除"
      ws.Cell(1, lc + 9).Value = "和暦_生_年"
      ws.Cell(1, lc + 10).Value = "和暦_没_年"

      ' xKeySort1 is the wareki month with 閏 removed. xKeySort2 is the last appended column, so
      ' every sort range spans column 1 to lc+10.
      Dim xKeySort1 As Integer = lc + 7
      Dim xKeySort2 As Integer = lc + 10

      ' lastRow is read before any blank rows are inserted. It is still valid after each reopen
      ' because the file on disk has no blank rows.
      Dim lastRow As Integer = ws.Column(1).LastCellUsed.Address.RowNumber

      For y = 2 To lastRow
         ' A row whose first cell is empty gets no derived values.
         If ws.Cell(y, 1).Value.ToString = "" Then
         Else
            For x As Integer = 1 To lc
               ' Source columns are recognised by their renamed header in row 1, and each one
               ' fills its appended counterpart in the same row.
               If ws.Cell(1, x).Value = "和暦_年忌対象年" Then
                  ws.Cell(y, lc + 1).Value = Kansuji.CnvKanjiNum(ws.Cell(y, x).Value)
               ElseIf ws.Cell(1, x).Value = "享年" Then
                  ws.Cell(y, lc + 2).Value = Kansuji.CnvKanjiNum(ws.Cell(y, x).Value)
               ElseIf ws.Cell(1, x).Value = "没時_満年齢" Then
                  ws.Cell(y, lc + 3).Value = Kansuji.CnvKanjiNum(ws.Cell(y, x).Value)
               ElseIf ws.Cell(1, x).Value = "和暦_生_年_数値" Then
                  ' Era year 1 is written as 元, so "1" gives 元 and "5" stays 5.
                  ws.Cell(y, lc + 9).Value = If(ws.Cell(y, x).Value = "1", "元", ws.Cell(y, x).Value)
               ElseIf ws.Cell(1, x).Value = "和暦_没_年_数値" Then
                  ' "1" becomes 元年. Any other value, such as "5", is passed to Kansuji.CnvKanjiNum
                  ' as "5年".
                  ws.Cell(y, lc + 4).Value = If(ws.Cell(y, x).Value = "1", "元年", Kansuji.CnvKanjiNum(ws.Cell(y, x).Value & "年"))
                  ws.Cell(y, lc + 10).Value = If(ws.Cell(y, x).Value = "1", "元", ws.Cell(y, x).Value)
               ElseIf ws.Cell(1, x).Value = "和暦_没_月" Then
                  ws.Cell(y, lc + 5).Value = Kansuji.CnvKanjiNum(ws.Cell(y, x).Value & "月")
                  ws.Cell(y, lc + 7).Value = ws.Cell(y, x).Value.ToString.Replace("閏", "")
                  ws.Cell(y, lc + 8).Value = ws.Cell(y, lc + 5).Value.ToString.Replace("閏", "")
               ElseIf ws.Cell(1, x).Value = "和暦_没_日" Then
                  ws.Cell(y, lc + 6).Value = Kansuji.CnvKanjiNum(ws.Cell(y, x).Value & "日")
               End If
            Next
         End If
      Next y

      ' Writes the renamed headers and derived columns back into the source file, so every reopen
      ' below starts from this enriched, unsorted data.
      wb.Save()

      ' The family-order copy keeps the source row order, with a blank row wherever the value in
      ' column 2 changes.
      InsertBlankRow(ws, 2)

      Dim orderFacility As String = My.Computer.FileSystem.GetParentPath(filePath)
      orderFacility = My.Computer.FileSystem.CombinePath(orderFacility, "個人リスト~年忌~家順.xlsx")
      wb.SaveAs(orderFacility)
      wb.Dispose()

      ' Reopening from disk discards the blank rows inserted in memory, which would otherwise be
      ' sorted in with the data.
      wb = New XLWorkbook(filePath)
      ws = wb.Worksheets(0)

      ' Sorts rows 2..lastRow by the 年忌_Order column, and the copy is then grouped by the 年忌 type
      ' id.
      wb.Worksheet(1).Range(2, 1, lastRow, xKeySort2).Sort(xOrder)

      InsertBlankRow(ws, xId)

      Dim orderDate As String = My.Computer.FileSystem.GetParentPath(filePath)
      orderDate = My.Computer.FileSystem.CombinePath(orderDate, "個人リスト~年忌~年忌順.xlsx")
      wb.SaveAs(orderDate)
      wb.Dispose()

      wb = New XLWorkbook(filePath)
      ws = wb.Worksheets(0)

      Dim orderMonthName As IXLRange
      orderMonthName = wb.Worksheet(1).Range(2, 1, lastRow, xKeySort2)
      ' Sorts by Gregorian death month, then day, and groups the rows by month.
      orderMonthName.SortColumns.Add(xKeyMonth)
      orderMonthName.SortColumns.Add(xKeyDay)
      orderMonthName.Sort()

      InsertBlankRow(ws, xKeyMonth)

      Dim orderMonth As String = My.Computer.FileSystem.GetParentPath(filePath)
      orderMonth = My.Computer.FileSystem.CombinePath(orderMonth, "個人リスト~年忌~西暦月別順.xlsx")
      wb.SaveAs(orderMonth)
      wb.Dispose()

      wb = New XLWorkbook(filePath)
      ws = wb.Worksheets(0)

      Dim orderWarekiMonthName As IXLRange
      orderWarekiMonthName = wb.Worksheet(1).Range(2, 1, lastRow, xKeySort2)
      ' Sorts by the leap-free wareki month, then the wareki day, and groups the rows by that
      ' month.
      orderWarekiMonthName.SortColumns.Add(xKeySort1)
      orderWarekiMonthName.SortColumns.Add(xKeyDayWareki)
      orderWarekiMonthName.Sort()

      InsertBlankRow(ws, xKeySort1)

      Dim orderWarekiMonth As String = My.Computer.FileSystem.GetParentPath(filePath)
      orderWarekiMonth = My.Computer.FileSystem.CombinePath(orderWarekiMonth, "個人リスト~年忌~和暦月別順.xlsx")
      wb.SaveAs(orderWarekiMonth)
      wb.Dispose()

   End Sub

   Public Function Set年月日(ByVal s As String, ByVal addS As String) As String
      ' Returns s followed by addS, or "" when s is empty, so an empty conversion yields no stray
      ' 年, 月 or 日. For example, "12" with "月" gives "12月".
      Set年月日 = ""
      If s <> "" Then
         Set年月日 = s & addS
      End If
   End Function

   ''' <summary>
   ''' Splits a wareki date string into era, year, month and day, and leaves the ByRef outputs
   ''' untouched when the input is empty. For example, "令和5年4月2日" gives era 令和, year 5, month 4 and
   ''' day 2. Each Mid starts at the previous marker and includes it, for instance "年4", and the
   ''' regex then removes the marker. The string must contain 年, and a day is read only if 月
   ''' precedes it.
   ''' </summary>
   Public Sub SetWarekiVal(ByVal wareki As String, ByRef era As String, ByRef nen As String, ByRef tuki As String, ByRef hi As String)
      If wareki <> "" Then
         '2024年月4月2日
         Dim np As Integer = wareki.IndexOf("年")
         Dim tp As Integer = wareki.IndexOf("月")
         Dim hp As Integer = wareki.IndexOf("日")

         nen = Left(wareki, np)
         nen = Regex.Replace(nen, "[^0-9]", "")
         '元年の対応
         If wareki.IndexOf("元年") >= 0 Then
            nen = "元"
         End If

         ' The era is taken before year 1 is turned into 元, because "1年" must still match the
         ' text. For 元年 input, nen is already 元, so "元年" is searched instead.
         era = Left(wareki, wareki.IndexOf(nen & "年"))
         If nen = "1" Then
            nen = "元"
         End If
         If tp <> -1 Then
            tuki = Mid(wareki, np + 1, tp - np)
            ' 閏 is kept in the month so a leap month stays marked, for example "閏4".
            tuki = Regex.Replace(tuki, "[^閏0-9]", "")
         End If
         If hp <> -1 Then
            hi = Mid(wareki, tp + 1, hp - tp)
            hi = Regex.Replace(hi, "[^0-9]", "")
         End If
      End If
   End Sub

   ''' <summary>
   ''' Selects a section for LoopField. 通常 covers the columns that have none of the section
   ''' prefixes.
   ''' </summary>
   Public Enum FiledName
      通常
      用語
      設定
      中陰タイプ
      中陰
      年忌タイプ
      年忌
   End Enum

   ''' <summary>
   ''' Finds the section's start column and reads each data row from there. A key cell in the row
   ''' supplies the entry prefix, then the walk moves right until a header outside the section
   ''' appears. Each renamed column adds an entry keyed by the prefix plus its output name, together
   ''' with derived kanji and date entries.
   ''' </summary>
   Public Sub LoopField(ByVal tgField As FiledName, ByRef xx As Integer, ByVal lastColumn As Integer)

      Dim restSection As Boolean = False

      If tgField = FiledName.用語 Then
         ' IndexOf is zero-based, so adding 1 gives the one-based column. For example, a header at
         ' index 4 gives column 5.
         xx = fieldName.IndexOf("TERM::出力用名称") + 1
      ElseIf tgField = FiledName.設定 Then
         xx = fieldName.IndexOf("SETTING::z_口座記号") + 1
      ElseIf tgField = FiledName.中陰タイプ Then
         xx = fieldName.IndexOf("CHUINTYPE::出力用名称") + 1
      ElseIf tgField = FiledName.中陰 Then
         xx = fieldName.IndexOf("person~Indv_CHUIN::z_ChuinExportName") + 1
      ElseIf tgField = FiledName.年忌タイプ Then
         xx = fieldName.IndexOf("NENKITYPE::出力用名称") + 1
      ElseIf tgField = FiledName.年忌 Then
         xx = fieldName.IndexOf("person~Indv_NENKI::z_NenkiExportName") + 1
      End If

      ' Zero-based index of the section's first column. For 通常 this is the incoming xx - 1.
      Dim firstColumn As Integer = xx - 1

      ' A section whose first column has no used cell adds no entries.
      If IsNothing(ws.Column(firstColumn + 1).LastCellUsed) Then
         'データがひとつも存在しないカラムの場合の対応
      Else
         Dim lastRow As Integer = ws.Column(firstColumn + 1).LastCellUsed.Address.RowNumber
         Select Case tgField
            ' 通常 and 設定 hold a single record, so only row 2 is read. Other sections read down to
            ' the key column's last used cell, and a key column with only a header still reads row
            ' 2.
            Case FiledName.通常, FiledName.設定
               lastRow = 2
            Case Else
               If lastRow = 1 Then
                  lastRow = 2
               End If
         End Select
         For y As Integer = 2 To lastRow

            Dim changeField As String = ""

            ' The cursor returns to the section start for every row.
            xx = firstColumn + 1
            Dim headerName As String = fieldName(xx - 1).ToString
            ' The key cell becomes the entry prefix: "A" gives "A_", and an empty cell gives
            ' "空白_". In the person sections, an empty key stops reading all remaining rows. Other
            ' sections, such as 設定 and 通常, start with no prefix.
            If headerName = "TERM::出力用名称" OrElse
               headerName = "CHUINTYPE::出力用名称" OrElse
               headerName = "NENKITYPE::出力用名称" OrElse
               headerName = "person~Indv_CHUIN::z_ChuinExportName" OrElse
               headerName = "person~Indv_NENKI::z_NenkiExportName" Then
               changeField = ws.Cell(y, xx).Value
               If changeField = "" AndAlso
                  (headerName = "person~Indv_CHUIN::z_ChuinExportName" OrElse
                   headerName = "person~Indv_NENKI::z_NenkiExportName") Then
                  Exit For
               ElseIf changeField = "" Then
                  changeField = "空白_"
               Else
                  changeField = changeField & "_"
               End If
            End If

            For xx = xx To lastColumn

               headerName = fieldName(xx - 1).ToString

               ' This case is true when the column belongs to another section, and it ends this
               ' row's walk. For 通常 that means any prefixed column, and for the others any column
               ' without their own prefix. 年忌 has no case, so its walk runs to lastColumn.
               Select Case True
                  Case tgField = ExcelXML.FiledName.設定 AndAlso
                        Not headerName.StartsWith("SETTING::"),
                       tgField = ExcelXML.FiledName.用語 AndAlso
                        Not headerName.StartsWith("TERM::"),
                       tgField = ExcelXML.FiledName.中陰タイプ AndAlso
                        Not headerName.StartsWith("CHUINTYPE::"),
                       tgField = ExcelXML.FiledName.中陰 AndAlso
                        Not headerName.StartsWith("person~Indv_CHUIN::"),
                       tgField = ExcelXML.FiledName.年忌タイプ AndAlso
                        Not headerName.StartsWith("NENKITYPE::"),
                       tgField = ExcelXML.FiledName.通常 AndAlso
                        (headerName.StartsWith("SETTING::") OrElse
                         headerName.StartsWith("TERM::") OrElse
                         headerName.StartsWith("CHUINTYPE::") OrElse
                         headerName.StartsWith("person~Indv_CHUIN::") OrElse
                         headerName.StartsWith("NENKITYPE::"))
                     restSection = True
                     Exit For
                  Case Else
                     ' The 出力用名称 key columns supply the prefix only and are not stored as data.
                     If headerName <> "TERM::出力用名称" AndAlso
                        headerName <> "CHUINTYPE::出力用名称" AndAlso
                        headerName <> "NENKITYPE::出力用名称" Then
                        Dim dc As Dictionary(Of String, String) = Form1.GoenDic
                        Dim outputName As String = ""
                        Dim val As String = ws.Cell(y, xx).Value
                        ' Only headers listed in 用語変換表 are stored. Otherwise outputName stays "",
                        ' and none of the derived branches below match either.
                        If 用語変換表.TryGetValue(fieldName(xx - 1).ToString, outputName) Then
                           Try
                              ' In the TERM section, the prefix without its trailing "_" becomes
                              ' the key, so "郵便番号_" stores the value under 郵便番号. Some terms also
                              ' get extra derived keys.
                              If outputName = "TERM用語" Then
                                 '会員種別の場合の対応で両方もつ
                                 Dim ff As String = Left(changeField, Len(changeField) - 1)
                                 dc.Add(ff, val)
                                 If ff = "郵便番号" Then
                                    dc.Add("郵便番号_漢数字", Kansuji.Num2KanjiNum2(val))
                                    ' With a limit of 2, "123-4567" splits into "123" and "4567".
                                    Dim sp As String() = Split(val, "-", 2)
                                    dc.Add("郵便番号_左", sp(0))
                                    If Not IsNothing(sp(1)) Then
                                       dc.Add("郵便番号_右", sp(1))
                                    End If
                                 ElseIf ff = "住所1" Then
                                    dc.Add("住所1_漢数字", Kansuji.Num2KanjiNum2(val))
                                 ElseIf ff = "住所2" Then
                                    dc.Add("住所2_漢数字", Kansuji.Num2KanjiNum2(val))
                                 ElseIf ff = "電話" Then
                                    dc.Add("電話_漢数字", Kansuji.Num2KanjiNum2(val))
                                 ElseIf ff = "携帯電話" Then
                                    dc.Add("携帯電話_漢数字", Kansuji.Num2KanjiNum2(val))
                                 ElseIf ff = "FAX" Then
                                    dc.Add("FAX_漢数字", Kansuji.Num2KanjiNum2(val))
                                 End If
                              Else
                                 If outputName <> "逮夜" Then
                                    dc.Add(changeField & outputName, val)
                                 Else
                                    ' Stores the text 逮夜 when the flag value is "1", and an empty
                                    ' string otherwise.
                                    dc.Add(changeField & outputName, If(val = "1", "逮夜", ""))
                                 End If
                              End If
                           Catch ex As Exception
                           End Try
                        End If

                        ' For example, "令和5年4月2日" stores 令和, 5, 4 and 2, then passes "5年", "4月"
                        ' and "2日" to Kansuji.CnvKanjiNum. An empty part stays empty with no
                        ' suffix. A failed Add stops the remaining Adds in this block.
                        If outputName = "和暦_日付" Then
                           Dim era, nen, tuki, hi As String
                           era = ""
                           nen = ""
                           tuki = ""
                           hi = ""
                           SetWarekiVal(val, era, nen, tuki, hi)
                           Try
                              dc.Add(changeField & "和暦_元号", era)
                              dc.Add(changeField & "和暦_年", nen)
                              dc.Add(changeField & "和暦_月", tuki)
                              dc.Add(changeField & "和暦_日", hi)
                              nen = nen & If(nen = "", "", "年")
                              tuki = tuki & If(tuki = "", "", "月")
                              hi = hi & If(hi = "", "", "日")
                              dc.Add(changeField & "和暦_漢数字_年", Kansuji.CnvKanjiNum(nen))
                              dc.Add(changeField & "和暦_漢数字_月", Kansuji.CnvKanjiNum(tuki))
                              dc.Add(changeField & "和暦_漢数字_日", Kansuji.CnvKanjiNum(hi))
                           Catch ex As Exception
                           End Try
                        ElseIf outputName = "享年" Then
                           dc.Add(changeField & "享年_漢数字", Kansuji.CnvKanjiNum(val))
                        ElseIf outputName = "没時_満年齢" Then
                           dc.Add(changeField & "没時_満年齢_漢数字", Kansuji.CnvKanjiNum(val))
                        ElseIf outputName = "和暦_生_年_数値" Then
                           ' Birth year 1 becomes 元年. Any other year is converted and gets 年
                           ' unless the conversion is empty.
                           dc.Add(changeField & "和暦_漢数字_生_年", If(val = "1", "元年", Set年月日(Kansuji.CnvKanjiNum(val), "年")))
                           dc.Add(changeField & "和暦_生_年", If(val = "1", "元", val))
                        ElseIf outputName = "和暦_生_月" Then
                           dc.Add(changeField & "和暦_漢数字_生_月", Set年月日(Kansuji.CnvKanjiNum(val), "月"))
                        ElseIf outputName = "和暦_生_日" Then
                           dc.Add(changeField & "和暦_漢数字_生_日", Set年月日(Kansuji.CnvKanjiNum(val), "日"))
                        ElseIf outputName = "和暦_没_年_数値" Then
                           dc.Add(changeField & "和暦_漢数字_没_年", If(val = "1", "元年", Set年月日(Kansuji.CnvKanjiNum(val), "年")))
                           dc.Add(changeField & "和暦_没_年", If(val = "1", "元", val))
                        ElseIf outputName = "和暦_没_月" Then
                           dc.Add(changeField & "和暦_漢数字_没_月", Set年月日(Kansuji.CnvKanjiNum(val), "月"))
                        ElseIf outputName = "和暦_没_日" Then
                           dc.Add(changeField & "和暦_漢数字_没_日", Set年月日(Kansuji.CnvKanjiNum(val), "日"))
                        ElseIf outputName = "口座記号" Then
                           ' Pads the value on the left to six characters and stores one character
                           ' per key, N1 to N6. For example, "123" becomes "   123", so N1–N3 are
                           ' spaces and N4–N6 are 1, 2 and 3. Only the last six characters of a
                           ' longer value are kept.
                           Dim s As String = Right("      " & val, 6)
                           dc.Add("N1", Mid(s, 1, 1))
                           dc.Add("N2", Mid(s, 2, 1))
                           dc.Add("N3", Mid(s, 3, 1))
                           dc.Add("N4", Mid(s, 4, 1))
                           dc.Add("N5", Mid(s, 5, 1))
                           dc.Add("N6", Mid(s, 6, 1))
                        ElseIf outputName = "口座番号" Then
                           ' Works the same way with seven characters, stored in N7 to N13.
                           Dim s As String = Right("       " & val, 7)
                           dc.Add("N7", Mid(s, 1, 1))
                           dc.Add("N8", Mid(s, 2, 1))
                           dc.Add("N9", Mid(s, 3, 1))
                           dc.Add("N10", Mid(s, 4, 1))
                           dc.Add("N11", Mid(s, 5, 1))
                           dc.Add("N12", Mid(s, 6, 1))
                           dc.Add("N13", Mid(s, 7, 1))
                        End If
                        ' Clears only the local reference.
                        dc = Nothing
                     End If
               End Select

            Next

            If y = lastRow Then
               If restSection = True Then
                  Exit For
               End If
            End If

         Next

      End If

   End Sub

   ''' <summary>
   ''' Inserts one empty row wherever the value in Column基準 differs from the row above. It starts
   ''' comparing at row 3 against row 2's value and stops at the first empty cell in that column.
   ''' After an insert, the changed row has moved down by one, so x + 2 lands on the row after it.
   ''' For example, A,A,B,B,C in rows 2–6 becomes A,A,blank,B,B,blank,C.
   ''' </summary>
   Public Sub InsertBlankRow(ByRef ws As IXLWorksheet, ByVal Column基準 As Integer)
      Dim ss As String = ws.Cell(2, Column基準).Value
      Dim x As Integer = 3
      'データの存在する最終行まで処理
      Do While ws.Cell(x, Column基準).Value.ToString <> ""
         Dim s As String = ws.Cell(x, Column基準).Value
         If ss <> s Then
            ws.Row(x).InsertRowsAbove(1)
            x = x + 2
            ss = s
         Else
            x = x + 1
         End If
      Loop
   End Sub

End Class
