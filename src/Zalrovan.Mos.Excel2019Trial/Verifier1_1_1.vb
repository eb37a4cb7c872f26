' Grades one task: on the named sheet, the worked document must contain the merged range C3:F3.
' IsSameMergeCellHyperLink must then find that range's hyperlink matching the one on the answer
' document's sheet of the same name, and the first failed step returns False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_1_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "アンケート結果（10月1日）"
    Private Const TargetUrl = "http://tour-agency.example/1001"
    Private Const TargetMergeCell = "C3:F3"

    Protected Overrides Function VerifyInner() As Boolean

        '目的のシートを取得する
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        'シートが存在しなければ不正解
        If workSheetIndex < 0 Then
            Return False
        End If

        '目的のセル範囲が存在しなければ不正解
        If WorkDocument.GetMergeCell(workSheetIndex, TargetMergeCell) Is Nothing Then
            Return False
        End If

        'ハイパーリンクの設定に不備があれば不正解
        If Not IsSameMergeCellHyperLink(workSheetIndex, TargetMergeCell, answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function

End Class
