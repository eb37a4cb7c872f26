' Checks that column G of the target sheet holds the same formulas as the answer workbook, row by
' row.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_2_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "クーポンコード発行用"
    Protected Overrides Function VerifyInner() As Boolean
        '対象シートのindexを取得
        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        Dim targetCol = SpreadsheetDocument.GetColumnNumberFromLetter("G")

        ' Also guards the answer index, since the earlier test covers only the work sheet.
        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        ' Rows 5 through 62 inclusive are compared, and the first differing formula returns False.
        For i = 5 To 62
            If Not IsSameFormulaA1(sheetIndex, i, targetCol, answerSheetIndex, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
