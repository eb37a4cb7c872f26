Imports System.IO
Imports ClosedXML.Excel

''' <summary>
''' 体験版コースのプロジェクト 1-2 と 1-3 の模擬試験を、プログラムと同じく RealTestContent で順に解いて採点する。
''' </summary>
Public Class RealTestGradingTests

  ''' <summary>
  ''' Headers go in row 3, columns A to G. The table starts there and ends at lastRow, so 39 gives
  ''' A3:G39.
  ''' </summary>
  Private Shared Sub FillSales(sheet As IXLWorksheet, lastRow As Integer)
    For column = 1 To 7
      sheet.Cell(3, column).Value = "項目" & column
    Next
    sheet.Range(3, 1, lastRow, 7).CreateTable("売上記録")
  End Sub

  <Fact>
  Public Sub MockExamGradesEachProjectWithVerifyRealInner()
    Dim course = MakeCourse(GetType(Global.Zalrovan.Mos.Excel2019Trial.Verifier1_3_2))
    ' Only projects 1-2 and 1-3 are kept; the test treats projects(0) as 1-2 and projects(1) as
    ' 1-3.
    Dim projects = course.Projects.Where(Function(p) p.Name = "1-2" OrElse p.Name = "1-3").ToList()
    SaveBook(course.GetAnswerFile(projects(0)).FullName, "クーポンコード発行用", Sub(s) PracticeGradingTests.FillCoupon(s, "UPPER(B{0})"))
    SaveBook(course.GetAnswerFile(projects(1)).FullName, "2月売上記録", Sub(s) FillSales(s, 39))
    SaveBook(Path.Combine(course.Folder.FullName, "e1-2_クーポン_bp.xlsx"), "クーポンコード発行用", Sub(s) PracticeGradingTests.FillCoupon(s, Nothing))
    SaveBook(Path.Combine(course.Folder.FullName, "e1-3_売上_bp.xlsx"), "2月売上記録", Sub(s) s.Cell(1, 1).Value = "売上")

    Dim exam As New RealTestContent(projects)
    exam.Start()
    ' The 1-2 learner book uses LOWER, so task 1-2-3 must fail. After NextProject only 1-2 has a
    ' recorded status, and 1-3 still has none.
    SaveBook(PersonalFile("e1-2_クーポン_bp.xlsx"), "クーポンコード発行用", Sub(s) PracticeGradingTests.FillCoupon(s, "LOWER(B{0})"))
    exam.NextProject()
    Assert.NotNull(exam.LastStatuses(projects(0)))
    Assert.Null(exam.LastStatuses(projects(1)))
    ' 模擬試験では A3:G38 の表も正解 (練習の VerifyInner では解答の A3:G39 と合わず ×)
    SaveBook(PersonalFile("e1-3_売上_bp.xlsx"), "2月売上記録", Sub(s) FillSales(s, 38))
    Dim results = exam.Grade()

    ' In the mock exam the LOWER formula fails 1-2-3, while the A3:G38 table passes 1-3-2 and is
    ' logged with mode Real.
    Assert.False(results(GetTask(course, "1-2-3")))
    Assert.True(results(GetTask(course, "1-3-2")))
    Assert.Contains(ResultLines(), Function(l) l.EndsWith(vbTab & "1-3-2" & vbTab & "Real" & vbTab & "○"))
    File.Delete(PersonalFile("e1-2_クーポン_bp.xlsx"))
    File.Delete(PersonalFile("e1-3_売上_bp.xlsx"))
  End Sub

End Class
