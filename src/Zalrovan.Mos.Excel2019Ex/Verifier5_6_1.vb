' Checks four conditional-formatting ranges on the 筆記試験 sheet, from B4:B18 through E4:E18. Each
' range is compared with the same range in the answer workbook, and the first range that differs
' returns False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_6_1
    Inherits AbstractSpreadsheetVerifier

    ' 操作対象のシート名
    Private Const TargetSheetName As String = "筆記試験"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIdx < 0 Then
            Return False
        End If

        ' 1.データバーの設定
        If Not IsSameConditionalFormatting(workSheetIdx, "B4:B18", answerSheetIdx) Then
            Return False
        End If

        ' 2.カラースケールの設定
        If Not IsSameConditionalFormatting(workSheetIdx, "C4:C18", answerSheetIdx) Then
            Return False
        End If

        ' 3.アイコンセットの設定
        If Not IsSameConditionalFormatting(workSheetIdx, "D4:D18", answerSheetIdx) Then
            Return False
        End If

        ' 4.数式による新しいルール
        If Not IsSameConditionalFormatting(workSheetIdx, "E4:E18", answerSheetIdx) Then
            Return False
        End If

        Return True
    End Function
End Class
