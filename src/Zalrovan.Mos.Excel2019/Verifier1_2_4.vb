' Checks that the conditional formatting on F4:F61 of the target sheet matches the answer
' workbook.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_2_4
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "クーポンコード発行用"
    Private Const TargetAddress = "F4:F61"

    Protected Overrides Function VerifyInner() As Boolean
        '対象シートのindexを取得
        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        ' The whole comparison of the range's rules happens in the inherited helper; this class
        ' only supplies the sheet and the address.
        If Not IsSameConditionalFormatting(sheetIndex, TargetAddress, answerSheetIndex, Nothing) Then
            Return False
        End If

        Return True
    End Function

End Class
