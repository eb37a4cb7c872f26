' Passes when both workbooks have the 9月公演一覧 sheet and the comment on A7 matches.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_5_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "9月公演一覧"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        ' The answer index is only tested for existence here; IsSameComment receives just the work
        ' index, the row and the column.
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

        'A7セルのコメントを確認
        If Not Me.IsSameComment(workSheetIndex, 7, "A") Then Return False

        Return True

    End Function

End Class
