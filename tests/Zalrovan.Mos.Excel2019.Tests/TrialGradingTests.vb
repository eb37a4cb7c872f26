Imports System.IO
Imports ClosedXML.Excel

''' <summary>
''' 体験版コースの課題を、プログラムと同じく練習 (PracticeTestContent) で始めて採点する。
''' </summary>
Public Class TrialGradingTests

  ''' <summary>A3:G39 の集計行付きのテーブル。3 列目の見出しと 7 列目の集計の関数を変えられる</summary>
  Private Shared Sub FillTotals(sheet As IXLWorksheet, thirdHeader As String, totalsFunction As XLTotalsRowFunction)
    For column = 1 To 7
      sheet.Cell(3, column).Value = If(column = 3, thirdHeader, "項目" & column)
      sheet.Cell(4, column).Value = column
    Next
    Dim table = sheet.Range("A3:G38").CreateTable("売上記録")
    table.ShowTotalsRow = True
    table.Field(0).TotalsRowLabel = "合計"
    table.Field(6).TotalsRowFunction = totalsFunction
  End Sub

  <Fact>
  Public Sub TotalsRowTaskPairsColumnsByNameAndSkipsAColumnWithoutTotals()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Trial.Verifier1_3_5))
    Dim task = GetTask(course, "1-3-5")
    Const Sheet As String = "2月売上記録"
    SaveBook(course.GetAnswerFile(task.ProjectRow).FullName, Sheet, Sub(s) FillTotals(s, "項目3", XLTotalsRowFunction.Sum))
    SaveBook(Path.Combine(course.Folder.FullName, "e1-3-5.xlsx"), Sheet, Sub(s) s.Cell(1, 1).Value = "売上")

    ' 集計の無い列の見出しを変えても、集計行が解答と同じなら ○
    Assert.True(Practise(task, "e1-3-5.xlsx", Sub(p) SaveBook(p, Sheet, Sub(s) FillTotals(s, "品名", XLTotalsRowFunction.Sum))))
    Assert.False(Practise(task, "e1-3-5.xlsx", Sub(p) SaveBook(p, Sheet, Sub(s) FillTotals(s, "品名", XLTotalsRowFunction.Average))))
  End Sub

End Class
