' For the 年代別 sheet, compares the complete cell style of A1 to A6 in the work document with the
' answer. It then compares their string values over the same range. Any style mismatch ends the
' check before the values are read.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
Public Class Verifier3_2_2
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    '''<summary>シート名</summary>
    Private Const TargetSheetName As String = "年代別"
#End Region

    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the sheet is missing from the work document.
        If workTargetSheetIndex < 0 Then Return False

        'スタイルのチェック
        For rowIndex = 1 To 6
            ' The inner loop runs from A to A, so only one column is visited. Covering more
            ' columns means changing the end letter.
            For ColumnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A") To SpreadsheetDocument.GetColumnNumberFromLetter("A")
                Dim workCellStyle As CellStyle = WorkDocument.GetCellStyle(workTargetSheetIndex, rowIndex, ColumnIndex)
                Dim answerCellStyle As CellStyle = AnswerDocument.GetCellStyle(answerTargetSheetIndex, rowIndex, ColumnIndex)
                ' The first style difference returns False, so the string comparison below runs
                ' only when all six styles match.
                If Not IsSameCellStyleFull(workCellStyle, answerCellStyle) Then Return False
            Next
        Next

        'セルの値チェック
        If Not IsSameString(workTargetSheetIndex, answerTargetSheetIndex, 1, "A", 6, "A", SheetIndexType.RealSheetIndex) Then Return False

        ' This is reached only when both the styles and the values of A1:A6 match.
        Return True

    End Function


End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
