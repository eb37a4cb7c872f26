' Checks that cell G2 on the named sheet holds the expected formula. It compares the cell with the
' same cell in the answer book and with a list of accepted formula strings. That list comes from a
' base list built lazily, and each entry is run through String.Format with the row number before
' use.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 　エキスパートレベル問題 2.5.1 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_5_1
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

    ''' <summary>
    ''' シート名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetSheetName As String = "秋葉原教室"

#End Region

#Region "Field"

    ''' <summary>
    ''' 分離した数式のリスト
    ''' </summary>
    Private _expectedFormulaBaseList As List(Of String)

#End Region

#Region "Property"

    ''' <summary>
    ''' 	 期待値とする数式を分離したリストを取得します。"{" "}"が含まれています。※例：_DATE({1}, {成功}, {3})の場合 -> {1}, {成功}, {3}
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property ExpectedFormulaBaseList() As List(Of String)
        Get
            ' The list is built on first access and kept for the instance, so later calls return
            ' the same list.
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' This entry has no {0} placeholder, so formatting it with the row leaves it as
                ' TODAY().
                _expectedFormulaBaseList.Add("TODAY()")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

#End Region

    ''' <summary>
    ''' 検証を行います。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' 指定されたシートが存在するか
        If targetSheetIndex < 0 Then
            ' Only the work sheet's presence is checked; the answer index is passed on as found.
            Return False
        End If

        Dim column As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("G")
        ' Row 2 is both the row of the checked cell and the value put into {0} in each base entry.
        Dim row As Integer = 2

        ' テンプレートの内容からセットアップやクリーンアップにより変更がないかを判断するための文字列を作成する
        Dim expectedFormulaA1List As New List(Of String)

        ' テンプレート＋動的に変わりうる行番号などを含めた数式を作成する
        For Each formula As String In Me.ExpectedFormulaBaseList()
            ' A base entry such as A{0} would become A2 here, while TODAY() passes through
            ' unchanged.
            expectedFormulaA1List.Add(String.Format(formula, row))
        Next

        ' 対象のセルの数式が期待値と異なる場合にNG
        If (Not Me.IsSameFormulaA1(targetSheetIndex, row, column, answerSheetIndex, expectedFormulaA1List)) Then
            Return False
        End If

        Return True
    End Function

End Class
