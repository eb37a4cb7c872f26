' Compares the six cells J4:K6 on the セール商品リスト sheet against the answer document. Each cell must
' hold the same string and the same full cell style. Columns form the outer loop and rows the
' inner loop, and the first mismatch ends the check with False.
Imports Zalrovan.Mos.Mos2019.Core.SpreadsheetDocument
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_7_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "セール商品リスト"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work sheet index is checked; a negative index means the sheet is missing from
        ' the work file.
        If workSheetIndex < 0 Then Return False

        Dim iColumnIndexStart As Integer = GetColumnNumberFromLetter("J")
        Dim iColumnIndexEnd As Integer = GetColumnNumberFromLetter("K")

        For columnIndex = iColumnIndexStart To iColumnIndexEnd
            For rowIndex = 4 To 6

                If Not IsSameString(workSheetIndex, answerSheetIndex, rowIndex, columnIndex, SheetIndexType.Same) Then
                    Return False
                End If

                Dim workCellStyle As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowIndex, columnIndex)
                Dim answerCellStyle As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowIndex, columnIndex)

                If Not IsSameCellStyleFull(workCellStyle, answerCellStyle) Then Return False

            Next
        Next

        Return True

    End Function

End Class
