' Checks that column G of a sheet in the work workbook has the same formulas as the answer
' workbook in rows 5 to 62.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 列間をコピーして貼り付けができているか検証する
''' </summary>
Public Class Verifier1_2_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "クーポンコード発行用"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        Dim startColNum As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("G")

        ' 列間がコピーされているか
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False
        ' IsSameFormulaA1 is given one row and column for both sheets, so cell G5 is compared with
        ' G5, G6 with G6, and so on. The first mismatch returns False.
        For i As Integer = 5 To 62
            If Not IsSameFormulaA1(workSheetIndex, i, startColNum, answerSheetIndex, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
