Imports System.IO
Imports ClosedXML.Excel
Imports OfficeOpenXml

''' <summary>
''' Excel 2019 コースと体験版コースの課題 1-2-3 を、プログラムと同じく練習 (PracticeTestContent) で始めて採点する。
''' </summary>
Public Class PracticeGradingTests

  ''' <summary>
  ''' Column 2 (B) gets a distinct text per row, for example ab5 on row 5. Column 7 (G) gets the
  ''' formula with {0} replaced by the row. A Nothing formula leaves G empty, as in the starting
  ''' book.
  ''' </summary>
  Friend Shared Sub FillCoupon(sheet As IXLWorksheet, formula As String)
    For row = 5 To 62
      sheet.Cell(row, 2).Value = "ab" & row
      If formula IsNot Nothing Then sheet.Cell(row, 7).FormulaA1 = String.Format(formula, row)
    Next
  End Sub

  <Theory>
  <InlineData(GetType(Global.Zalrovan.Mos.Excel2019.Verifier1_2_3))>
  <InlineData(GetType(Global.Zalrovan.Mos.Excel2019Trial.Verifier1_2_3))>
  Public Sub FormulaTaskIsGradedCircleWhenItMatchesTheAnswerAndCrossWhenNot(verifierType As Type)
    Dim course = MakeCourse(verifierType)
    Dim task = GetTask(course, "1-2-3")
    Const Sheet As String = "クーポンコード発行用"
    SaveBook(course.GetAnswerFile(task.ProjectRow).FullName, Sheet, Sub(s) FillCoupon(s, "UPPER(B{0})"))
    SaveBook(Path.Combine(course.Folder.FullName, "e1-2-3.xlsx"), Sheet, Sub(s) FillCoupon(s, Nothing))

    ' Each pass starts a fresh practice. UPPER matches the answer and must grade ○ (True), and
    ' LOWER must grade ×.
    For Each learnerFormula In {"UPPER(B{0})", "LOWER(B{0})"}
      Dim practice As New PracticeTestContent(task)
      practice.Start()
      ' 受験者の操作の代わりに、ドキュメントフォルダのブックを書き換える
      SaveBook(PersonalFile("e1-2-3.xlsx"), Sheet, Sub(s) FillCoupon(s, learnerFormula))
      ' The book is rewritten between Start and Grade, so grading reads the learner's version.
      Dim results = practice.Grade()
      Assert.Equal(learnerFormula = "UPPER(B{0})", results(task))
    Next

    Dim lines = ResultLines()
    Assert.EndsWith(vbTab & "1-2-3" & vbTab & "Practice" & vbTab & "○", lines(0))
    Assert.EndsWith(vbTab & "1-2-3" & vbTab & "Practice" & vbTab & "×", lines(1))
    File.Delete(PersonalFile("e1-2-3.xlsx"))
  End Sub

  ''' <summary>ランキング分析シートの A2:L16 の集計行付きのテーブル。1 列目の見出しは firstHeader、12 列目は sum なら合計</summary>
  Private Shared Sub SaveRanking(path As String, firstHeader As String, sum As Boolean)
    Using package As New ExcelPackage()
      Dim sheet = package.Workbook.Worksheets.Add("ランキング分析")
      For column = 1 To 12
        sheet.Cells(2, column).Value = If(column = 1, firstHeader, "列" & column)
      Next
      ' Columns(11) is zero-based, so the sum goes on the twelfth column, L, in the totals row
      ' below the data.
      Dim table = sheet.Tables.Add(sheet.Cells("A2:L15"), "ランキング")
      table.ShowTotal = True
      If sum Then table.Columns(11).TotalsRowFunction = OfficeOpenXml.Table.RowFunctions.Sum
      package.SaveAs(New FileInfo(path))
    End Using
  End Sub

  <Fact>
  Public Sub TotalRowTaskIgnoresTheNameOfAColumnWithoutTotals()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019.Verifier4_7_2))
    Dim task = GetTask(course, "4-7-2")
    ' The answer's first header is 列1 and column L sums. A learner header of 店舗 differs from it
    ' yet passes when the sum is present, and fails without it.
    SaveRanking(course.GetAnswerFile(task.ProjectRow).FullName, "列1", True)
    SaveRanking(Path.Combine(course.Folder.FullName, "e4-7-2.xlsx"), "列1", False)

    ' 集計の無い列の見出しが模範解答と違っても、集計行が同じなら ○
    Assert.True(Practise(task, "e4-7-2.xlsx", Sub(p) SaveRanking(p, "店舗", True)))
    Assert.False(Practise(task, "e4-7-2.xlsx", Sub(p) SaveRanking(p, "店舗", False)))
  End Sub

End Class
