' Compares the auto filter of the table whose reference is exactly "A4:I45" on the "商品一覧" sheet of
' each document, returning False when the work sheet is missing.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_5_5
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "商品一覧"
    Private Const TargetAddress = "A4:I45"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex < 0 Then Return False

        Dim workTables As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = WorkDocument.GetTables(workSheetIndex)
        ' FirstOrDefault yields Nothing when no table has that reference. The result goes to
        ' IsSameTableAutoFilter with no Nothing test, so that method decides the outcome.
        Dim workTable = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        Dim answerTables As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        If Not (IsSameTableAutoFilter(workTable, answerTable)) Then
            Return False
        End If

        Return True
    End Function

End Class
