' Checks column widths on the 売上記録 sheet. VerifyInner accepts each of columns C, D and H when the
' work document flags it as best-fit, or when its width passes IsSameColumnWidth against the
' answer with a 0.25 tolerance. VerifyInnerMistake requires columns A, B, E, F and G to have no
' best-fit flag and to pass the same width comparison.
Imports Zalrovan.Mos.Mos2019.Core.SpreadsheetDocument

Public Class Verifier2_1_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上記録"

    Private Shared _bestFitColumns As List(Of String)
    ''' <summary>
    ''' The list is built once and shared across instances; the order of the letters sets the order
    ''' of checking.
    ''' </summary>
    Private Shared ReadOnly Property BestFitColumns() As List(Of String)
        Get
            If _bestFitColumns Is Nothing Then
                _bestFitColumns = New List(Of String)
                _bestFitColumns.Add("C")
                _bestFitColumns.Add("D")
                _bestFitColumns.Add("H")
            End If
            Return _bestFitColumns
        End Get
    End Property

    Private Shared _mistakeColumns As List(Of String)
    Private Shared ReadOnly Property MistakeColumns() As List(Of String)
        Get
            If _mistakeColumns Is Nothing Then
                _mistakeColumns = New List(Of String)
                _mistakeColumns.Add("A")
                _mistakeColumns.Add("B")
                _mistakeColumns.Add("E")
                _mistakeColumns.Add("F")
                _mistakeColumns.Add("G")
            End If
            Return _mistakeColumns
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        For Each columnLetter In BestFitColumns
            ' The best-fit flag alone is enough here. The width is compared only when the flag is
            ' missing, and a column that has neither fails.
            If WorkDocument.IsBestFitColumn(workSheetIndex, columnLetter) Then Continue For
            Dim columnNumber As Integer = GetColumnNumberFromLetter(columnLetter)
            If IsSameColumnWidth(workSheetIndex, answerSheetIndex, columnNumber, 0.25) Then Continue For
            Return False
        Next

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        For Each columnLetter In MistakeColumns
            ' Unlike VerifyInner, a best-fit flag on any of these columns fails immediately,
            ' whatever its width.
            If WorkDocument.IsBestFitColumn(workSheetIndex, columnLetter) Then Return False
            Dim columnNumber As Integer = GetColumnNumberFromLetter(columnLetter)
            If IsSameColumnWidth(workSheetIndex, answerSheetIndex, columnNumber, 0.25) Then Continue For
            Return False
        Next

        Return True

    End Function

End Class
