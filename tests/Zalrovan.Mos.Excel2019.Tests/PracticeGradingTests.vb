Imports System.IO
Imports ClosedXML.Excel

''' <summary>
''' Excel 2019 コースと体験版コースの課題 1-2-3 を、プログラムと同じく練習 (PracticeTestContent) で始めて採点する。
''' </summary>
Public Class PracticeGradingTests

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

    For Each learnerFormula In {"UPPER(B{0})", "LOWER(B{0})"}
      Dim practice As New PracticeTestContent(task)
      practice.Start()
      ' 受験者の操作の代わりに、ドキュメントフォルダのブックを書き換える
      SaveBook(PersonalFile("e1-2-3.xlsx"), Sheet, Sub(s) FillCoupon(s, learnerFormula))
      Dim results = practice.Grade()
      Assert.Equal(learnerFormula = "UPPER(B{0})", results(task))
    Next

    Dim lines = ResultLines()
    Assert.EndsWith(vbTab & "1-2-3" & vbTab & "Practice" & vbTab & "○", lines(0))
    Assert.EndsWith(vbTab & "1-2-3" & vbTab & "Practice" & vbTab & "×", lines(1))
    File.Delete(PersonalFile("e1-2-3.xlsx"))
  End Sub

End Class
