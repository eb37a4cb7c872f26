' Checks the calculated-column formulas of the table at A4:H26 on the セール商品リスト sheet. The columns
' of the work and answer tables are paired by position. A column with no formula in the answer
' must also have none in the work file. A column that has one passes when the work formula text
' equals the answer's or appears in a fixed list of equivalent rewrites.
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_7_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "セール商品リスト"
    Private Const TargetAddress As String = "A4:H26"

    ''' <summary>
    ''' The backing field is shared, so the list is built on first access and then reused by every
    ''' instance.
    ''' </summary>
    Private Shared _expectedFormulaList As List(Of String)
    ''' <summary>
    ''' Holds alternative spellings of the same formula using the structured references as written:
    ''' the factors in either order, subtraction forms, and 100% in place of 1. Matching is exact
    ''' text, so a variant with extra spaces is not accepted.
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaList() As List(Of String)
        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]*(1-セール商品一覧[[#This Row],[割引率]])")
                _expectedFormulaList.Add("(1-セール商品一覧[[#This Row],[割引率]])*セール商品一覧[[#This Row],[定価]]")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]-(セール商品一覧[[#This Row],[割引率]]*セール商品一覧[[#This Row],[定価]])")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]-(セール商品一覧[[#This Row],[定価]]*セール商品一覧[[#This Row],[割引率]])")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]-セール商品一覧[[#This Row],[割引率]]*セール商品一覧[[#This Row],[定価]]")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]-セール商品一覧[[#This Row],[定価]]*セール商品一覧[[#This Row],[割引率]]")
                _expectedFormulaList.Add("セール商品一覧[[#This Row],[定価]]*(100%-セール商品一覧[[#This Row],[割引率]])")
                _expectedFormulaList.Add("(100%-セール商品一覧[[#This Row],[割引率]])*セール商品一覧[[#This Row],[定価]]")
            End If
            Return _expectedFormulaList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        Dim workTables As List(Of Table) = WorkDocument.GetTables(workSheetIndex)
        ' The table is found by its exact reference string, so a table resized beyond A4:H26 is
        ' not found and the check fails.
        Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If workTable Is Nothing Then Return False

        Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable As Table = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        Dim workColumns As IEnumerable(Of TableColumn) = workTable.TableColumns.Elements(Of TableColumn)
        Dim answerColumns As IEnumerable(Of TableColumn) = answerTable.TableColumns.Elements(Of TableColumn)

        ' Differing column counts fail before pairing. This also keeps ElementAt within range for
        ' the answer columns.
        If workColumns.Count <> answerColumns.Count Then Return False

        For columnIndex = 0 To workColumns.Count - 1

            Dim workFormula As CalculatedColumnFormula = workColumns.ElementAt(columnIndex).CalculatedColumnFormula
            Dim answerFormula As CalculatedColumnFormula = answerColumns.ElementAt(columnIndex).CalculatedColumnFormula

            If answerColumns.ElementAt(columnIndex).CalculatedColumnFormula Is Nothing Then
                If Not workColumns.ElementAt(columnIndex).CalculatedColumnFormula Is Nothing Then
                    Return False
                End If
                Continue For
            End If

            If workColumns.ElementAt(columnIndex).CalculatedColumnFormula Is Nothing Then
                Return False
            End If

            Dim workFormulaValue As String = workFormula.InnerText
            Dim answerFormulaValue As String = answerFormula.InnerText

            ' For example, if the answer stores the first listed form and the work file stores the
            ' second, the texts differ but the list lookup below accepts the column.
            If workFormulaValue = answerFormulaValue Then Continue For

            If ExpectedFormulaList.Contains(workFormulaValue) Then
                Continue For
            End If

            Return False

        Next

        Return True

    End Function

End Class
