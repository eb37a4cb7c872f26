' Checks the learner's workbook against the answer workbook on the target sheet. It compares cell
' styles in column A for rows 3 to 62, then cells B4 and B61, then the sheet's column definitions.
' Each check returns False at its first mismatch, so a later check runs only when every earlier
' one passed.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' ステップ 2.3[セルを操作する]-2
''' </summary>
Public Class Verifier2_3_2
	Inherits AbstractSpreadsheetVerifier


	Private Const TargetSheetName As String = "アンケートデータ"

	''' <summary>
	''' 想定される日付の表示形式（mm/dd（aaa））
	''' </summary>
	Private Shared _expectedDateFormats As List(Of String)
	''' <summary>
	''' Built on first access and kept in a shared field, so every instance of the class reads the
	''' same one-entry list; Shadows hides any base member of the same name.
	''' </summary>
	Private Shadows ReadOnly Property ExpectedDateFormats() As List(Of String)
		Get
			If _expectedDateFormats Is Nothing Then
				_expectedDateFormats = New List(Of String)
				_expectedDateFormats.Add("mm/dd\ \(aaa\)")
			End If
			Return _expectedDateFormats
		End Get
	End Property


	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
		' Only the learner side is checked here, so a learner workbook without the sheet fails
		' before any comparison.
		If workSheetIndex < 0 Then
			Return False
		End If

		'A列のセルの書式が合致するか
		'3行目から62行目までを比較する
		For i As Integer = 3 To 62 Step 1
			' Compares the style of each of the 60 cells A3 to A62 with the answer's cell at the
			' same row and column.
			If Not IsSameCellStyle(workSheetIndex, i, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerSheetIndex) Then
				Return False
			End If
		Next

		'追加判定
		'B列
		If Not IsSameCellStyle(workSheetIndex, 4, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then
			Return False
		End If
		'追加判定
		'B列
		If Not IsSameCellStyle(workSheetIndex, 61, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerSheetIndex) Then
			Return False
		End If

		' Only the first column-definition block of each sheet is read; a learner sheet without
		' one fails on the next line.
		Dim workColumns = WorkDocument.GetWorkSheet(workSheetIndex).Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Columns).FirstOrDefault()
		Dim answerColumns = AnswerDocument.GetWorkSheet(answerSheetIndex).Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Columns).FirstOrDefault()
		If workColumns Is Nothing Then Return False

		Dim workColCols = workColumns.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Column)()
		Dim answerColCols = answerColumns.Descendants(Of DocumentFormat.OpenXml.Spreadsheet.Column)()
		' Column entries are paired by position, so both sheets need the same number of them, and
		' for each pair only the Min and Max column numbers are compared, not width or other
		' settings.
		If workColCols.Count <> answerColCols.Count Then Return False

		For workColColsIndex As Integer = 0 To workColCols.Count - 1
			Dim workCol = workColCols(workColColsIndex)
			Dim answerCol = answerColCols(workColColsIndex)

			'判定 列の範囲（最小と最大）
			If Not IsSameVal_OpenXmlSimpleType(workCol.Min, answerCol.Min, Nothing) Then
				Return False
			End If
			If Not IsSameVal_OpenXmlSimpleType(workCol.Max, answerCol.Max, Nothing) Then
				Return False
			End If
		Next
		Return True
	End Function

End Class
