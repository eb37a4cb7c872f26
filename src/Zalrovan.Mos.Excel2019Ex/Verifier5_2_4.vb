' Checks column B, rows 4 through 18, of the 外注管理 sheet against the model answer. For each row it
' accepts an exact-match VLOOKUP of that row's column A in the プロジェクトリスト range that returns the
' range's third column.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_2_4
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const TargetSheetName As String = "外注管理"

    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' FALSE and 0 both request an exact match; the doubled braces are String.Format
                ' escapes, so row 4 yields {VLOOKUP(A4,プロジェクトリスト,3,FALSE)}.
                _expectedFormulaBaseList.Add("VLOOKUP(A{0},プロジェクトリスト,3,FALSE)")
                _expectedFormulaBaseList.Add("VLOOKUP(A{0},プロジェクトリスト,3,0)")
                _expectedFormulaBaseList.Add("{{VLOOKUP(A{0},プロジェクトリスト,3,FALSE)}}")
                _expectedFormulaBaseList.Add("{{VLOOKUP(A{0},プロジェクトリスト,3,0)}}")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property
    Protected Overrides Function VerifyInner() As Boolean
        ''対象シートの判定
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

        '行ごとに条件を確認する
        For currentRow As Integer = 4 To 18
            '数式を確認する
            'この参照元は 作業者、模範解答の のいずれかが 以下いずれかの数式である
            Dim expectedFormulaList As New List(Of String)()
            '期待値のリストに値を追加する
            For Each expectedFormulaBase As String In ExpectedFormulaBaseList
                ' A new list per row fills A{0} with the current row while leaving the shared
                ' templates unchanged.
                expectedFormulaList.Add(String.Format(expectedFormulaBase, currentRow))
            Next
            Dim isSame As Boolean = IsSameFormulaA1(workSheetIndex, currentRow, "B", answerSheetIndex, expectedFormulaList)
            ' Any row that fails ends the check; True is returned only after all 15 rows passed.
            If isSame = False Then Return False
        Next

        Return True
    End Function

End Class
