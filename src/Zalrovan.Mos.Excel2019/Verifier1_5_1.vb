' Checks that cells in rows 1 and 2 of three named sheets have the same text and formatting in the
' work and answer workbooks. VerifyInner compares row 1 across columns A and B, while
' VerifyInnerMistake compares A2, B1 and B2. Both stop at the first sheet or cell that differs,
' and IsSameCellFormat runs each formatting comparison in turn.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_5_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Sheets visited, in this order, by both VerifyInner and VerifyInnerMistake.
    ''' </summary>
    Private ReadOnly TargetSheetNames As New List(Of String)({
        "移動店舗売上集計",
        "5月の売上",
        "6月の売上"
    })

    Protected Overrides Function VerifyInner() As Boolean

        For Each sheetName As String In TargetSheetNames
            Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(sheetName)
            Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(sheetName)

            ' Column letters are turned into numbers so the loop covers A and B in row 1; for each
            ' cell the text is checked before the formatting.
            For column As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A") To SpreadsheetDocument.GetColumnNumberFromLetter("B")
                If Not IsSameString(sheetName, 1, column) Then
                    Return False
                End If
                If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, 1, column) Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Checks a different set of cells from VerifyInner: A2, then B1 and B2, each for text and then
    ''' for formatting, on every target sheet.
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        For Each sheetName As String In TargetSheetNames
            Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(sheetName)
            Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(sheetName)

            If Not IsSameString(sheetName, 2, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then
                Return False
            End If
            If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then
                Return False
            End If

            If Not IsSameString(sheetName, 1, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then
                Return False
            End If
            If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then
                Return False
            End If

            If Not IsSameString(sheetName, 2, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then
                Return False
            End If
            If Not IsSameCellFormat(workSheetIndex, answerSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then
                Return False
            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns True only when every comparison below passes for the given row and column. The style
    ''' records fetched first are used only by the final full-style comparison, while the other
    ''' helpers look up the cells themselves by sheet index.
    ''' </summary>
    Private Function IsSameCellFormat(workSheetIndex As Integer, answerSheetIndex As Integer, rowIndex As Integer, columnIndex As Integer) As Boolean

        Dim workCellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowIndex, columnIndex)
        Dim answerCellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowIndex, columnIndex)

        If Not IsSameCellAlignment(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        If Not IsSameCellFill(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        If Not IsSameCellStyle(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        If Not IsSameCellFontSize(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        If Not IsSameCellFontColor(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If


        If Not IsSameCellStyleFull(workCellStyle, answerCellStyle) Then
            Return False
        End If

        Return True
    End Function

End Class
