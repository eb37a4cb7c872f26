' Finds the table whose reference is exactly "A2:B13" on the "前回順位" sheet of each document and
' compares their table styles. It returns False when the work sheet or its table is missing or the
' styles differ.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_4_5
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "前回順位"
    Private Const TargetAddress = "A2:B13"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False


        Dim workTables As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = WorkDocument.GetTables(workSheetIndex)
        ' Matching uses exact string equality on the reference, so a table whose range differs
        ' even by one cell is not found and the check fails.
        Dim workTable = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If workTable Is Nothing Then
            Return False
        End If

        Dim answerTables As List(Of DocumentFormat.OpenXml.Spreadsheet.Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))


        If Not (IsSameTableStyle(workTable, answerTable)) Then
            Return False
        End If

        Return True

    End Function
End Class
