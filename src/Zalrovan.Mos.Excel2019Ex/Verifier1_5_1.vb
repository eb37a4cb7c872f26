Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core
 
''' <summary>
''' Passes only when the sheet's outline levels, each column element's range and outline flags, and
''' each row's hidden and collapsed flags match the answer.
''' </summary>
Public Class Verifier1_5_1
	Inherits AbstractSpreadsheetVerifier

	Private Const SheetName As String = "売上集計"
	Protected Overrides Function VerifyInner() As Boolean

		Dim sheetIndex = WorkDocument.GetSheetIndex(SheetName)
		' A missing learner sheet fails at once; the answer sheet index is not checked.
		If sheetIndex = -1 Then
			Return False
		End If
		Dim targetSheetFormatPr As SheetFormatProperties = WorkDocument.GetWorkSheet(sheetIndex).Elements(Of SheetFormatProperties)().FirstOrDefault()

		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(SheetName)
		' The answer sheet is expected to carry sheetFormatPr with both outline levels, since
		' their values are read below without a null check.
		Dim answerSheetFormatPr As SheetFormatProperties = AnswerDocument.GetWorkSheet(answerIndex).Elements(Of SheetFormatProperties)().FirstOrDefault()
		' Outline levels are stored on sheetFormatPr, so a learner sheet without it, or without
		' either outline level, fails.
		If targetSheetFormatPr Is Nothing OrElse targetSheetFormatPr.OutlineLevelColumn Is Nothing OrElse targetSheetFormatPr.OutlineLevelRow Is Nothing Then
			Return False
		End If

		' OutlineLevelColumn and OutlineLevelRow hold the deepest grouping level on the sheet.
		If Not (answerSheetFormatPr.OutlineLevelColumn.Value).Equals(targetSheetFormatPr.OutlineLevelColumn.Value) Then
			Return False
		End If

		If Not (answerSheetFormatPr.OutlineLevelRow.Value).Equals(targetSheetFormatPr.OutlineLevelRow.Value) Then
			Return False
		End If

		Dim targetColumns As Columns = WorkDocument.GetWorkSheet(sheetIndex).Elements(Of Columns)().FirstOrDefault()
		Dim originColumns As Columns = AnswerDocument.GetWorkSheet(answerIndex).Elements(Of Columns)().FirstOrDefault()
		' A learner sheet with no cols element fails; the answer sheet is expected to have one.
		If targetColumns Is Nothing Then
			Return False
		End If

		' Column elements are paired by position, so the learner's column ranges must be split
		' exactly as in the answer.
		Dim originColumnList As IEnumerable(Of Column) = originColumns.Descendants(Of Column)()
		Dim targetColumnList As IEnumerable(Of Column) = targetColumns.Descendants(Of Column)()
		' For example, if the answer stores columns B and C:D as two elements and the learner
		' stores B:D as one, the counts 2 and 1 differ and the check fails.
		If Not originColumnList.Count() = targetColumnList.Count Then
			Return False
		End If

		For i As Integer = 0 To originColumnList.Count() - 1

			Dim originCol As Column = originColumnList(i)
			Dim targetCol As Column = targetColumnList(i)

			If Not Me.IsSameVal_OpenXmlSimpleType(originCol.Min, targetCol.Min, Nothing) Then
				Return False
			End If
			If Not Me.IsSameVal_OpenXmlSimpleType(originCol.Max, targetCol.Max, Nothing) Then
				Return False
			End If
			' Only the customWidth flag is compared; the Width value itself is not read.
			If Not Me.IsSameVal_OpenXmlSimpleType(originCol.CustomWidth, targetCol.CustomWidth, Nothing) Then
				Return False
			End If

			If Not Me.IsSameVal_OpenXmlSimpleType(originCol.Hidden, targetCol.Hidden, Nothing) Then
				Return False
			End If

			If Not Me.IsSameVal_OpenXmlSimpleType(originCol.Collapsed, targetCol.Collapsed, Nothing) Then
				Return False
			End If

			If Not Me.IsSameVal_OpenXmlSimpleType(originCol.OutlineLevel, targetCol.OutlineLevel, Nothing) Then
				Return False
			End If
		Next

		' Every row element in sheetData is counted, not just grouped rows, so both sheets need
		' the same number of row elements.
		Dim targetSheetData As SheetData = WorkDocument.GetWorkSheet(sheetIndex).Elements(Of SheetData)().FirstOrDefault()
		Dim originSheetData As SheetData = AnswerDocument.GetWorkSheet(answerIndex).Elements(Of SheetData)().FirstOrDefault()
		Dim originRows As IEnumerable(Of Row) = originSheetData.Descendants(Of Row)()
		Dim targetRows As IEnumerable(Of Row) = targetSheetData.Descendants(Of Row)()
		If Not originRows.Count() = targetRows.Count Then
			Return False
		End If

		' Rows are paired by position, so an extra row element in the learner's sheet fails
		' the count check.
		For i As Integer = 0 To originRows.Count() - 1
			Dim originRow As Row = originRows(i)
			Dim targetRow As Row = targetRows(i)

			' Only hidden and collapsed are compared per row; a row's own outline level is not
			' read, so row grouping depth is checked only through OutlineLevelRow above.
			If Not Me.IsSameVal_OpenXmlSimpleType(originRow.Hidden, targetRow.Hidden, Nothing) Then
				Return False
			End If

			If Not Me.IsSameVal_OpenXmlSimpleType(originRow.Collapsed, targetRow.Collapsed, Nothing) Then
				Return False
			End If

		Next
		Return True
	End Function
End Class
