Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Passes when each formula in F6:F37 on the analysis sheet matches the expected
''' structured-reference formula, and when F38 and G37 hold the same values as the answer.
''' </summary>
Public Class Verifier2_6_4
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "緑町注文数分析"

    ''' <summary>
    ''' The formula has no {0} placeholder, so String.Format leaves it unchanged. The same formula
    ''' is expected on every row, with @ selecting the current row.
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)

    ''' <summary>
    ''' 検証に使う正しい数式を作成します
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)

        Get
            ' The list is built once, on first read, and kept in a Shared field, so every instance
            ' of this class reuses the same list.
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                _expectedFormulaBaseList.Add("COUNTBLANK(緑町注文数[@[3月3日]:[3月31日]])")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Both workbooks must contain the sheet, and -1 from either lookup fails at once.
        If (workSheetIndex = -1) OrElse (answerSheetIndex = -1) Then
            Return False
        End If
        'F列（6～37行目）の数式
        For RowIdx As Integer = 6 To 37
            ' A fresh list is built from the base list for each row. With a single base entry,
            ' each of the 32 rows from 6 to 37 gets a one-item list.
            Dim formulaList As New List(Of String)
            For Each formulaBase As String In ExpectedFormulaBaseList
                formulaList.Add(String.Format(formulaBase, RowIdx))
            Next
            ' Column F is passed as its number, together with the answer sheet index and the list
            ' of accepted formulas, and the first row that fails ends the check.
            If Not IsSameFormulaA1(workSheetIndex, RowIdx, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex, formulaList) Then
                Return False
            End If
            formulaList.Clear()
        Next

        'F38セルの値
        If Not IsSameString(workSheetIndex, answerSheetIndex, 38, SpreadsheetDocument.GetColumnNumberFromLetter("F")) Then
            Return False
        End If

        'G37セルの値
        If Not IsSameString(workSheetIndex, answerSheetIndex, 37, SpreadsheetDocument.GetColumnNumberFromLetter("G")) Then
            Return False
        End If
        Return True

    End Function
End Class
