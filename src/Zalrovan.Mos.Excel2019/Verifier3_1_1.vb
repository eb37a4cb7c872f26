' Checks that column F of 物件一覧 holds, in every row from 5 to 48, an IF formula that marks ○ when
' column E is 5 or less. For each row, the formula templates are filled with the row number, and
' the formula in the work cell is compared against that set of accepted texts and against the
' answer sheet. Two more calls then check rows 5 and 49 of column F in a second form that has no
' answer sheet.
Imports Zalrovan.Mos.Mos2019.Core

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 3.1.1 「物件一覧」シートのデータを使用し、条件を満たす物件の評価マークが入力されていること
''' </summary>
Public Class Verifier3_1_1
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    ''' <summary>表計算シートのシート名</summary>
    Private Const TargetSheetName As String = "物件一覧"
    ''' <summary>
    ''' Holds the formula templates shared by all instances. {0} is replaced with the row number.
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)
#End Region

    Private ReadOnly Property ExpectedFormulaBaseList() As List(Of String)
        Get
            ' Accepts two spellings of the same test, E<=5 and 5>=E. Both give ○ or an empty
            ' string. The list is cached in the shared field even though this property belongs to
            ' the instance.
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                _expectedFormulaBaseList.Add("IF(E{0}<=5,""○"","""")")
                _expectedFormulaBaseList.Add("IF(5>=E{0},""○"","""")")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
#Region "内部処理"
    ''' <summary>
    ''' 3.1.1 「物件一覧」シートのデータを使用し、条件を満たす物件の評価マークが入力されていること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the sheet was not found in the work document. The answer index is
        ' not tested here.
        If workTargetSheetIndex < 0 Then Return False

        ' Rows 5 to 48 are inclusive, so 44 rows are checked.
        For index As Integer = 5 To 48

            Dim expectedFormulaList As New List(Of String)
            For Each expectedFormulaBase In ExpectedFormulaBaseList
                ' For example, row 12 gives IF(E12<=5,"○","") and IF(5>=E12,"○","").
                Dim expectedFormula As String = String.Format(expectedFormulaBase, index)
                expectedFormulaList.Add(expectedFormula)
            Next

            'セルの値を検証する
            If Not IsSameFormulaA1(workTargetSheetIndex, index, "F", answerTargetSheetIndex, expectedFormulaList) Then Return False
            expectedFormulaList.Clear()
        Next

        'フッターのチェック
        If Not IsSameFormulaA1(workTargetSheetIndex, 5, SpreadsheetDocument.GetColumnNumberFromLetter("F"), Nothing, SheetIndexType.RealSheetIndex) Then Return False
        ' Row 49 is one past the last formula row; row 5, checked just above, is the first. Both
        ' calls give a numeric column and pass Nothing where the answer index would go.
        If Not IsSameFormulaA1(workTargetSheetIndex, 49, SpreadsheetDocument.GetColumnNumberFromLetter("F"), Nothing, SheetIndexType.RealSheetIndex) Then Return False

        Return True
    End Function
#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
