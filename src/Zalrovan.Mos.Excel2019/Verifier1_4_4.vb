Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_4_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上数集計"

    ''' <summary>
    ''' Compares only the first category axis and the first value axis on the sheet; both must match
    ''' the answer's.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workCategoryAxises = WorkDocument.GetCategoryAxises(workSheetIndex).FirstOrDefault()
        Dim workValueAxises = WorkDocument.GetValueAxis(workSheetIndex).FirstOrDefault()
        If workCategoryAxises Is Nothing OrElse workValueAxises Is Nothing Then
            Return False
        End If

        Dim answerCategoryAxises = AnswerDocument.GetCategoryAxises(answerSheetIndex).FirstOrDefault()
        Dim answerValueAxises = AnswerDocument.GetValueAxis(answerSheetIndex).FirstOrDefault()


        ' Scaling orientation sets whether categories run in normal or reversed order, so a
        ' reversed axis fails unless the answer's is reversed too.
        If workCategoryAxises.Scaling.Orientation.Val.Value <> answerCategoryAxises.Scaling.Orientation.Val.Value Then
            Return False
        End If

        If workValueAxises.AxisPosition.Val.Value <> answerValueAxises.AxisPosition.Val.Value Then
            Return False
        End If


        Return True
    End Function

End Class
