' Checks that the learner's extended (chartEx) chart on the sales sheet matches the answer
' workbook's chart. VerifyInner takes the first chartEx part from each sheet's drawing. It then
' compares, in order, the series count and layoutId, the gapWidth on catScaling, the data and
' title ranges and the title text, and returns False at the first mismatch. Each helper reloads
' the part's XML into a new XmlDocument, so every lookup parses the part again. IsSameDefinedname
' resolves the chart formulas through each workbook's defined names.
Imports System.Xml
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_5_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "移動店舗売上"
	''' <summary>
	''' These are qualified names with their prefix, and XmlDocument.GetElementsByTagName matches on
	''' Name, so an element is found only when the part uses these same prefixes.
	''' </summary>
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
		' GetSheetIndex gives -1 when the learner workbook has no sheet by that name.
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
		' These node lists, and every list below, are compared by position, so element order in
		' the learner part must follow the answer part.
		Dim targetSeriesList As XmlNodeList = GetXmlNodeListByTagName(targetChartEx, TagCxSeries)
		Dim answerSeriesList As XmlNodeList = GetXmlNodeListByTagName(answerChartEx, TagCxSeries)

		' Counts are compared first so the indexed loop cannot run past the end of the answer
		' list.
		If Not targetSeriesList.Count() = answerSeriesList.Count() Then
			Return False
		End If

		For i = 0 To targetSeriesList.Count() - 1
			Dim targetSeries As XmlNode = targetSeriesList(i)
			Dim answerSeries As XmlNode = answerSeriesList(i)

			Dim targetLayoutId As XmlAttribute = targetSeries.Attributes(LayoutId)
			' The learner series must carry layoutId, and its value must equal the answer series
			' at the same index, so a chart built with a different chartEx layout fails.
			If targetLayoutId Is Nothing OrElse Not answerSeries.Attributes(LayoutId).Value.Equals(targetLayoutId.Value) Then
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
			' The gap width is compared as the attribute's raw text, so "50" and "50.0" would
			' differ.
			If targetCatScaling.Attributes(GapWidth) Is Nothing OrElse Not answerCatScaling.Attributes(GapWidth).Value.Equals(targetCatScaling.Attributes(GapWidth).Value) Then
				Return False
			End If
		Next

		' Each dictionary maps a tag name to the formula text found in the chart, so the
		' comparison covers category range, value range and title reference.
		Dim targetDictionary As SortedDictionary(Of String, String) = GetDefinedNameDictionary(targetChartEx)
		Dim answerDictionary As SortedDictionary(Of String, String) = GetDefinedNameDictionary(answerChartEx)

		If Not IsSameDefinedname(targetDictionary, answerDictionary) Then
			Return False
		End If

		Dim targetParagraphs = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(targetChartEx, TagAParagraph)
		' A chart with no text paragraphs at all fails here before the answer is read.
		If targetParagraphs.Count() = 0 Then
			Return False
		End If
		Dim answerParagraphs = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(answerChartEx, TagAParagraph)
		If Not targetParagraphs.Count = answerParagraphs.Count Then
			Return False
		End If

		Dim targetRuns = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(targetChartEx, TagARun)
		If targetRuns.Count() = 0 Then
			Return False
		End If
		Dim answerRuns = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(answerChartEx, TagARun)

		' The title is all run text in the part joined together. For example, runs "Store" and "
		' Sales" give "Store Sales", so the check passes however the text is split into runs.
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
		' With no resolver, Load does not fetch external DTDs or entities that the part refers to.
		currentChartEx.XmlResolver = Nothing
		' The stream is closed once loading finishes; the parsed document keeps what it needs.
		Using stream As IO.Stream = openXmlPart.GetStream()
			currentChartEx.Load(stream)
		End Using
		Dim elements = New List(Of T)
		Dim nodeList As XmlNodeList = currentChartEx.GetElementsByTagName(tagName)
		' T needs a public constructor taking one String; Drawing.Paragraph and Drawing.Run build
		' themselves from the node's OuterXml this way.
		Dim constructorInfo As Reflection.ConstructorInfo = GetType(T).GetConstructor(New List(Of Type)({GetType(String)}).ToArray())
		For i = 0 To nodeList.Count() - 1
			Dim node As XmlNode = nodeList(i)
			elements.Add(CType(constructorInfo.Invoke(New List(Of Object)({node.OuterXml}).ToArray()), T))
		Next
		Return elements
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

		' The returned list is tied to the local document, which stays reachable through it.
		Return currentChartEx.GetElementsByTagName(tagName)
	End Function

	''' <summary>
	''' 項目軸ラベルの範囲と系列の範囲が設定された辞書を取得する
	''' </summary>
	''' <param name="ChartEx"></param>
	''' <returns>SortedDictionary</returns>
	Private Function GetDefinedNameDictionary(ChartEx As OpenXmlPart) As SortedDictionary(Of String, String)
		' Keys are tag names, so each kind of range appears at most once, and a second occurrence
		' makes Add throw. A full result looks like {"cx:f" → title formula, "cx:numDim" → values
		' formula, "cx:strDim" → categories formula}.
		Dim dictionary = New SortedDictionary(Of String, String)()
		Dim dataNodes As XmlNodeList = GetXmlNodeListByTagName(ChartEx, TagCxChartdata)
		' Only the first cx:data block is read, and the part must contain one, or ChildNodes is
		' called on Nothing.
		Dim chartData As XmlNode = dataNodes.Item(0)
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

		Dim txDataNodes As XmlNodeList = GetXmlNodeListByTagName(ChartEx, TagCxTxData)
		' The series title reference is optional; without cx:txData the dictionary holds only the
		' dimension formulas.
		If txDataNodes.Count > 0 Then
			Dim txData As XmlNode = txDataNodes.Item(0)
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
			' Runs with no a:t child add nothing to the title.
			If run.Text Is Nothing Then
				Continue For
			End If
			dataText.Append(run.Text.InnerText)
		Next
		Return dataText.ToString()
	End Function

	Private Function IsSameDefinedname(
		workDictionary As SortedDictionary(Of String, String),
		answerDictionary As SortedDictionary(Of String, String)) As Boolean
		Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

		' The loop is driven by the learner's keys, so a range present only in the answer chart is
		' not checked.
		For Each keyValue As KeyValuePair(Of String, String) In workDictionary
			' A key that the learner's chart has and the answer chart lacks leaves answerValue
			' empty, so the check fails.
			Dim answerValue As String = Nothing
			answerDictionary.TryGetValue(keyValue.Key, answerValue)
			If String.IsNullOrEmpty(answerValue) Then
				Return False
			End If
			' Each workbook looks up the defined name whose name equals its own chart formula. The
			' names may differ between workbooks as long as the ranges they define, compared as
			' Text, are the same.
			Dim targetRangeName = WorkDocument.GetDefinedNames(targetSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(keyValue.Value))
			Dim answerRangeName = AnswerDocument.GetDefinedNames(answerSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(answerValue))

			If targetRangeName Is Nothing OrElse Not answerRangeName.Text.Equals(targetRangeName.Text) Then
				Return False
			End If
		Next

		Return True
	End Function

End Class
