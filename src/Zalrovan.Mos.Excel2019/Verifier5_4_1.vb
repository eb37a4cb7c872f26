' Checks that A1:B1 of the named sheet is merged in the work document and that the surrounding
' cells keep the answer's formatting. The merge is found by its exact range, and the check fails
' if it is absent. Every cell in columns A to C and rows 1 to 2 is then compared with the answer
' for alignment, style, font size, fill and font colour, stopping at the first difference.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [売上集計]のA1:B1 セル結合されていること
''' </summary>
Public Class Verifier5_4_1
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' シート名
    ''' </summary>
    Private Const TargetSheetName As String = "売上集計"
    ''' <summary>
    ''' マージ対象セル
    ''' </summary>
    Private Const TargetMergeCell As String = "A1:B1"

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' シート上にマージセルが存在しているか？
        Dim workMerge As MergeCell = WorkDocument.GetMergeCell(workSheetIndex, TargetMergeCell)
        If workMerge Is Nothing Then
            Return False
        End If

        Dim startColumnNumberWork As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        ' The loop runs to column C, so C1 and C2 are compared as well as the merged cells.
        Dim endColumnNumberWork As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("C")
        For columnNumberWork As Integer = startColumnNumberWork To endColumnNumberWork Step 1
            For rowCounter As Integer = 1 To 2 Step 1
                ' セルの配置の一致チェック
                If Not IsSameCellAlignment(workSheetIndex, rowCounter, columnNumberWork, answerSheetIndex) Then
                    Return False
                End If
                ' セルのスタイルの一致チェック
                If Not IsSameCellStyle(workSheetIndex, rowCounter, columnNumberWork, answerSheetIndex) Then
                    Return False
                End If
                ' セルのフォントサイズの一致チェック
                If Not IsSameCellFontSize(workSheetIndex, rowCounter, columnNumberWork, answerSheetIndex) Then
                    Return False
                End If
                ' セルの塗りつぶしの一致チェック
                If Not IsSameCellFill(workSheetIndex, rowCounter, SpreadsheetDocument.GetColumnLetterFromNumber(columnNumberWork), answerSheetIndex) Then
                    Return False
                End If
                ' セルのフォントの色チェック
                If Not IsSameCellFontColor(workSheetIndex, rowCounter, SpreadsheetDocument.GetColumnLetterFromNumber(columnNumberWork), answerSheetIndex) Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

End Class
