Imports Zalrovan.Mos.Mos2019.Core

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 2.7.3「優勝記録」シートの入力データを見やすい表記(正式名称 第◯回優勝)に変更すること
''' </summary>
Public Class Verifier2_7_3
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    '''<summary>シート名</summary>
    Private Const TargetSheetName As String = "優勝記録"
    ''' <summary>
    ''' Shared template cache, so one list serves every instance of this verifier; it stays Nothing
    ''' until the property below first fills it.
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)

#End Region

    ''' <summary>
    ''' Returns formula templates whose {0} is filled with a row number by String.Format, so one
    ''' text covers every row of the range.
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaBaseList() As List(Of String)
        Get
            ' The list is built on first access only; later calls, from any instance, return the
            ' same list.
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' There is one accepted pattern; row 7 gives PROPER(D7).
                _expectedFormulaBaseList.Add("PROPER(D{0})")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

#Region "内部処理"
    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 2.7.3「優勝記録」シートの入力データを見やすい表記(正式名称 第◯回優勝)に変更すること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        'シートの存在チェック
        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' GetSheetIndex yields -1 for a sheet it cannot find, and the check below relies on that
        ' value.
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' A missing sheet in either file fails.
        If workTargetSheetIndex = -1 OrElse answerTargetSheetIndex = -1 Then Return False


        ' Rows 7 to 33 of column E must each hold the formula for their own row.
        For rowIndex = 7 To 33
            'データに不正が無いことの検証

            Dim workExpectedList As New List(Of String)

            '式の集合を取得する
            For Each expectedFormulaBase In ExpectedFormulaBaseList
                'データを組み立てる
                Dim expectedFormula As String = String.Format(expectedFormulaBase, rowIndex)
                ' For row 12 the template yields PROPER(D12), so each E cell is compared with a
                ' formula that points at the D cell of its own row.
                workExpectedList.Add(expectedFormula)
            Next

            '検証
            If Not IsSameFormulaA1(workTargetSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("E"), answerTargetSheetIndex, workExpectedList) Then Return False
            '２週目から期待値がない（１行約１週を使用するため取得期待値をクリアする）
            workExpectedList.Clear()
        Next

        'フッタが無いことを確認する
        If Not IsSameFormulaA1(workTargetSheetIndex, 34, SpreadsheetDocument.GetColumnNumberFromLetter("E"), answerTargetSheetIndex, Nothing) Then Return False

        ' Reached only when all 27 rows from 7 to 33 matched and row 34 passed the footer check.
        Return True

    End Function

#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
