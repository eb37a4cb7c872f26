' Checks that the conditional formatting on F4:F61 of the named sheet matches the answer
' workbook's, using IsSameConditionalFormatting.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_2_4
    Inherits AbstractSpreadsheetVerifier
    Const TargetSheetName As String = "クーポンコード発行用"
    Const TargetAddress As String = "F4:F61"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work sheet index is checked here; the answer index goes to
        ' IsSameConditionalFormatting unchanged.
        If workSheetIndex < 0 Then Return False

        If Not IsSameConditionalFormatting(workSheetIndex, TargetAddress, answerSheetIndex, Nothing) Then Return False

        Return True
    End Function
End Class
