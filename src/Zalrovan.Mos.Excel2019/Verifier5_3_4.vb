' Checks a pass/fail IF formula in column E of the named sheet, together with the formatting of
' each of those cells, and then checks neighbouring cells for stray entries. For rows 3 to 24, a
' shared list of templates with a {0} row placeholder is expanded for the row. Rows 3 and 24 are
' compared against the answer without accepted formulas, while every other row must match one of
' the variants. Each row must also match the answer in alignment, style, font size, fill and font
' colour. Finally, D23 and F23 are compared against the answer both as formulas and as text.
Imports System.Collections.Generic
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [修了テスト成績]のE4:E23 に合否を判定する数式が入力されていることをチェックする
''' </summary>
Public Class Verifier5_3_4
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' シート
    ''' </summary>
    Private Const TargetSheetName As String = "修了テスト成績"

    ''' <summary>
    ''' 正解の数式リスト
    ''' </summary>
    Private Shared _expectedFormulaList As List(Of String)
    ''' <summary>
    ''' 正解の数式リストの取得
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                ' There are ten variants: either operand order, with or without inner parentheses,
                ' the >=140 test or its inverse <140 with the results swapped, and a SUM(B:C)
                ' form. For row 5, the first template yields IF((B5+C5)>=140,"合格","再試").
                _expectedFormulaList.Add("IF((B{0}+C{0})>=140," & """合格""" & ","""  & "再試"""  & ")")
                _expectedFormulaList.Add("IF((C{0}+B{0})>=140," & """合格""" & ","""  & "再試"""  & ")")
                _expectedFormulaList.Add("IF((B{0}+C{0})<140," & """再試""" & ","""  & "合格"""  & ")")
                _expectedFormulaList.Add("IF((C{0}+B{0})<140," & """再試""" & ","""  & "合格"""  & ")")
                _expectedFormulaList.Add("IF(B{0}+C{0}>=140," & """合格""" & ","""  & "再試"""  & ")")
                _expectedFormulaList.Add("IF(C{0}+B{0}>=140," & """合格""" & ","""  & "再試"""  & ")")
                _expectedFormulaList.Add("IF(B{0}+C{0}<140," & """再試""" & ","""  & "合格"""  & ")")
                _expectedFormulaList.Add("IF(C{0}+B{0}<140," & """再試""" & ","""  & "合格"""  & ")")
                _expectedFormulaList.Add("IF(SUM(B{0}:C{0})>=140," & """合格""" & ","""  & "再試"""  & ")")
                _expectedFormulaList.Add("IF(SUM(B{0}:C{0})<140," & """再試""" & ","""  & "合格"""  & ")")
            End If
            Return _expectedFormulaList
        End Get
    End Property

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        ' The formula, alignment, style and font size checks take this column number, while the
        ' fill and font colour checks take the letter "E".
        Dim columnNumberWork As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("E")
        ' The work index was already tested above, so this adds the test on the answer index,
        ' which the comparisons below also use.
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        For rowCounter As Integer = 3 To 24 Step 1
            Dim rowFormulaList As New List(Of String)
            For Each expectedFormula In ExpectedFormulaList
                rowFormulaList.Add(String.Format(expectedFormula, rowCounter))
            Next

            ' 行3および24は初期値("")が設定されているため数式をチェックしない
            If rowCounter = 3 Or rowCounter = 24 Then
                ' No accepted list is passed here, so these rows are judged by the answer
                ' document's cell alone.
                If Not IsSameFormulaA1(workSheetIndex, rowCounter, columnNumberWork, answerSheetIndex) Then
                    Return False
                End If
            Else
                If Not IsSameFormulaA1(workSheetIndex, rowCounter, columnNumberWork, answerSheetIndex, rowFormulaList) Then
                    Return False
                End If
            End If

            ' Formatting must match on every row in the loop, including rows 3 and 24.
            If Not IsSameCellAlignment(workSheetIndex, rowCounter, columnNumberWork, answerSheetIndex) Then
                Return False
            End If
            If Not IsSameCellStyle(workSheetIndex, rowCounter, columnNumberWork, answerSheetIndex) Then
                Return False
            End If
            If Not IsSameCellFontSize(workSheetIndex, rowCounter, columnNumberWork, answerSheetIndex) Then
                Return False
            End If
            If Not IsSameCellFill(workSheetIndex, rowCounter, "E", answerSheetIndex) Then
                Return False
            End If
            If Not IsSameCellFontColor(workSheetIndex, rowCounter, "E", answerSheetIndex) Then
                Return False
            End If
        Next
        '余分なセルに入力されていないかを確認する
        If Not IsSameFormulaA1(workSheetIndex, 23, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex) Then
            Return False
        End If
        If Not IsSameString(workSheetIndex, answerSheetIndex, 23, SpreadsheetDocument.GetColumnNumberFromLetter("F"), SheetIndexType.Answer) Then
            Return False
        End If
        If Not IsSameFormulaA1(workSheetIndex, 23, SpreadsheetDocument.GetColumnNumberFromLetter("D"), answerSheetIndex) Then
            Return False
        End If
        If Not IsSameString(workSheetIndex, answerSheetIndex, 23, SpreadsheetDocument.GetColumnNumberFromLetter("D"), SheetIndexType.Answer) Then
            Return False
        End If

        Return True
    End Function
End Class
