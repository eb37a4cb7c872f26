Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Checks the row and column grouping on the sheet, then the summary-row formulas and values in
''' columns D, F and G.
''' </summary>
Public Class Verifier5_3_1
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const SheetName As String = "9月公演チケット集計"

    ''' <summary>
    ''' Checks run in a fixed order (row outline level, then each column entry, then the summary
    ''' cells), and the first mismatch returns False without reading anything further.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        '作業対象のシートインデックスを取得する
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(SheetName)
        ' A negative index means the learner's workbook has no sheet with this name. The answer
        ' sheet's index is not tested here.
        If workSheetIndex < 0 Then Return False
        ' FirstOrDefault gives Nothing when the sheet has no sheetFormatPr element, which the test
        ' before the row comparison catches.
        Dim workSheetFormatProperties As DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties = WorkDocument.GetWorkSheet(workSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties)().FirstOrDefault()

        '解答のシートインデックスを取得する
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(SheetName)
        Dim answerSheetFormatProperties As DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties = AnswerDocument.GetWorkSheet(answerSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.SheetFormatProperties)().FirstOrDefault()
        '行のグループ化を行っているか確認する
        If workSheetFormatProperties Is Nothing OrElse workSheetFormatProperties.OutlineLevelRow Is Nothing Then Return False
        ' Row grouping is judged only by the sheet-wide outlineLevelRow, e.g. 1 for one level of
        ' groups and 2 when a group is nested inside another. Each row's own level is not
        ' compared. The answer value is read without a Nothing check, so the answer sheet must
        ' carry this attribute.
        Dim isSame As Boolean = answerSheetFormatProperties.OutlineLevelRow.Value.Equals(workSheetFormatProperties.OutlineLevelRow.Value)
        If isSame = False Then Return False

        '列のグループ化状態を確認する
        '作業者のシートと模範解答のシートにColumnsがあり列のグループ化を行っていない場合は
        '一致していない
        Dim workColumns As DocumentFormat.OpenXml.Spreadsheet.Columns = WorkDocument.GetWorkSheet(workSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.Columns)().FirstOrDefault()
        Dim answerColumns As DocumentFormat.OpenXml.Spreadsheet.Columns = AnswerDocument.GetWorkSheet(answerSheetIndex).Elements(Of DocumentFormat.OpenXml.Spreadsheet.Columns)().FirstOrDefault()
        ' A work sheet with no cols element fails. answerColumns is used below without a Nothing
        ' check, so the answer sheet must contain one.
        If workColumns Is Nothing Then Return False
        '双方の数が一致するか確認する
        Dim workColumnsEnumerable As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Column) = workColumns.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Column)()
        Dim answerColumnsEnumerable As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.Column) = answerColumns.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Column)()
        ' Column entries are paired by position, so their count and order must match the answer's.
        If workColumnsEnumerable.Count <> answerColumnsEnumerable.Count Then Return False
        '個数分確認を行う
        For currentCount As Integer = 0 To workColumnsEnumerable.Count - 1
            ' Each entry spans Min to Max, e.g. Min 2 and Max 4 cover B:D. An entry split
            ' differently from the answer's fails even when the widths and grouping agree.
            Dim workColumn As DocumentFormat.OpenXml.Spreadsheet.Column = workColumnsEnumerable(currentCount)
            Dim answerColumn As DocumentFormat.OpenXml.Spreadsheet.Column = answerColumnsEnumerable(currentCount)
            ' Minの値が一致しているか確認する
            isSame = IsSameVal_OpenXmlSimpleType(workColumn.Min, answerColumn.Min, Nothing)
            If isSame = False Then Return False
            ' Maxの値が一致しているか確認する
            isSame = IsSameVal_OpenXmlSimpleType(workColumn.Max, answerColumn.Max, Nothing)
            If isSame = False Then Return False
            ' CustomWidthの値が一致しているか確認する
            isSame = IsSameVal_OpenXmlSimpleType(workColumn.CustomWidth, answerColumn.CustomWidth, Nothing)
            If isSame = False Then Return False
            ' Hiddenの値が一致しているか確認する
            isSame = IsSameVal_OpenXmlSimpleType(workColumn.Hidden, answerColumn.Hidden, Nothing)
            ' Hidden and Collapsed record whether a group is folded, so a group left expanded or
            ' folded differently from the answer fails.
            If isSame = False Then Return False
            ' Collapsedの値が一致しているか確認する
            isSame = IsSameVal_OpenXmlSimpleType(workColumn.Collapsed, answerColumn.Collapsed, Nothing)
            If isSame = False Then Return False
            ' OutlineLevelの値が一致しているか確認する
            isSame = IsSameVal_OpenXmlSimpleType(workColumn.OutlineLevel, answerColumn.OutlineLevel, Nothing)
            If isSame = False Then Return False
        Next

        'D列、F列、G列の集計行を確認する
        Dim columnLetterArray As String() = {"D", "F", "G"}
        ' Six summary rows in three columns gives 18 cells to check.
        Dim rowIndexArray As Integer() = {9, 15, 22, 26, 35, 36}
        For Each columnLetter As String In columnLetterArray
            ' Each letter is converted to a column number once, outside the row loop, for the
            ' index-based helpers below.
            Dim columnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter)
            For Each rowIndex As Integer In rowIndexArray
                '数式であるか判定する
                isSame = IsSameFormulaA1(workSheetIndex, rowIndex, columnIndex, answerSheetIndex, Nothing)
                If isSame = False Then Return False
                '計算結果の値を確認する
                isSame = IsSameString(workSheetIndex, answerSheetIndex, rowIndex, columnIndex, AbstractSpreadsheetVerifier.SheetIndexType.FirstPriorityWork)
                If isSame = False Then Return False
            Next
        Next

        ' Reached only when the outline level, every column entry and all 18 summary cells matched
        ' the answer.
        Return True
    End Function

End Class
