' Checks the single formula in cell C7 of the 満期返戻金計算 sheet against the model answer, accepting
' any of four FV spellings from a shared list built once on first use.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_1_4
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const TargetSheetName As String = "満期返戻金計算"

    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' The fourth FV argument is either left empty or written as 0, and each form also
                ' appears in braces. This list is passed without String.Format, so single braces
                ' are literal here; adding a {0} placeholder would require doubling them.
                _expectedFormulaBaseList.Add("FV(C6/12,C5*12,C4,,1)")
                _expectedFormulaBaseList.Add("FV(C6/12,C5*12,C4,0,1)")
                _expectedFormulaBaseList.Add("{FV(C6/12,C5*12,C4,,1)}")
                _expectedFormulaBaseList.Add("{FV(C6/12,C5*12,C4,0,1)}")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        '対象シートの判定
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

        Dim RowIndex As Integer = 7
        '数式を確認する
        'この参照元は 作業者、模範解答の のいずれかが 以下いずれかの数式である
        Dim isSame As Boolean = IsSameFormulaA1(workSheetIndex, RowIndex, "C", answerSheetIndex, ExpectedFormulaBaseList)
        If isSame = False Then Return False

        Return True
    End Function

End Class
