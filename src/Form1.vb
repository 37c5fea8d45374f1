Imports System.IO

''' <summary>
''' メイン画面。共通ファイルとExcelファイルを読み込んでGoenDicに格納し、年忌一覧を作成する
''' </summary>
Public Class Form1
   Inherits Form

   ' テンプレート用の共有辞書。ExcelXMLが読み込んだキーはすべてここに入る
   Public Shared GoenDic As New Dictionary(Of String, String)

   ' 起動時に実行ファイルと同じフォルダの用語変換表を読み込む
   Private Shared 用語変換表 As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "用語変換表.csv"))

   ''' <summary>
   ''' Holds the common workbook path; only the read button uses it, and Excelファイル is the only path
   ''' the list button uses.
   ''' </summary>
   Friend 共通ファイル As New TextBox With {.Location = New Point(100, 12), .Width = 500}
   Friend Excelファイル As New TextBox With {.Location = New Point(100, 42), .Width = 500}
   Friend WithEvents 読込 As New Button With {.Text = "読込", .Location = New Point(100, 72), .AutoSize = True}
   Friend WithEvents 年忌一覧作成 As New Button With {.Text = "年忌一覧作成", .Location = New Point(200, 72), .AutoSize = True}
   ''' <summary>
   ''' Shows GoenDic after each read as one key=value line per entry, in the dictionary's
   ''' enumeration order.
   ''' </summary>
   Friend 一覧 As New TextBox With {.Location = New Point(12, 110), .Size = New Size(588, 280), .Multiline = True, .ScrollBars = ScrollBars.Both, .ReadOnly = True}

   Public Sub New()
      Text = "ExportData"
      ClientSize = New Size(612, 402)
      Controls.Add(New Label With {.Text = "共通ファイル", .Location = New Point(12, 15), .AutoSize = True})
      Controls.Add(New Label With {.Text = "Excelファイル", .Location = New Point(12, 45), .AutoSize = True})
      Controls.AddRange({共通ファイル, Excelファイル, 読込, 年忌一覧作成, 一覧})
   End Sub

   ''' <summary>
   ''' 用語変換表を渡したExcelXMLを作る。fieldNameはインスタンスごとなので、ファイルごとに作る
   ''' </summary>
   Friend Shared Function NewExcelXML() As ExcelXML
      ' Each call builds a separate instance and gives it the same term table text, which is read
      ' once when the class is first used.
      NewExcelXML = New ExcelXML
      NewExcelXML.Load用語変換表(用語変換表)
   End Function

   Private Sub 読込_Click(sender As Object, e As EventArgs) Handles 読込.Click
      ' Clearing first keeps entries from an earlier click out of the list, and the common
      ' workbook is always loaded before the person workbook.
      GoenDic.Clear()
      NewExcelXML().LoadExcelFileCommon(共通ファイル.Text)
      NewExcelXML().LoadExcelFile(Excelファイル.Text)
      一覧.Lines = GoenDic.Select(Function(kv) kv.Key & "=" & kv.Value).ToArray
   End Sub

   ''' <summary>
   ''' Uses only the Excel file path; GoenDic is neither cleared nor redisplayed here.
   ''' </summary>
   Private Sub 年忌一覧作成_Click(sender As Object, e As EventArgs) Handles 年忌一覧作成.Click
      NewExcelXML().LoadUpdateNenkiExcelFile(Excelファイル.Text)
   End Sub

End Class
