' Checks rows 4 through 12 of the 予定表 sheet against the model answer. Column A must hold a
' reference to the same row's column C on the プロジェクト sheet. Column B must carry the m/d;@ number
' format and pass IsSameFormulaA1 with no expected list. After the loop, cell C4 is checked the
' same way, and the first failing check returns False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_2_1
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const TargetSheetName As String = "予定表"

    Private Shared _expectedNumberFormats As List(Of String)
    Private ReadOnly Property ExpectedNumberFormats As List(Of String)
        Get
            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New List(Of String)
                _expectedNumberFormats.Add("m/d;@")
            End If
            Return _expectedNumberFormats
        End Get
    End Property
    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' Filled per row, so for row 9 this becomes プロジェクト!C9.
                _expectedFormulaBaseList.Add("プロジェクト!C{0}")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property
    Protected Overrides Function VerifyInner() As Boolean
        ''対象シートを取得する
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

        '行ごとに条件を確認する
        For currentRow As Integer = 4 To 12
            '数式を確認する
            'この参照元は 作業者、模範解答の のいずれかが 以下いずれかの数式である
            Dim expectedFormulaList As New List(Of String)()
            '期待値のリストに値を追加する
            For Each expectedFormulaBase As String In ExpectedFormulaBaseList
                expectedFormulaList.Add(String.Format(expectedFormulaBase, currentRow))
            Next
            Dim isSame As Boolean = IsSameFormulaA1(workSheetIndex, currentRow, "A", answerSheetIndex, expectedFormulaList)
            If isSame = False Then Return False

            '数値の書式設定を確認する
            Dim ColumnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("B")
            isSame = IsSameCellStyle(workSheetIndex, currentRow, ColumnNumber, answerSheetIndex, ExpectedNumberFormats, False)
            If isSame = False Then Return False
            ' Nothing is passed as the expected list, so column B, like C4 below, is compared
            ' without any of this class's formula templates.
            isSame = IsSameFormulaA1(workSheetIndex, currentRow, "B", answerSheetIndex, Nothing)
            If isSame = False Then Return False
        Next
        'C4 セルの数式を確認する
        Dim isSameB As Boolean = IsSameFormulaA1(workSheetIndex, 4, "C", answerSheetIndex, Nothing)
        If isSameB = False Then Return False
        Return True
    End Function

End Class
