' Checks formatting of the block A14:D18 on sheet 案内. VerifyInner walks it column by column and
' row by row. All 20 cells must match the answer workbook in full cell style and in font.
' VerifyInnerMistake requires header row 14 and last row 18 in columns B and C to match in fill.
' It fails if the work sheet puts a Style on column B or C as a whole.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_2_3
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "案内"

    ''' <summary>
    ''' Shared lazily built list of the two columns whose whole-column style is tested.
    ''' </summary>
    Private Shared _checkColumnList As List(Of String)
    Private Shared ReadOnly Property checkColumnList As List(Of String)
        Get
            If _checkColumnList Is Nothing Then
                _checkColumnList = New List(Of String)
                _checkColumnList.Add("B")
                _checkColumnList.Add("C")
            End If
            Return _checkColumnList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        ''A14:D18範囲のフォントチェック
        Dim startColumnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim endColumnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")

        ' The outer loop runs over columns, so A14 to A18 are checked before B14. With rows 14 to
        ' 18 that makes 4 × 5 = 20 cells.
        For targetColumnNum As Integer = startColumnNumber To endColumnNumber
            For targetRowNum As Integer = 14 To 18
                ' Both workbooks are read at the same row and column, so the answer table must sit
                ' at the same address.
                Dim workCellStyleWide As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, targetRowNum, targetColumnNum)
                Dim answerCellStyleWide As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, targetRowNum, targetColumnNum)
                ''フォントを含めた書式のチェック
                If Not IsSameCellStyleFull(workCellStyleWide, answerCellStyleWide) Then
                    Return False
                End If
                Dim workFont As Font = WorkDocument.GetCellFont(workSheetIndex, targetRowNum, targetColumnNum)
                Dim answerFont As Font = AnswerDocument.GetCellFont(answerSheetIndex, targetRowNum, targetColumnNum)
                If Not IsSameFont(workFont, answerFont) Then
                    Return False
                End If
            Next
        Next


        Return True
    End Function
    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ''ヘッダー行はフィルの書式を含まない
        If Not IsSameCellFill(workSheetIndex, 14, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then
            Return False
        End If
        If Not IsSameCellFill(workSheetIndex, 14, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then
            Return False
        End If

        ''末行はフィルの書式を含まない
        If Not IsSameCellFill(workSheetIndex, 18, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then
            Return False
        End If
        If Not IsSameCellFill(workSheetIndex, 18, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerSheetIndex) Then
            Return False
        End If

        ''B,C列の列全体のフィルの書式を含まない
        For Each checkColumn In checkColumnList
            Dim workColumn = WorkDocument.GetColumn(workSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter(checkColumn))
            ' A column with no definition passes. Only a definition that carries a Style index
            ' fails, whatever that style is.
            If workColumn IsNot Nothing Then
                ''Style要素があった場合
                If workColumn.Style IsNot Nothing Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function

End Class
