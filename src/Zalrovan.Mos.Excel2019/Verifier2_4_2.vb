' Checks the "前回順位" sheet in two passes. VerifyInner compares the text in columns A, B, E and F
' for row indexes 1 to 3 against the answer document, twelve cells in all. VerifyInnerMistake
' instead compares the full formatting of F2 and F3 through IsSameCellFormat, which chains several
' style comparisons and stops at the first that fails. Both return False when the work document
' lacks the sheet.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier2_4_2
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "前回順位"

    ''' <summary>
    ''' Shared by every instance and filled by CheckColumnList on its first read; the property
    ''' returns this list itself, so anything added to it affects every later check.
    ''' </summary>
    Private Shared _checkColumnList As List(Of String)

    ''' <summary>
    ''' チェックの必要な列文字一覧を返します
    ''' </summary>
    Private Shared ReadOnly Property CheckColumnList As List(Of String)
        Get
            If _checkColumnList Is Nothing Then
                _checkColumnList = New List(Of String)
                _checkColumnList.Add("A")
                _checkColumnList.Add("B")
                _checkColumnList.Add("E")
                _checkColumnList.Add("F")
            End If
            Return _checkColumnList
        End Get
    End Property

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work sheet index is tested; the answer index is passed on as found.
        If (sheetIndex < 0) Then Return False

        'セル確認
        For Each columnLetter As String In CheckColumnList
            For rowIndex As Integer = 1 To 3
                If Not IsSameString(sheetIndex, answerSheetIndex, rowIndex, columnLetter) Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If (sheetIndex < 0) Then Return False

        ' Column F is converted to a number because IsSameCellFormat takes a numeric column index;
        ' only rows 2 and 3 are checked.
        If Not IsSameCellFormat(sheetIndex, answerSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("F")) Then
            Return False
        End If
        If Not IsSameCellFormat(sheetIndex, answerSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("F")) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Runs the alignment, fill, style, font size and font color comparisons in that order, then a
    ''' full comparison of the two CellStyle objects; any single mismatch returns False and skips
    ''' the rest.
    ''' </summary>
    Private Function IsSameCellFormat(workSheetIndex As Integer, answerSheetIndex As Integer, rowIndex As Integer, columnIndex As Integer) As Boolean
        ' Both styles are read up front but only the final IsSameCellStyleFull call uses them.
        Dim workStyle As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowIndex, columnIndex)
        Dim answerCellStyle As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowIndex, columnIndex)
        If Not (IsSameCellAlignment(workSheetIndex, rowIndex, columnIndex, answerSheetIndex)) Then
            Return False
        End If
        If Not (IsSameCellFill(workSheetIndex, rowIndex, columnIndex, answerSheetIndex)) Then
            Return False
        End If
        '書式設定
        If Not (IsSameCellStyle(workSheetIndex, rowIndex, columnIndex, answerSheetIndex)) Then
            Return False
        End If
        '文字サイズ
        If Not (IsSameCellFontSize(workSheetIndex, rowIndex, columnIndex, answerSheetIndex)) Then
            Return False
        End If
        '文字色
        If Not (IsSameCellFontColor(workSheetIndex, rowIndex, columnIndex, answerSheetIndex)) Then
            Return False
        End If
        If Not (IsSameCellStyleFull(workStyle, answerCellStyle)) Then
            Return False
        End If
        Return True
    End Function
End Class
