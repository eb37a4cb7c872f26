' Compares the chart axes on one named sheet of the work workbook with the same sheet of the
' answer workbook. Only the first category axis and the first value axis on each side are used.
' The check fails if the work sheet lacks either axis, if the category axis orientation differs,
' or if the value axis position differs.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_4_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上数集計"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workCategoryAxis = WorkDocument.GetCategoryAxises(workSheetIndex).FirstOrDefault()
        Dim workValueAxis = WorkDocument.GetValueAxis(workSheetIndex).FirstOrDefault()
        If workCategoryAxis Is Nothing OrElse workValueAxis Is Nothing Then
            Return False
        End If

        Dim answerCategoryAxis = AnswerDocument.GetCategoryAxises(answerSheetIndex).FirstOrDefault()
        Dim answerValueAxis = AnswerDocument.GetValueAxis(answerSheetIndex).FirstOrDefault()


        If workCategoryAxis.Scaling.Orientation.Val.Value <> answerCategoryAxis.Scaling.Orientation.Val.Value Then
            Return False
        End If

        If workValueAxis.AxisPosition.Val.Value <> answerValueAxis.AxisPosition.Val.Value Then
            Return False
        End If


        Return True
    End Function

End Class
