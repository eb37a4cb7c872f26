' Checks column C, row indexes 2 to 16, of the "ランキング分析" sheet. VerifyInner requires each cell's
' formula to match the answer document's in A1 form, while VerifyInnerMistake compares the same
' fifteen cells as strings instead. Either returns False at the first cell that differs or when
' the work sheet is missing.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_4_3
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "ランキング分析"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False
        ' cIdx is the numeric index of column C, reused for every row of the loop.
        Dim cIdx As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("C")

        'シート確認
        If (workSheetIndex = -1) OrElse (answerSheetIndex = -1) Then
            Return False
        End If

        'C列の数式確認（2～16行目）
        For rowIndex As Integer = 2 To 16
            If Not IsSameFormulaA1(workSheetIndex, rowIndex, cIdx, answerSheetIndex) Then
                Return False
            End If
        Next
        Return True

    End Function
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        Dim cIdx As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("C")
        'C列の値確認（2～16行目）
        For rowIndex As Integer = 2 To 16
            If Not IsSameString(workSheetIndex, answerSheetIndex, rowIndex, cIdx) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
