' Compares the first pivot table part on the 9月公演チケット売上集計 sheet with the answer's. FirstOrDefault
' gives Nothing when a sheet has none, and IsSamePivotTablePart decides that case.
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_5_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "9月公演チケット売上集計"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        Dim workPivotTablePart As PivotTablePart = Me.WorkDocument.GetPivotTableParts(workSheetIndex).FirstOrDefault()
        ' The answer index is used without its own negative check; only the work index is guarded
        ' above.
        Dim answerPivotTablePart As PivotTablePart = Me.AnswerDocument.GetPivotTableParts(answerSheetIndex).FirstOrDefault()
        If Not Me.IsSamePivotTablePart(workPivotTablePart, answerPivotTablePart) Then Return False

        Return True

    End Function

End Class
