' Checks that C4:C38 on the target sheet has been given a 12-hour time format and that nothing
' around the range changed. Each C cell in the range must use one of the expected number formats
' and keep the answer's value. The B and D cells at the first and last rows must keep the answer's
' style. The format must also not be set as a column-wide style for C, nor spill into rows 1–3 and
' 39–41.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_3_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "2月売上記録"
    Private Const TargetAddress = "C4:C38"
    ''' <summary>
    ''' Both lists are built on first access and shared across instances.
    ''' </summary>
    Private Shared _expectedNumberFormats As Generic.List(Of String)
    Private Shared _expectedNumberFormatsMistake As Generic.List(Of String)
    Private ReadOnly Property ExpectedNumberFormats As Generic.List(Of String)
        Get
            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New Generic.List(Of String)
                ' Either format string is accepted; with either, a time such as 13:05 is shown as
                ' 1:05 PM.
                _expectedNumberFormats.Add("[$-en-US]h:mm AM/PM;@")
                _expectedNumberFormats.Add("[$-409]h:mm\ AM/PM;@")
            End If
            Return _expectedNumberFormats
        End Get
    End Property
    Private ReadOnly Property ExpectedNumberFormatsMistake As Generic.List(Of String)
        Get
            If _expectedNumberFormatsMistake Is Nothing Then
                _expectedNumberFormatsMistake = New Generic.List(Of String)
                _expectedNumberFormatsMistake.Add("G/標準")
            End If
            Return _expectedNumberFormatsMistake
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        '対象シートのindexを取得
        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If
        Dim targetCol = SpreadsheetDocument.GetColumnNumberFromLetter("C")

        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        ' Rows 4 to 38 match TargetAddress, which is not itself read here.
        For i = 4 To 38
            If Not IsSameCellStyle(sheetIndex, i, targetCol, answerSheetIndex, ExpectedNumberFormats, False) Then
                Return False
            End If

            ' Also compares the cell's string against the answer, so the right format alone is not
            ' enough.
            If Not IsSameString(sheetIndex, answerSheetIndex, i, targetCol, SheetIndexType.Separate) Then
                Return False
            End If
        Next

        ' The cells just left and right of the range, at its first and last rows, must keep the
        ' answer's style, which catches a format applied too widely.
        If Not IsSameCellStyle(sheetIndex, 4, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then
            Return False
        End If
        If Not IsSameCellStyle(sheetIndex, 38, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then
            Return False
        End If
        If Not IsSameCellStyle(sheetIndex, 4, SpreadsheetDocument.GetColumnNumberFromLetter("D"), answerSheetIndex) Then
            Return False
        End If
        If Not IsSameCellStyle(sheetIndex, 38, SpreadsheetDocument.GetColumnNumberFromLetter("D"), answerSheetIndex) Then
            Return False
        End If

        ''add verifier at version 1.1
        Dim wsColumn As DocumentFormat.OpenXml.Spreadsheet.Column = WorkDocument.GetColumn(sheetIndex, "C")
        If wsColumn IsNot Nothing Then
            If wsColumn.Min.Value.Equals(wsColumn.Max.Value) And wsColumn.Style IsNot Nothing Then
                Return False
            End If
        End If

        ' Cells above the range are compared only when the work workbook gives them a format;
        ' cells with no format pass.
        For i = 1 To 3
            Dim cellformat = WorkDocument.GetCellFormat(sheetIndex, i, SpreadsheetDocument.GetColumnNumberFromLetter("C"), False)
            If cellformat IsNot Nothing Then
                If Not IsSameCellStyle(sheetIndex, i, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then
                    Return False
                End If
            End If
        Next

        ' The same rule applies to the three rows below the range.
        For i = 39 To 41
            Dim cellformat = WorkDocument.GetCellFormat(sheetIndex, i, SpreadsheetDocument.GetColumnNumberFromLetter("C"), False)
            If cellformat IsNot Nothing Then
                If Not IsSameCellStyle(sheetIndex, i, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then
                    Return False
                End If
            End If
        Next


        Return True
    End Function
End Class
