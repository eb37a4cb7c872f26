' Checks that C4:C38 on the named sheet uses a 12-hour time format with AM/PM and keeps the same
' strings as the answer workbook. It also checks that the format has not spread to neighbouring
' cells or to all of column C. The accepted format codes are built lazily in a shared list and
' passed to IsSameCellStyle. The other checks compare cell styles with the answer sheet directly.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_3_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName As String = "2月売上記録"
    Private Const TargetAddress As String = "C4:C38"
    ''' <summary>
    ''' These lists are Shared, so they are built once and reused by every instance of this
    ''' verifier.
    ''' </summary>
    Private Shared _expectedNumberFormats As List(Of String)
    Private Shared _expectedNumberFormatsMistake As List(Of String)
    'h:mm; AM/PM
    Private ReadOnly Property ExpectedNumberFormats As List(Of String)
        Get
            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New List(Of String)
                ' Either code is accepted: one uses a language tag, the other a locale ID with an
                ' escaped space.
                _expectedNumberFormats.Add("[$-en-US]h:mm AM/PM;@")
                _expectedNumberFormats.Add("[$-409]h:mm\ AM/PM;@")
            End If

            Return _expectedNumberFormats
        End Get
    End Property

    Private ReadOnly Property ExpectedNumberFormatsMistake As List(Of String)
        Get
            If _expectedNumberFormatsMistake Is Nothing Then
                _expectedNumberFormatsMistake = New List(Of String)
                _expectedNumberFormatsMistake.Add("G/標準")
            End If

            Return _expectedNumberFormatsMistake
        End Get
    End Property
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' 指定範囲のセルの書式設定がすべて時刻（h:mm AM/PM）であることを検証する
        Dim colNum As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("C")
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False
        ' Each row from 4 to 38 of column C must have one of the expected formats and must pass
        ' IsSameString with the answer sheet as the reference.
        For i As Integer = 4 To 38
            If Not IsSameCellStyle(workSheetIndex, i, colNum, answerSheetIndex, ExpectedNumberFormats, False) Then Return False
            If Not IsSameString(workSheetIndex, answerSheetIndex, i, colNum, SheetIndexType.Answer) Then Return False
        Next

        ' 前後の列に書式設定がコピーされていないかを簡易に検証する
        If Not IsSameCellStyle(workSheetIndex, 4, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then Return False
        If Not IsSameCellStyle(workSheetIndex, 38, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then Return False
        If Not IsSameCellStyle(workSheetIndex, 4, SpreadsheetDocument.GetColumnNumberFromLetter("D"), answerSheetIndex) Then Return False
        If Not IsSameCellStyle(workSheetIndex, 38, SpreadsheetDocument.GetColumnNumberFromLetter("D"), answerSheetIndex) Then Return False

        ' C列全体に書式が設定されていないことを検証する
        Dim workColumn = WorkDocument.GetColumn(workSheetIndex, "C")
        If workColumn IsNot Nothing Then
            ' A column definition with Min equal to Max and a Style set means that column C as a
            ' whole carries a style. A definition spanning several columns, such as Min 2 to Max
            ' 5, does not fail here.
            If workColumn.Min.Value.Equals(workColumn.Max.Value) And workColumn.Style IsNot Nothing Then
                Return False
            End If
        End If

        ' Cells in rows 1 to 3 and 39 to 41 of column C are compared with the answer only when the
        ' work cell has its own cell format. Unformatted cells pass.
        For rowIndex As Integer = 1 To 3
            Dim cellFormat = WorkDocument.GetCellFormat(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("C"), False)
            If cellFormat IsNot Nothing Then
                If Not IsSameCellStyle(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then Return False
            End If
        Next

        For rowIndex As Integer = 39 To 41
            Dim cellFormat = WorkDocument.GetCellFormat(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("C"), False)
            If cellFormat IsNot Nothing Then
                If Not IsSameCellStyle(workSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then Return False
            End If
        Next

        Return True
    End Function
End Class
