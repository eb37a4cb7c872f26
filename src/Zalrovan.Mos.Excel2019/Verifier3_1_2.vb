' Checks that column L of 物件一覧 holds, for rows 5 to 48, a RIGHT formula that takes the last
' character of the column A value in the same row. Templates are filled with each row number, and
' the resulting formula texts go to IsSameFormulaA1 together with the answer sheet index. Rows 5
' and 49 are then checked again in the form that has no answer sheet.
Imports Zalrovan.Mos.Mos2019.Core


'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
Public Class Verifier3_1_2
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    ''' <summary>処理対象のシート名</summary>
    Private Const TargetSheetName As String = "物件一覧"

    ''' <summary>
    ''' The two templates differ only in the explicit length of 1. RIGHT with no count takes one
    ''' character, so both forms return the same result.
    ''' </summary>
    Private Const ExpectedFormula1 As String = "RIGHT(A{0},1)"
    Private Const ExpectedFormula2 As String = "RIGHT(A{0})"

    Private Shared _expectedFormulaBaseList As List(Of String)
#End Region

    Private ReadOnly Property ExpectedFormulaBaseList() As List(Of String)
        Get
            ' The list is built once, stored in the shared field, and reused by later instances.
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                _expectedFormulaBaseList.Add(ExpectedFormula1)
                _expectedFormulaBaseList.Add(ExpectedFormula2)
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property
#Region "内部処理"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Stops at once when the work document has no sheet with this name.
        If workTargetSheetIndex < 0 Then Return False

        For index As Integer = 5 To 48

            Dim expectedFormulaList As New List(Of String)
            For Each expectedFormulaBase In ExpectedFormulaBaseList
                ' For example, row 7 gives RIGHT(A7,1) and RIGHT(A7).
                Dim expectedFormula As String = String.Format(expectedFormulaBase, index)
                expectedFormulaList.Add(expectedFormula)
            Next

            'セルの値を検証する
            If Not IsSameFormulaA1(workTargetSheetIndex, index,
                                   SpreadsheetDocument.GetColumnNumberFromLetter("L"),
                                   answerTargetSheetIndex, expectedFormulaList) Then Return False
        Next

        'フッターのチェック
        If Not IsSameFormulaA1(workTargetSheetIndex, 5, SpreadsheetDocument.GetColumnNumberFromLetter("L"), Nothing, SheetIndexType.RealSheetIndex) Then Return False
        ' Row 49 lies just below the last checked row, 48; row 5 is the first.
        If Not IsSameFormulaA1(workTargetSheetIndex, 49, SpreadsheetDocument.GetColumnNumberFromLetter("L"), Nothing, SheetIndexType.RealSheetIndex) Then Return False

        ' This is reached only when all 44 rows and both edge checks pass.
        Return True
    End Function

#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
