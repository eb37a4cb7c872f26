' Checks that A1:G1 on the target sheet has been merged and that each cell in row 1 from A to G
' matches the answer in cell style and alignment. The merge test runs first, so an unmerged sheet
' fails before any format is read.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_3_1
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "2月売上記録"
    Private Const TargetAddress = "A1:G1"

    Protected Overrides Function VerifyInner() As Boolean
        '対象シートのindexを取得
        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        If WorkDocument.GetMergeCell(sheetIndex, TargetAddress) Is Nothing Then
            Return False
        End If

        'A1:G1のセル書式をチェックする
        For columnIdx = SpreadsheetDocument.GetColumnNumberFromLetter("A") To SpreadsheetDocument.GetColumnNumberFromLetter("G")
            If Not IsSameCellStyle(sheetIndex, 1, columnIdx, answerSheetIndex) Then
                Return False
            End If

            ' The formats are fetched apart from IsSameCellStyle so their Alignment elements can
            ' be compared directly.
            Dim workCellFormat = WorkDocument.GetCellFormat(sheetIndex, 1, columnIdx, False)
            Dim answerCellFormat = AnswerDocument.GetCellFormat(answerSheetIndex, 1, columnIdx, False)
            ''横位置の設定をチェック
            If Not IsSameAlignment(workCellFormat.Alignment, answerCellFormat.Alignment) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
