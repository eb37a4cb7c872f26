' Compares row 5, columns A to F, of the 試算 sheet with the answer workbook. Each cell's string
' value and A1 formula are both checked, and the first difference returns False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_3
    Inherits AbstractSpreadsheetVerifier

    ' 操作対象のシート名
    Private Const TargetSheetName As String = "試算"

    Protected Overrides Function VerifyInner() As Boolean
        ' シート名から検証対象のシートのインデックスを取得
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' シートが存在しない場合は検証失敗とする。
        If workSheetIdx < 0 Then
            Return False
        End If

        ' 検証対象のセル座標を指定してセル値の検証
        Dim columnNumberIni As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim columnNumberEnd As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("F")

        ' 値の検証
        For columnNumber As Integer = columnNumberIni To columnNumberEnd
            ' Columns A to F give six cells in row 5. For each cell the string is checked before
            ' the formula.
            If Not IsSameString(workSheetIdx, answerSheetIdx, 5, columnNumber) Then
                Return False
            End If
            If Not IsSameFormulaA1(workSheetIdx, 5, columnNumber, answerSheetIdx) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
