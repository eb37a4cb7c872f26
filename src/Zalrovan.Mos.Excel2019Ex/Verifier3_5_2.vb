' Checks the table whose reference is exactly A3:K30 on the 9月公演チケット予約 sheet. Its columns are
' paired with the answer table's by position. For each pair, either both lack a calculated column
' formula, or the work formula equals the answer's or appears in the accepted list; otherwise the
' check fails. After all columns pass, the cell styles of J3 through J31 must match the answer
' sheet's.
Imports System.Collections.Generic
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_5_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "9月公演チケット予約"
    Private Const TargetAddress As String = "A3:K30"

    Private Shared _expectedFormulaList As List(Of String)

    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                ' Adds 10 working days to the 予約日 of the same row, treating the dates in C2:D2 as
                ' holidays.
                _expectedFormulaList.Add("WORKDAY(チケット予約_9月[[#This Row],[予約日]],10,$C$2:$D$2)")
            End If
            Return _expectedFormulaList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' The table is matched on its exact reference text, so a table resized to another range is
        ' not found, and the check fails.
        Dim workTable As Table = Me.WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTable As Table = Me.AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        ' Only the work table is tested for Nothing before its columns are read.
        If workTable Is Nothing Then Return False
        Dim workCols As IEnumerable(Of TableColumn) = workTable.TableColumns.Elements(Of TableColumn)
        Dim answerCols As IEnumerable(Of TableColumn) = answerTable.TableColumns.Elements(Of TableColumn)
        ' A different number of columns fails at once, since the columns are paired by index.
        If Not workCols.Count = answerCols.Count Then Return False
        ' Column i of the work table is compared with column i of the answer table.
        For i As Integer = 0 To workCols.Count - 1
            Dim workCalcFormula As CalculatedColumnFormula = workCols(i).CalculatedColumnFormula
            Dim answerCalcFormula As CalculatedColumnFormula = answerCols(i).CalculatedColumnFormula
            ' Both without a formula: skip. Only one side has a formula: fail. Both have formulas:
            ' compare the text.
            If answerCols(i).CalculatedColumnFormula Is Nothing Then
                If workCols(i).CalculatedColumnFormula IsNot Nothing Then
                    'NG
                    Return False
                Else
                    'この場合は何もしない（数式が存在しないというテーブルを定義したときに検証する）
                End If
            Else
                If workCols(i).CalculatedColumnFormula Is Nothing Then
                    'NG
                    Return False
                Else
                    Dim workCalcFormulaText As String = workCalcFormula.InnerText
                    Dim answerCalcFormulaText As String = answerCalcFormula.InnerText
                    ' The empty branch means an exact match with the answer passes; an accepted
                    ' alternative passes through the ElseIf below.
                    If workCalcFormulaText = answerCalcFormulaText Then
                    ElseIf ExpectedFormulaList.Contains(workCalcFormulaText) Then
                        '考えうる式の場合は良しとする
                    Else
                        Return False
                    End If

                End If

            End If
        Next

        ' 書式の検査
        For row As Integer = 3 To 31
            ' Covers J3 through J31, one row past the bottom of the table's A3:K30 reference.
            If Not Me.IsSameCellStyle(workSheetIndex, row, SpreadsheetDocument.GetColumnNumberFromLetter("J"), answerSheetIndex) Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
