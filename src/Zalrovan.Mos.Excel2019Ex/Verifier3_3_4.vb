' Passes when the conditional formatting on B4:F34 of the 都内店舗 sheet matches the answer
' workbook's, with Nothing as the last argument to the comparison.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_3_4
    Inherits AbstractSpreadsheetVerifier


    Private Const TargetSheetName As String = "都内店舗"
    Private Const TargetAddress As String = "B4:F34"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' The range is given as an address string, not as row and column numbers.
        If Not Me.IsSameConditionalFormatting(workSheetIndex, TargetAddress, answerSheetIndex, Nothing) Then Return False

        Return True

    End Function

End Class
