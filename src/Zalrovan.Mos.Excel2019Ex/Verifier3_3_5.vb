' Compares the first pivot table part on the 都内部屋数 sheet with the answer's. FirstOrDefault yields
' Nothing when a sheet has no pivot table. That Nothing is passed straight into
' IsSamePivotTablePart, so the comparison decides that case.
Imports DocumentFormat.OpenXml.Packaging

Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_3_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "都内部屋数"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        '最初のピボットテーブル
        Dim workPTP As PivotTablePart = Me.WorkDocument.GetPivotTableParts(workSheetIndex).FirstOrDefault()
        ' Only the first part of each sheet is compared; later pivot tables are ignored.
        Dim answerPTP As PivotTablePart = Me.AnswerDocument.GetPivotTableParts(answerSheetIndex).FirstOrDefault()
        If Not Me.IsSamePivotTablePart(workPTP, answerPTP) Then Return False

        Return True

    End Function

End Class
