Imports System.Xml
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Validation
Imports Zalrovan.Mos.Mos2019.Core
 
Public Class Verifier1_5_1
	Inherits AbstractSpreadsheetVerifier

	Private Const SheetName As String = "売上集計"
	Protected Overrides Function VerifyInner() As Boolean

		Dim sheetIndex = WorkDocument.GetSheetIndex(SheetName)
		If sheetIndex = -1 Then
			Return False
		End If
		Dim targetSheetFormatPr As SheetFormatProperties = WorkDocument.GetWorkSheet(sheetIndex).Elements(Of SheetFormatProperties)().FirstOrDefault()

		Dim answerIdex As Integer = AnswerDocument.GetSheetIndex(SheetName)
		Dim answerSheetFormatPr As SheetFormatProperties = AnswerDocument.GetWorkSheet(answerIdex).Elements(Of SheetFormatProperties)().FirstOrDefault()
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
		Dim originColumns As Columns = AnswerDocument.GetWorkSheet(answerIdex).Elements(Of Columns)().FirstOrDefault()
		If targetColumns Is Nothing Then
			Return False
		End If

		' Column elements are paired by position, so the learner's column ranges must be split
		' exactly as in the answer.
		Dim originColumnList As IEnumerable(Of Column) = originColumns.Descendants(Of Column)()
		Dim targetColumnList As IEnumerable(Of Column) = targetColumns.Descendants(Of Column)()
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

		Dim targetSheetData As SheetData = WorkDocument.GetWorkSheet(sheetIndex).Elements(Of SheetData)().FirstOrDefault()
		Dim originSheetData As SheetData = AnswerDocument.GetWorkSheet(answerIdex).Elements(Of SheetData)().FirstOrDefault()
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

