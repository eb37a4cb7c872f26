Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_3_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "2月売上記録"
    Private Const TargetAddress As String = "A1:G1"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the work document lacks the sheet, so verification fails before
        ' any merge or cell is read.
        If workSheetIndex < 0 Then Return False

        ' セルA1:G1が結合されているか
        Dim mergeCell As MergeCell = WorkDocument.GetMergeCell(workSheetIndex, TargetAddress)
        ' Without a merge region for A1:G1, the task counts as undone and the style checks are
        ' skipped.
        If mergeCell Is Nothing Then Return False

        ' 指定範囲のセルの書式と配置が一致していることを検証する
        Dim startColNum As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim endColNum As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("G")
        ' Every cell from A1 to G1 is compared, not just the merged A1, so each must match the
        ' answer's style and alignment.
        For col As Integer = startColNum To endColNum
            If Not IsSameCellStyle(workSheetIndex, 1, col, answerSheetIndex) Then Return False

            ' 配置の一致を検証する
            Dim workCellFormat As CellFormat = WorkDocument.GetCellFormat(workSheetIndex, 1, col, False)
            Dim answerCellFormat As CellFormat = AnswerDocument.GetCellFormat(answerSheetIndex, 1, col, False)

            If Not IsSameAlignment(workCellFormat.Alignment, answerCellFormat.Alignment) Then Return False
        Next

        ' This is reached only when the merge exists and all seven cells matched.
        Return True
    End Function
End Class
