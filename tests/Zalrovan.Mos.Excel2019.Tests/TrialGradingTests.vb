Imports System.IO
Imports ClosedXML.Excel
Imports OfficeOpenXml
Imports OfficeOpenXml.Drawing.Chart

''' <summary>
''' 体験版コースの課題を、プログラムと同じく練習 (PracticeTestContent) で始めて採点する。
''' </summary>
Public Class TrialGradingTests

  ''' <summary>A3:G39 の集計行付きのテーブル。3 列目の見出しと 7 列目の集計の関数を変えられる</summary>
  Private Shared Sub FillTotals(sheet As IXLWorksheet, thirdHeader As String, totalsFunction As XLTotalsRowFunction)
    ' Row 3 gets the headers 項目1 to 項目7, except that column 3 gets thirdHeader; row 4 gets the
    ' numbers 1 to 7 as data.
    For column = 1 To 7
      sheet.Cell(3, column).Value = If(column = 3, thirdHeader, "項目" & column)
      sheet.Cell(4, column).Value = column
    Next
    ' The table covers A3:G38, and the totals row turned on below adds row 39, giving the A3:G39
    ' in the summary.
    Dim table = sheet.Range("A3:G38").CreateTable("売上記録")
    table.ShowTotalsRow = True
    ' Field indexes are zero-based, so Field(0) is column A and Field(6) is column G.
    table.Field(0).TotalsRowLabel = "合計"
    table.Field(6).TotalsRowFunction = totalsFunction
  End Sub

  <Fact>
  Public Sub TotalsRowTaskPairsColumnsByNameAndSkipsAColumnWithoutTotals()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Trial.Verifier1_3_5))
    Dim task = GetTask(course, "1-3-5")
    Const Sheet As String = "2月売上記録"
    ' The answer book has the unchanged header 項目3 and a Sum total in column G.
    SaveBook(course.GetAnswerFile(task.ProjectRow).FullName, Sheet, Sub(s) FillTotals(s, "項目3", XLTotalsRowFunction.Sum))
    ' The exercise book e1-3-5.xlsx in the course folder holds only a label in A1.
    SaveBook(Path.Combine(course.Folder.FullName, "e1-3-5.xlsx"), Sheet, Sub(s) s.Cell(1, 1).Value = "売上")

    ' 集計の無い列の見出しを変えても、集計行が解答と同じなら ○
    Assert.True(Practise(task, "e1-3-5.xlsx", Sub(p) SaveBook(p, Sheet, Sub(s) FillTotals(s, "品名", XLTotalsRowFunction.Sum))))
    ' With the same renamed header but Average instead of Sum, grading must fail, so the totals
    ' function itself is compared.
    Assert.False(Practise(task, "e1-3-5.xlsx", Sub(p) SaveBook(p, Sheet, Sub(s) FillTotals(s, "品名", XLTotalsRowFunction.Average))))
  End Sub

  ''' <summary>補助円グラフ付き円グラフ (c:chartSpace)。title が Nothing ならタイトルなし</summary>
  Private Shared Function OfPieXml(title As String) As String
    ' The title is put into the XML as given; Nothing leaves out the c:title element entirely.
    Dim titleXml = If(title Is Nothing, "", "<c:title><c:tx><c:rich><a:bodyPr/><a:p><a:r><a:t>" & title & "</a:t></a:r></a:p></c:rich></c:tx></c:title>")
    ' Both charts use one series with category 売上数集計!$A$4 (cached as 紅茶) and value $B$4, with the
    ' second pie at size 75.
    Return "<c:chartSpace xmlns:c=""http://schemas.openxmlformats.org/drawingml/2006/chart"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><c:chart>" & titleXml &
      "<c:plotArea><c:ofPieChart><c:ofPieType val=""pie""/><c:varyColors val=""1""/><c:ser><c:idx val=""0""/><c:order val=""0""/>" &
      "<c:cat><c:strRef><c:f>売上数集計!$A$4</c:f><c:strCache><c:ptCount val=""1""/><c:pt idx=""0""><c:v>紅茶</c:v></c:pt></c:strCache></c:strRef></c:cat>" &
      "<c:val><c:numRef><c:f>売上数集計!$B$4</c:f></c:numRef></c:val></c:ser><c:secondPieSize val=""75""/></c:ofPieChart></c:plotArea></c:chart></c:chartSpace>"
  End Function

  ''' <summary>売上数集計シートに、除外するグラフ「グラフ 1」(商品別売上数) と H2:M13 の採点するグラフを置く</summary>
  Private Shared Sub SaveOfPieCharts(path As String, targetTitle As String)
    Using package As New ExcelPackage()
      Dim sheet = package.Workbook.Worksheets.Add("売上数集計")
      ' The first chart keeps its default position and always has the title 商品別売上数.
      sheet.Drawings.AddChart("グラフ 1", eChartType.PieOfPie).ChartXml.LoadXml(OfPieXml("商品別売上数"))
      Dim target = sheet.Drawings.AddChart("グラフ 2", eChartType.PieOfPie)
      ' LoadXml replaces the chart XML that EPPlus generated with the hand-written chart space.
      target.ChartXml.LoadXml(OfPieXml(targetTitle))
      ' From and To are zero-based: row 1 and column 7 give H2, and row 12 and column 12 give M13.
      target.From.Row = 1
      target.From.Column = 7
      target.To.Row = 12
      target.To.Column = 12
      package.SaveAs(New FileInfo(path))
    End Using
  End Sub

  <Fact>
  Public Sub OfPieChartTaskGradesTheChartThatIsNotExcludedEvenWithoutATitle()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Trial.Verifier1_4_5))
    Dim task = GetTask(course, "1-4-5")
    ' The answer book's target chart has the title 売上構成, while the learner's chart below has no
    ' title.
    SaveOfPieCharts(course.GetAnswerFile(task.ProjectRow).FullName, "売上構成")
    SaveBook(Path.Combine(course.Folder.FullName, "e1-4-5.xlsx"), "売上数集計", Sub(s) s.Cell(1, 1).Value = "売上数")

    ' タイトルを消したグラフも採点するグラフとして比べる
    Assert.True(Practise(task, "e1-4-5.xlsx", Sub(p) SaveOfPieCharts(p, Nothing)))
  End Sub

End Class
