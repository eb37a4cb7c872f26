' Compares cell formatting between the work and answer documents over fixed ranges. VerifyInner
' requires F2:J7 on the 在庫 sheet to match. VerifyInnerMistake requires A3:C9 on that sheet and
' A5:H26 on the セール商品リスト sheet to match. Every cell goes through IsSameCellFormat, which runs six
' inherited comparisons in turn and stops at the first difference.
Imports Zalrovan.Mos.Mos2019.Core.SpreadsheetDocument
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_7_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "在庫"
    Private Const TargetSheetNameMistake As String = "セール商品リスト"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        Dim iColumnIndexStart As Integer = GetColumnNumberFromLetter("F")
        Dim iColumnIndexEnd As Integer = GetColumnNumberFromLetter("J")

        'For Row index from 2 -> 7
        For columnIndex = iColumnIndexStart To iColumnIndexEnd
            ' Five columns by six rows gives 30 cells, and each one must match.
            For rowIndex = 2 To 7
                If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, rowIndex, columnIndex) Then Return False
            Next
        Next

        Return True

    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        'For Row index from 3 -> 9
        Dim iColumnIndexStart As Integer = GetColumnNumberFromLetter("A")
        Dim iColumnIndexEnd As Integer = GetColumnNumberFromLetter("C")

        For columnIndex = iColumnIndexStart To iColumnIndexEnd
            ' A3:C9 covers three columns by seven rows, which is 21 cells on the 在庫 sheet.
            For rowIndex = 3 To 9
                If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, rowIndex, columnIndex) Then Return False
            Next
        Next

        Dim workSheetIndexMistake As Integer = WorkDocument.GetSheetIndex(TargetSheetNameMistake)
        Dim answerSheetIndexMistake As Integer = AnswerDocument.GetSheetIndex(TargetSheetNameMistake)

        ' A missing セール商品リスト sheet in the work file fails the check even when the 在庫 range above
        ' matched.
        If workSheetIndexMistake < 0 Then Return False

        Dim iColumnIndexStartMistake As Integer = GetColumnNumberFromLetter("A")
        Dim iColumnIndexEndMistake As Integer = GetColumnNumberFromLetter("H")

        For columnIndex = iColumnIndexStartMistake To iColumnIndexEndMistake
            ' A5:H26 is eight columns by 22 rows, which is 176 cells.
            For rowIndex = 5 To 26
                If Not IsSameCellFormat(workSheetIndexMistake, answerSheetIndexMistake, rowIndex, columnIndex) Then Return False
            Next
        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns True only when alignment, fill, style, font size, font colour and full cell style
    ''' all match for the same row and column on both sheets. The cell styles are fetched up front
    ''' but serve only the last comparison; the earlier checks work from the sheet indexes directly.
    ''' </summary>
    Private Function IsSameCellFormat(workSheetIndex As Integer, answerSheetIndex As Integer,
                                      rowIndex As Integer, columnIndex As Integer) As Boolean

        Dim workCellStyle As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowIndex, columnIndex)
        Dim answerCellStyle As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowIndex, columnIndex)

        If Not IsSameCellAlignment(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then Return False
        If Not IsSameCellFill(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then Return False
        If Not IsSameCellStyle(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then Return False
        If Not IsSameCellFontSize(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then Return False
        If Not IsSameCellFontColor(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then Return False
        If Not IsSameCellStyleFull(workCellStyle, answerCellStyle) Then Return False

        Return True

    End Function

End Class
