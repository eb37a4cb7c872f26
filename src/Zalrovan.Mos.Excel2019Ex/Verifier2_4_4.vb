' Checks grouping on the class-score sheet by comparing it with the answer book in four stages,
' stopping at the first mismatch. The stages are the row outline level from sheetFormatPr, then
' each column element's range, width, hidden and collapsed attributes, then each row's hidden and
' collapsed flags, and last the formulas in a fixed grid of cells. Column and row elements are
' paired by position, so both books must list them in the same order and number. All lookups use
' the work-sheet index for the work book and the answer-sheet index for the answer book.
Imports System.Linq
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパート問題 2.4.4 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_4_4
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

    ''' <summary>
    ''' シート名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SheetName As String = "クラス別成績"

#End Region

#Region "検証メソッド"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        ' シートのindexを取得
        Dim targetSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(SheetName)
        ' A negative index means the work book has no sheet by this name, which fails at once.
        If (targetSheetIndex < 0) Then
            Return False
        End If

        ' グループ化の再表示、再表示ボタン
        Dim workSheetFormatProperties As DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties = _
            Me.WorkDocument.GetWorkSheet(targetSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties).FirstOrDefault()
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(SheetName)
        Dim answerSheetFormatProperties As DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties = _
            Me.AnswerDocument.GetWorkSheet(answerSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties).FirstOrDefault()

        ' A work sheet with no sheetFormatPr element, or one without an outlineLevelRow attribute,
        ' has no row grouping recorded and fails before its Value is read.
        If (workSheetFormatProperties Is Nothing OrElse workSheetFormatProperties.OutlineLevelRow Is Nothing) Then
            Return False
        End If

        ' The deepest row outline level must equal the answer's exactly; e.g. level 2 against an
        ' answer of 1 fails.
        If (Not answerSheetFormatProperties.OutlineLevelRow.Value.Equals(workSheetFormatProperties.OutlineLevelRow.Value)) Then
            Return False
        End If

        ' 非表示の列の数
        Dim workSheetColumns As DocumentFormat.OpenXml.Spreadsheet.Columns = _
            Me.WorkDocument.GetWorkSheet(targetSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.Columns).FirstOrDefault()
        Dim answerSheetColumns As DocumentFormat.OpenXml.Spreadsheet.Columns = _
            Me.AnswerDocument.GetWorkSheet(answerSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.Columns).FirstOrDefault()
        ' With no cols element, no column can be hidden or grouped, so the sheet fails.
        If (workSheetColumns Is Nothing) Then
            Return False
        End If

        Dim workSheetColumnList As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Column) = workSheetColumns.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Column)
        Dim answerSheetColumnList As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Column) = answerSheetColumns.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Column)

        ' Column elements are paired by position, so both books need the same number of them; e.g.
        ' 3 against 4 fails without any attribute being compared.
        If (workSheetColumnList.Count <> answerSheetColumnList.Count) Then
            Return False
        Else
            For i As Integer = 0 To workSheetColumnList.Count - 1
                Dim workSheetColumn As DocumentFormat.OpenXml.Spreadsheet.Column = workSheetColumnList(i)
                Dim answerSheetColumn As DocumentFormat.OpenXml.Spreadsheet.Column = answerSheetColumnList(i)
                ' Each attribute pair goes through IsSameVal_OpenXmlSimpleType with no expected
                ' value, and the first differing attribute ends the check.
                If (Not Me.IsSameVal_OpenXmlSimpleType(workSheetColumn.Min, answerSheetColumn.Min, Nothing)) Then
                    Return False
                End If
                If (Not Me.IsSameVal_OpenXmlSimpleType(workSheetColumn.Max, answerSheetColumn.Max, Nothing)) Then
                    Return False
                End If
                If (Not Me.IsSameVal_OpenXmlSimpleType(workSheetColumn.CustomWidth, answerSheetColumn.CustomWidth, Nothing)) Then
                    Return False
                End If
                If (Not Me.IsSameVal_OpenXmlSimpleType(workSheetColumn.Hidden, answerSheetColumn.Hidden, Nothing)) Then
                    Return False
                End If
                If (Not Me.IsSameVal_OpenXmlSimpleType(workSheetColumn.Collapsed, answerSheetColumn.Collapsed, Nothing)) Then
                    Return False
                End If
                If (Not Me.IsSameVal_OpenXmlSimpleType(workSheetColumn.CustomWidth, answerSheetColumn.CustomWidth, Nothing)) Then
                    Return False
                End If
            Next
        End If

        ' 非表示の行の数
        Dim workSheetData As DocumentFormat.OpenXml.Spreadsheet.SheetData = _
           Me.WorkDocument.GetWorkSheet(targetSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetData).FirstOrDefault()
        Dim answerSheetData As DocumentFormat.OpenXml.Spreadsheet.SheetData = _
            Me.AnswerDocument.GetWorkSheet(answerSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetData).FirstOrDefault()

        ' Every row element in sheetData is paired by position, not only the hidden ones, so the
        ' row element counts must match as well.
        Dim workSheetRows As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Row) = workSheetData.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row)
        Dim answerSheetRows As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Row) = answerSheetData.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Row)

        If (workSheetRows.Count <> answerSheetRows.Count) Then
            Return False
        Else
            For i As Integer = 0 To workSheetRows.Count - 1
                Dim workSheetRow As DocumentFormat.OpenXml.Spreadsheet.Row = workSheetRows(i)
                Dim answerSheetRow As DocumentFormat.OpenXml.Spreadsheet.Row = answerSheetRows(i)

                ' Together, the hidden and collapsed flags record rows that a group has folded
                ' away.
                If (Not Me.IsSameVal_OpenXmlSimpleType(workSheetRow.Hidden, answerSheetRow.Hidden, Nothing)) Then
                    Return False
                End If

                If (Not Me.IsSameVal_OpenXmlSimpleType(workSheetRow.Collapsed, answerSheetRow.Collapsed, Nothing)) Then
                    Return False
                End If

            Next
        End If

        ' セルの数式
        Dim columnNames() As String = {"E", "G", "I", "J"}
        ' Four columns by five rows gives 20 cells whose formulas must match the answer, checked
        ' column by column.
        Dim rows() As Integer = {29, 56, 81, 108, 109}
        For Each columnName As String In columnNames
            ' Each letter is turned into a column number once, outside the row loop.
            Dim column As Integer = SpreadsheetDocument.GetColumnNumberFromLetter(columnName)
            For Each row In rows
                If (Not Me.IsSameFormulaA1(targetSheetIndex, row, column, answerSheetIndex, Nothing)) Then
                    Return False
                End If
            Next
        Next

        ' Reaching this point means the outline level, the column and row attributes and all 20
        ' formulas matched.
        Return True

    End Function

#End Region

End Class
