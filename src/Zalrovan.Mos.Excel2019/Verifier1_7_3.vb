' Verifies that the table at A4:H26 on the セール商品リスト sheet has the same table style and the same
' auto-filter settings as the answer table. Only a missing work table is rejected directly. The
' two comparisons then run in order, and either one failing returns False.
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_7_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "セール商品リスト"
    Private Const TargetAddress As String = "A4:H26"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        Dim workTables As List(Of Table) = WorkDocument.GetTables(workSheetIndex)
        Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        If workTable Is Nothing Then Return False
        If Not IsSameTableStyle(workTable, answerTable) Then Return False
        If Not IsSameTableAutoFilter(workTable, answerTable, Nothing) Then Return False

        Return True
    End Function


End Class