Public Class Verifier1_5_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "移動店舗売上"
	Private Const TagCxStrDim As String = "cx:strDim"
	Private Const TagCxNumDim As String = "cx:numDim"
	Private Const TagCxChartdata As String = "cx:data"
	Private Const TagCxTxData As String = "cx:txData"
	Private Const TagCxFormula As String = "cx:f"
	Private Const TagCxSeries As String = "cx:series"
	Private Const TagCxCatScaling As String = "cx:catScaling"
	Private Const TagAParagraph As String = "a:p"
	Private Const TagARun As String = "a:r"
	Private Const LayoutId As String = "layoutId"
	Private Const GapWidth As String = "gapWidth"

	Protected Overrides Function VerifyInner() As Boolean
		Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If targetSheetIndex = -1 Then
			Return False
		End If
		Dim targetDrawingPart As DrawingsPart = WorkDocument.GetWorkSheetPart(targetSheetIndex).DrawingsPart
		Dim answerDrawingPart As DrawingsPart = AnswerDocument.GetWorkSheetPart(answerSheetIndex).DrawingsPart
		' A learner sheet without a drawing, or whose drawing has no chartEx part (only shapes or
		' pictures), has no chart to compare.
		If targetDrawingPart Is Nothing OrElse targetDrawingPart.ExtendedChartParts.FirstOrDefault() Is Nothing Then
			Return False
		End If

		' Only the first chartEx part related to the drawing is read.
		Dim targetChartEx = targetDrawingPart.ExtendedChartParts.FirstOrDefault()
		Dim answerChartEx = answerDrawingPart.ExtendedChartParts.FirstOrDefault()
		' GetElementsByTagName matches the qualified name, so the prefix in the part must be
		' exactly "cx".
		Dim targetSeriesList As XmlNodeList = GetXmlNodeListByTagName(targetChartEx, TagCxSeries)
		Dim answerSeriesList As XmlNodeList = GetXmlNodeListByTagName(answerChartEx, TagCxSeries)

		If Not targetSeriesList.Count() = answerSeriesList.Count() Then
			Return False
		End If

		For i = 0 To targetSeriesList.Count() - 1
			Dim targetChart As XmlNode = targetSeriesList(i)
			Dim answerChart As XmlNode = answerSeriesList(i)

			Dim targetLayoutId As XmlAttribute = targetChart.Attributes(LayoutId)
			' Series are paired by document order, and each layoutId must match its
			' counterpart in the answer.
			If targetLayoutId Is Nothing OrElse Not answerChart.Attributes(LayoutId).Value.Equals(targetLayoutId.Value) Then
				Return False
			End If

		Next
		Dim targetCatScalingList As XmlNodeList = GetXmlNodeListByTagName(targetChartEx, TagCxCatScaling)
		Dim answerCatScalingList As XmlNodeList = GetXmlNodeListByTagName(answerChartEx, TagCxCatScaling)

		If Not targetCatScalingList.Count() = answerCatScalingList.Count() Then
			Return False
		End If

		For i = 0 To targetCatScalingList.Count() - 1
			Dim targetCatScaling = targetCatScalingList(i)
			Dim answerCatScaling = answerCatScalingList(i)
			' gapWidth is compared as raw attribute text, so "50" and "50.0" count as
			' different.
			If targetCatScaling.Attributes(GapWidth) Is Nothing OrElse Not answerCatScaling.Attributes(GapWidth).Value.Equals(targetCatScaling.Attributes(GapWidth).Value) Then
				Return False
			End If
		Next

		Dim targetDictionary As SortedDictionary(Of String, String) = GetDefinedNameDictionary(targetChartEx)
		Dim answerDictionary As SortedDictionary(Of String, String) = GetDefinedNameDictionary(answerChartEx)

		If Not IsSameDefinedname(targetDictionary, answerDictionary) Then
			Return False
		End If

		Dim targetParagraphs = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(targetChartEx, TagAParagraph)
		' A chart without paragraphs has no title text, so it fails here.
		If targetParagraphs.Count() = 0 Then
			Return False
		End If
		Dim answerParagraphs = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(answerChartEx, TagAParagraph)
		' The paragraph count must equal the answer's before any text is compared.
		If Not targetParagraphs.Count = answerParagraphs.Count Then
			Return False
		End If

		Dim targetRuns = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(targetChartEx, TagARun)
		If targetRuns.Count() = 0 Then
			Return False
		End If
		Dim answerRuns = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(answerChartEx, TagARun)

		' All runs in the part are joined, so run text outside the title also takes part in
		' the comparison.
		Dim workGraphTitle = GetGraphTitle(targetRuns)
		Dim answerGraphTitle = GetGraphTitle(answerRuns)
		If Not workGraphTitle.Equals(answerGraphTitle) Then
			Return False
		End If

		Return True

	End Function

	''' <summary>
	''' タグ名からOpenXmlPartの要素を取得する
	''' </summary>
	''' <typeparam name="T">リストのタイプ</typeparam>
	''' <param name="openXmlPart"></param>
	''' <param name="tagName">タグ名</param>
	''' <returns>T型のリスト</returns>
	Private Function GetElementsByTagName(Of T)(openXmlPart As OpenXmlPart, tagName As String) As List(Of T)
		If openXmlPart Is Nothing Then
			Throw New ArgumentNullException()
		End If
		If String.IsNullOrEmpty(tagName) Then
			Throw New ArgumentNullException()
		End If
		Dim currentChartEx As New XmlDocument()
		' Loading skips external DTD and entity resolution, because XmlResolver is set to
		' Nothing.
		currentChartEx.XmlResolver = Nothing
		' The part stream is parsed again on every call, so each lookup sees a fresh copy of
		' the part.
		Using stream As IO.Stream = openXmlPart.GetStream()
			currentChartEx.Load(stream)
		End Using
		Dim paragraphs = New List(Of T)
		Dim paragraphNodeList As XmlNodeList = currentChartEx.GetElementsByTagName(tagName)
		' T must have a public constructor that takes one String. Open XML element types have
		' one that takes outer XML, so each matched node is rebuilt as a typed element from
		' its OuterXml.
		Dim constructorInfo As Reflection.ConstructorInfo = GetType(T).GetConstructor(New List(Of Type)({GetType(String)}).ToArray())
		For i = 0 To paragraphNodeList.Count() - 1
			Dim node As XmlNode = paragraphNodeList(i)
			paragraphs.Add(CType(constructorInfo.Invoke(New List(Of Object)({node.OuterXml}).ToArray()), T))
		Next
		Return paragraphs
	End Function

	''' <summary>
	''' タグ名からOpenXmlPartのXmlNodeListを取得する
	''' </summary>
	''' <param name="openXmlPart"></param>
	''' <param name="tagName">タグ名</param>
	''' <returns>XmlNodeList</returns>
	Private Function GetXmlNodeListByTagName(openXmlPart As OpenXmlPart, tagName As String) As XmlNodeList
		If openXmlPart Is Nothing Then
			Throw New ArgumentNullException()
		End If
		If String.IsNullOrEmpty(tagName) Then
			Throw New ArgumentNullException()
		End If

		Dim currentChartEx As New XmlDocument()
		currentChartEx.XmlResolver = Nothing
		Using stream As IO.Stream = openXmlPart.GetStream()
			currentChartEx.Load(stream)
		End Using

		Dim nodeList As XmlNodeList = currentChartEx.GetElementsByTagName(tagName)
		Return nodeList
	End Function

	''' <summary>
	''' 項目軸ラベルの範囲と系列の範囲が設定された辞書を取得する
	''' </summary>
	''' <param name="ChartEx"></param>
	''' <returns>SortedDictionary</returns>
	Private Function GetDefinedNameDictionary(ChartEx As OpenXmlPart) As SortedDictionary(Of String, String)
		Dim dictionary = New SortedDictionary(Of String, String)()
		Dim nodes As XmlNodeList = GetXmlNodeListByTagName(ChartEx, TagCxChartdata)
		' Only the first cx:data element is read. Any later data blocks are not compared.
		Dim chartData As XmlNode = nodes.Item(0)
		Dim chartNodeList As XmlNodeList = chartData.ChildNodes
		For Each chartNode As XmlNode In chartNodeList
			Select Case chartNode.Name
				Case TagCxStrDim
					' Dictionary.Add throws ArgumentException if the same child tag appears
					' twice under this cx:data. Only the formula (cx:f) is taken, not the cached
					' values stored after it.
					dictionary.Add(TagCxStrDim, chartNode.Item(TagCxFormula).InnerText)
				Case TagCxNumDim
					dictionary.Add(TagCxNumDim, chartNode.Item(TagCxFormula).InnerText)
			End Select
		Next

		Dim nodes1 As XmlNodeList = GetXmlNodeListByTagName(ChartEx, TagCxTxData)
		' txData is optional. The series name formula is added only when it is present.
		If nodes1.Count > 0 Then
			Dim txData As XmlNode = nodes1.Item(0)
			Dim txDataNodeList As XmlNodeList = txData.ChildNodes
			For Each chartNode As XmlNode In txDataNodeList
				Select Case chartNode.Name
					Case TagCxFormula
						dictionary.Add(TagCxFormula, chartNode.InnerText)
				End Select
			Next
		End If
		Return dictionary
	End Function

	''' <summary>
	''' runsタグ内のtextタグ値をすべて取得する
	''' </summary>
	''' <param name="runs">ドキュメント内のrunタグ一覧</param>
	''' <returns>runタグ内のタイトル値</returns>
	Private Function GetGraphTitle(runs As List(Of DocumentFormat.OpenXml.Drawing.Run)) As String
		Dim dataText As New System.Text.StringBuilder()
		For Each run As DocumentFormat.OpenXml.Drawing.Run In runs
			' Runs without an a:t child add nothing to the title.
			If run.Text Is Nothing Then
				Continue For
			End If
			dataText.Append(run.Text.InnerText)
		Next
		Return dataText.ToString()
	End Function

	''' <summary>
	''' Each value in a dictionary is looked up as the name of a defined name. The ranges that
	''' the names refer to are compared, not the names themselves. Only keys found in the
	''' learner's chart are checked.
	''' </summary>
	Private Function IsSameDefinedname(
		workDictionary As SortedDictionary(Of String, String),
		answerDictionary As SortedDictionary(Of String, String)) As Boolean
		Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

		For Each keyValue As KeyValuePair(Of String, String) In workDictionary
			' A key that the learner's chart has and the answer chart lacks leaves answerValue
			' empty, so the check fails.
			Dim answerValue As String = Nothing
			answerDictionary.TryGetValue(keyValue.Key, answerValue)
			If String.IsNullOrEmpty(answerValue) Then
				Return False
			End If
			Dim targetRangeName = WorkDocument.GetDefinedNames(targetSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(keyValue.Value))
			Dim answerRangeName = AnswerDocument.GetDefinedNames(answerSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(answerValue))

			If targetRangeName Is Nothing OrElse Not answerRangeName.Text.Equals(targetRangeName.Text) Then
				Return False
			End If
		Next

		Return True
	End Function

