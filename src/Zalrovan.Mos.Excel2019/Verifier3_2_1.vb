' Compares the conditional formatting of the 売上記録 sheet with the answer. VerifyInner requires the
' range G4:G88 to match. VerifyInnerMistake checks the single cells next to that range, G3, F4, H4
' and G89, so formatting on those cells must also match the answer. Both methods fail when the
' work sheet is missing.
Imports Zalrovan.Mos.Mos2019.Core

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 3.2.1 「売上記録」シートに条件付き書式が設定されていること
''' </summary>
Public Class Verifier3_2_1
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    ''' <summary>処理対象のシート名</summary>
    Private Const TargetSheetName As String = "売上記録"

    ''' <summary>条件付き書式の対象範囲</summary>
    Private Const TargetAddress As String = "G4:G88"
#End Region

#Region "内部処理"
    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 3.2.1 「売上記録」シートに条件付き書式が設定されていること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the work document has no such sheet.
        If workTargetSheetIndex < 0 Then Return False

        ' The last argument is passed as Nothing. The range address is given as text rather than
        ' as row and column numbers.
        If Not IsSameConditionalFormatting(workTargetSheetIndex, TargetAddress, answerTargetSheetIndex, Nothing) Then Return False

        Return True
    End Function

    '---------------------------------------------------------------------
    '   内部処理関数 Mistake
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 3.2.1 「売上記録」シートに条件付き書式が設定されていること (排除課題)
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' The work sheet must exist before any neighbouring cell is compared.
        If workTargetSheetIndex < 0 Then Return False

        '対象範囲の周囲のセルのチェック
        If Not IsSameConditionalFormatting(workTargetSheetIndex, "G3", answerTargetSheetIndex, Nothing) Then Return False
        ' F4 and H4 sit to the left and right of the first row of the range. G3, checked just
        ' above, sits directly over it.
        If Not IsSameConditionalFormatting(workTargetSheetIndex, "F4", answerTargetSheetIndex, Nothing) Then Return False
        If Not IsSameConditionalFormatting(workTargetSheetIndex, "H4", answerTargetSheetIndex, Nothing) Then Return False
        ' G89 is one row below G88, the last row of the range.
        If Not IsSameConditionalFormatting(workTargetSheetIndex, "G89", answerTargetSheetIndex, Nothing) Then Return False

        ' This is reached only when all four neighbouring cells match the answer's conditional
        ' formatting.
        Return True
    End Function
#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
