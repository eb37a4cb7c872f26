' Verifies the "ランキング分析" sheet by comparing cell styles between the work document and the answer
' document. VerifyInner returns False when either document lacks the sheet or any compared cell
' differs.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_4_1
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "ランキング分析"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        'シート確認
        If (sheetIndex = -1) OrElse (answerSheetIndex = -1) Then
            Return False
        End If

        'セル範囲確認
        Dim beginColumn As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("E")
        Dim endColumn As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("G")
        Dim rowIndex As Integer = 1
        ' The letters E and G become the numeric loop bounds, so columns E, F and G are visited in
        ' order at row index 1, and the first style mismatch ends the check.
        For columnIndex As Integer = beginColumn To endColumn
            If Not IsSameCellStyle(sheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