End Class

Public Class Verifier1_6_1
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "営業記録（7月）"
	''' <summary>
	''' Shared, so the list is built on first access and reused by every instance.
	''' </summary>
	Private Shared _expectedFormulaBaseList As List(Of String)

	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				' FALSE and 0 are both accepted as the exact-match argument. The braced forms
				' accept the formula when it is stored as an array formula.
				_expectedFormulaBaseList.Add("HLOOKUP(テーブル2[[#ThisRow],[入場区分]],料金表!$A$4:$D$5,2,FALSE)")
				_expectedFormulaBaseList.Add("HLOOKUP(テーブル2[[#ThisRow],[入場区分]],料金表!$A$4:$D$5,2,0)")
				_expectedFormulaBaseList.Add("{HLOOKUP(テーブル2[[#ThisRow],[入場区分]],料金表!$A$4:$D$5,2,FALSE)}")
				_expectedFormulaBaseList.Add("{HLOOKUP(テーブル2[[#ThisRow],[入場区分]],料金表!$A$4:$D$5,2,0)}")

			End If
			Return _expectedFormulaBaseList
		End Get
	End Property

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' GetSheetIndex returns -1 when the sheet is absent from either workbook.
		If workSheetIndex = -1 OrElse answerIndex = -1 Then
			Return False
		End If

		' Rows 3 through 87 inclusive (85 rows) of column F are checked, and a single mismatch
		' fails the task.
		For rowIndex As Integer = 3 To 87
			If Not IsSameFormulaA1(workSheetIndex, rowIndex,
				   Mos2019.Core.SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerIndex, ExpectedFormulaBaseList) Then
				Return False
			End If
		Next

		Return True
	End Function

End Class

Public Class Verifier1_6_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "営業記録（7月）"
	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex = -1 OrElse answerIndex = -1 Then
			Return False
		End If

		' answerIndex is used only to require that the sheet exists in the answer workbook.
		' The comments in E3 and F3 are checked through the work sheet index.
		If Not IsSameComment(workSheetIndex, 3, "E") Then
			Return False
		End If
		If Not IsSameComment(workSheetIndex, 3, "F") Then
			Return False
		End If

		Return True

	End Function

End Class

Public Class Verifier1_6_3
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "6月分集計"
	''' <summary>
	''' This list is an instance field, so it is rebuilt for each verifier instance.
	''' </summary>
	Private _expectedFormulaA1List As List(Of String)
	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaA1List Is Nothing Then
				_expectedFormulaA1List = New List(Of String)
				_expectedFormulaA1List.Add("AVERAGEIF(テーブル1[曜日],[@曜日],テーブル1[入場者数])")
			End If
			Return _expectedFormulaA1List
		End Get
	End Property

	Protected Overrides Function VerifyInner() As Boolean
		Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' Only the learner's sheet index is checked for absence.
		If targetSheetIndex < 0 Then
			Return False
		End If
		Dim columnNumber As Integer = Mos2019.Core.SpreadsheetDocument.GetColumnNumberFromLetter("G")
		' Rows 3 through 11 inclusive (9 rows) of column G must each hold the formula.
		For i = 3 To 11
			Dim expectedFormulaA1List As New List(Of String)
			For Each expectedFormula As String In ExpectedFormulaBaseList
				' The base formulas contain no {0}, so String.Format leaves them unchanged,
				' and then half-width spaces are removed. A base formula containing a brace
				' would need it doubled here, or Format throws FormatException.
				expectedFormulaA1List.Add(String.Format(expectedFormula, i).Replace(Space(1), String.Empty))
			Next
			If Not IsSameFormulaA1(targetSheetIndex, i, columnNumber, answerSheetIndex, expectedFormulaA1List) Then
				Return False
			End If
		Next
		Return True

	End Function

