' Checks cell styles on the 既存店売上 sheet against the answer workbook. VerifyInner compares the
' styles of B4:E7, while VerifyInnerMistake compares only rows 3 and 8 across B to E, for the case
' its summary describes. Both require the work sheet to exist and stop at the first differing
' cell.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_4
    Inherits AbstractSpreadsheetVerifier

    ' 操作対象のシート名
    Private Const TargetSheetName As String = "既存店売上"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIdx < 0 Then
            Return False
        End If

        ' 4-7行、B〜E列の書式確認
        Dim columnNumber_B As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("B")
        Dim columnNumber_C As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("C")
        Dim columnNumber_D As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")
        Dim columnNumber_E As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("E")

        ' Each loop covers rows 4 to 7 of one column, and the four loops together cover 16 cells
        ' column by column. A mismatch in column B is therefore found before any C cell is read.
        For i As Integer = 4 To 7
            If Not IsSameCellStyle(workSheetIdx, i, columnNumber_B, answerSheetIdx) Then
                Return False
            End If
        Next

        For i As Integer = 4 To 7
            If Not IsSameCellStyle(workSheetIdx, i, columnNumber_C, answerSheetIdx) Then
                Return False
            End If
        Next

        For i As Integer = 4 To 7
            If Not IsSameCellStyle(workSheetIdx, i, columnNumber_D, answerSheetIdx) Then
                Return False
            End If
        Next

        For i As Integer = 4 To 7
            If Not IsSameCellStyle(workSheetIdx, i, columnNumber_E, answerSheetIdx) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' 修正点の場所が誤っている場合の比較(B3:E3とB8:E8のspan全体に対してセルスタイルを設定している場合)
    ''' </summary>
    ''' <returns>True:検証結果OK, False:検証結果NG</returns>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' The sheet lookup is repeated here, so this check does not rely on VerifyInner having run
        ' first.
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIdx < 0 Then
            Return False
        End If

        ' B3,C3,D3,E3, B8,C8,D8,E8の書式確認
        Dim columnNumber_B As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("B")
        Dim columnNumber_C As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("C")
        Dim columnNumber_D As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")
        Dim columnNumber_E As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("E")
        ' Eight cells are checked, B3:E3 and B8:E8. These are the rows just above and below the 4
        ' to 7 block that VerifyInner compares.
        If Not IsSameCellStyle(workSheetIdx, 3, columnNumber_B, answerSheetIdx) Then Return False
        If Not IsSameCellStyle(workSheetIdx, 3, columnNumber_C, answerSheetIdx) Then Return False
        If Not IsSameCellStyle(workSheetIdx, 3, columnNumber_D, answerSheetIdx) Then Return False
        If Not IsSameCellStyle(workSheetIdx, 3, columnNumber_E, answerSheetIdx) Then Return False

        If Not IsSameCellStyle(workSheetIdx, 8, columnNumber_B, answerSheetIdx) Then Return False
        If Not IsSameCellStyle(workSheetIdx, 8, columnNumber_C, answerSheetIdx) Then Return False
        If Not IsSameCellStyle(workSheetIdx, 8, columnNumber_D, answerSheetIdx) Then Return False
        If Not IsSameCellStyle(workSheetIdx, 8, columnNumber_E, answerSheetIdx) Then Return False

        ' True means every one of those eight cells has the same style as the answer.
        Return True
    End Function
End Class
