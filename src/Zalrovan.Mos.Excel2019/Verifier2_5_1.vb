' Checks the formula in F16 of the "請求書" sheet, giving IsSameFormulaA1 a list of accepted formulas
' along with the answer document.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_5_1
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "請求書"

    ''' <summary>
    ''' Holds four orderings of one calculation, the sum of F14 and F15 multiplied by E16; swapping
    ''' the addends, the factors, or both gives the other three. It is built once on first read and
    ''' shared.
    ''' </summary>
    Private Shared _checkFormulaList As List(Of String)

    '項目 計算結果=数式　請求額(税込) (税率×小計)…
    Private Shared ReadOnly Property CheckFormulaList As List(Of String)

        Get
            If _checkFormulaList Is Nothing Then
                _checkFormulaList = New List(Of String)
                _checkFormulaList.Add("(F14+F15)*E16")
                _checkFormulaList.Add("(F15+F14)*E16")
                _checkFormulaList.Add("E16*(F14+F15)")
                _checkFormulaList.Add("E16*(F15+F14)")
            End If
            Return _checkFormulaList
        End Get
    End Property

    ''' <summary>
    ''' 検証を行います（正解の内容）
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Row index 16 and column F identify F16; no sheet-missing test is made before this call.
        If Not (IsSameFormulaA1(sheetIndex, 16, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex, CheckFormulaList)) Then
            Return False
        End If
        Return True
    End Function
End Class