End Class

Public Class Verifier1_6_4
	Inherits AbstractSpreadsheetVerifier

	Protected Overrides Function VerifyInner() As Boolean
		' This verifier reads neither workbook. The result is whatever
		' Excel16Manager.Excel15Status.ExcelEx1_6_4Result holds when it is called.
		Dim excelEx1_6_4Result = Excel16Manager.Excel15Status.ExcelEx1_6_4Result
		Return excelEx1_6_4Result
	End Function

End Class

Public Class Verifier2_1_1
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "問い合わせ記録"
	Private Shared _expectedFormulaBaseList As List(Of String)

	Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
		Get
			If _expectedFormulaBaseList Is Nothing Then
				_expectedFormulaBaseList = New List(Of String)
				' Both orders of the two criteria pairs are accepted, each with and without
				' array braces.
				_expectedFormulaBaseList.Add("COUNTIFS(C4:C100,""操作方法"",E4:E100,""○"")")
				_expectedFormulaBaseList.Add("COUNTIFS(E4:E100,""○"",C4:C100,""操作方法"")")
				_expectedFormulaBaseList.Add("{COUNTIFS(C4:C100,""操作方法"",E4:E100,""○"")}")
				_expectedFormulaBaseList.Add("{COUNTIFS(E4:E100,""○"",C4:C100,""操作方法"")}")

			End If
			Return _expectedFormulaBaseList
		End Get
	End Property

	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex = -1 OrElse answerIndex = -1 Then
			Return False
		End If

		' Only cell I3 is checked.
		If Not IsSameFormulaA1(workSheetIndex, 3,
			   Mos2019.Core.SpreadsheetDocument.GetColumnNumberFromLetter("I"), answerIndex, ExpectedFormulaBaseList) Then
			Return False
		End If


		Return True
	End Function

End Class

Public Class Verifier2_1_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "担当者別集計"

	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' Only the first pivot table (index 0) on each sheet is read, and only its Name is
		' compared.
		Dim answerPivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerIndex, 0)
		Dim targetPivotTableDefinition = WorkDocument.GetPivotTableDefinition(workSheetIndex, 0)

		If IsExistEither(answerPivotTableDefinition, targetPivotTableDefinition) Then
			Return False
		End If

		If Not IsSameVal_OpenXmlSimpleType(targetPivotTableDefinition.Name, answerPivotTableDefinition.Name, Nothing) Then
			Return False
		End If

		Return True

	End Function

End Class
