' Checks an extended chart on the target sheet by loading the chart part's XML and walking it by
' tag name. In order it compares series layout ids, value-scaling max values, axis hidden flags,
' data formulas resolved through sheet-scoped defined names, and the joined title text. Learner
' and answer elements are paired by position throughout. The helper methods reload the part XML on
' every call, and GetDefinedNameDictionary collects the formulas that IsSameDefinedname then
' resolves.
Imports System.Text
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' ステップ 2.4[関数を挿入する]-3
''' </summary>
Public Class Verifier2_4_3
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "個人成績"

	' ChartEx で使われているタグ
	Private Const TagCxStrDim = "cx:strDim"
	''' <summary>
	''' The names include their prefix because XmlDocument.GetElementsByTagName matches an element's
	''' qualified name, so a part that used another prefix for the same namespace would not match.
	''' </summary>
	Private Const TagCxNumDim = "cx:numDim"
	Private Const TagCxChartdata = "cx:data"
	Private Const TagCxTxData = "cx:txData"
	Private Const TagCxFormula = "cx:f"
	Private Const TagCxSeries = "cx:series"
	Private Const TagCxValScaling = "cx:valScaling"
	Private Const TagCxAxis = "cx:axis"

	' Drawing で使われているタグ
	Private Const TagAParagraph = "a:p"
	Private Const TagARun = "a:r"

	' 属性
	Private Const LayoutId As String = "layoutId"

	''' <summary>
	''' Attribute names read from each node's attribute collection by name.
	''' </summary>
	Private Const Max As String = "max"
	Private Const Hidden As String = "hidden"

	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
		If workSheetIndex < 0 Then
			Return False
		End If

		' ワークシートに紐づく描画パーツ（DrawingsPart）を取得
		Dim workDrawing = WorkDocument.GetWorkSheetPart(workSheetIndex).DrawingsPart
		Dim answerDrawing = AnswerDocument.GetWorkSheetPart(answerSheetIndex).DrawingsPart

		If workDrawing Is Nothing Then
			Return False
		End If

		' 描画パーツからChartExPartを取得
		Dim workChartEx = workDrawing.ExtendedChartParts.FirstOrDefault
		' The first extended chart part related to the drawing is used. Its XML is read by tag
		' name, not through typed SDK classes.
		Dim answerChartEx = answerDrawing.ExtendedChartParts.FirstOrDefault
		If workChartEx Is Nothing Then
			Return False
		End If

		' ChartExPartから cx:series タグの一覧を取得
		Dim workSeriesList = GetXmlNodeListByTagName(workChartEx, TagCxSeries)
		Dim answerSeriesList = GetXmlNodeListByTagName(answerChartEx, TagCxSeries)
		' Series are paired by index, so both charts need the same number of cx:series elements.
		If workSeriesList.Count <> answerSeriesList.Count Then Return False

		' layoutId の値で種類を判定する
		For i As Integer = 0 To workSeriesList.Count - 1
			Dim work = workSeriesList(i)
			Dim answer = answerSeriesList(i)

			' A learner series without layoutId fails; the values are then compared as exact
			' strings.
			If work.Attributes(LayoutId) Is Nothing Then Return False
			If answer.Attributes(LayoutId).Value.Equals(work.Attributes(LayoutId).Value) = False Then
				Return False
			End If
		Next

		' cx:valScaling タグの一覧を取得
		Dim workValScalingList = GetXmlNodeListByTagName(workChartEx, TagCxValScaling)
		Dim answerValScalingList = GetXmlNodeListByTagName(answerChartEx, TagCxValScaling)
		If workValScalingList.Count <> answerValScalingList.Count Then Return False

		For i As Integer = 0 To workValScalingList.Count - 1
			Dim work = workValScalingList(i)
			Dim answer = answerValScalingList(i)

			If work.Attributes(Max) Is Nothing Then Return False
			' The max values are compared as strings, so "100" and "100.0" count as different even
			' though they are equal numbers.
			If answer.Attributes(Max).Value.Equals(work.Attributes(Max).Value) = False Then Return False
		Next


		' cx:axis タグの一覧を取得
		Dim workAxisList = GetXmlNodeListByTagName(workChartEx, TagCxAxis)
		Dim answerAxisList = GetXmlNodeListByTagName(answerChartEx, TagCxAxis)
		If workAxisList.Count <> answerAxisList.Count Then Return False

		For i As Integer = 0 To workAxisList.Count - 1
			Dim work = workAxisList(i)
			Dim answer = answerAxisList(i)

			' Excel2019(Win)では属性で指定するがExcel2016(Win)ではタグで指定するため分岐させる
			' hidden = "1"
			If answer.Attributes(Hidden) IsNot Nothing Then
				' When the answer axis has no hidden attribute, the learner axis passes whatever
				' it holds.
				If work.Attributes(Hidden) Is Nothing Then Return False
				If answer.Attributes(Hidden).Value.Equals(work.Attributes(Hidden).Value) = False Then Return False

			End If
		Next

		' cx:data タグの一覧を取得
		' cx:data タグの配下は cx:strDim, cx:numDim が定義名のたぶんキー。
		' cx:strDim, cx:numDim が取れたら、cx:txData タグの cx:f を定義書式情報のたぶんバリュー

		Dim workDefinedNameDictionary = GetDefinedNameDictionary(workChartEx)
		Dim answerDefinedNameDictionary = GetDefinedNameDictionary(answerChartEx)

		' The dictionaries map cx:strDim, cx:numDim and cx:f to the formula text found under each.
		If IsSameDefinedname(workDefinedNameDictionary, answerDefinedNameDictionary) = False Then Return False


		' タイトル
		Dim workParagraphs As List(Of DocumentFormat.OpenXml.Drawing.Paragraph) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(workChartEx, TagAParagraph)
		' The learner part must contain at least one a:p and at least one a:r; the title text
		' itself comes only from the runs.
		If workParagraphs.Count = 0 Then
			Return False
		End If
		Dim answerParagraphs As List(Of DocumentFormat.OpenXml.Drawing.Paragraph) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(answerChartEx, TagAParagraph)

		Dim workRuns As List(Of DocumentFormat.OpenXml.Drawing.Run) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(workChartEx, TagARun)
		If workRuns.Count = 0 Then
			Return False
		End If
		Dim answerRuns As List(Of DocumentFormat.OpenXml.Drawing.Run) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(answerChartEx, TagARun)

		Dim workTitle = GetGraphTitle(workRuns)
		Dim answerTitle = GetGraphTitle(answerRuns)

		' The joined run texts must match exactly, including spaces and case.
		If workTitle.Equals(answerTitle) = False Then Return False

		Return True

	End Function

	''' <summary>
	''' タグ名をもとに、OpenXmlElement の一覧を取得する
	''' </summary>
	''' <param name="openXmlPart">OpenXmlPart</param>
	''' <param name="tagName">タグ名</param>
	''' <returns>List(Of OpenXmlElement)</returns>
	Private Function GetElementsByTagName(Of T)(ByVal openXmlPart As DocumentFormat.OpenXml.Packaging.OpenXmlPart, ByVal tagName As String) As List(Of T)
		' T must have a public constructor taking one String, because each node's outer XML is
		' passed to it to build a typed element.
		If openXmlPart Is Nothing Then
			Throw New ArgumentNullException
		End If
		If String.IsNullOrEmpty(tagName) Then
			Throw New ArgumentNullException
		End If

		Dim doc As New Xml.XmlDocument
		Using stream = openXmlPart.GetStream
			doc.Load(stream)
		End Using

		Dim elements As New List(Of T)
		Dim nodelist As Xml.XmlNodeList = doc.GetElementsByTagName(tagName)

		' The constructor is looked up once, and each matching node is parsed into a new instance,
		' so changes to the returned elements do not reach the part.
		Dim constructor = GetType(T).GetConstructor(New List(Of Type)(New Type() {GetType(String)}).ToArray)
		For i As Integer = 0 To nodelist.Count - 1
			Dim node As Xml.XmlNode = nodelist(i)
			elements.Add(constructor.Invoke(New List(Of Object)(New Object() {node.OuterXml}).ToArray))
		Next

		Return elements
	End Function

	''' <summary>
	''' タグ名をもとに、XmlNodeList(XmlNodeの一覧) を取得する
	''' </summary>
	''' <param name="openXmlPart">OpenXmlPart</param>
	''' <param name="tagName">タグ名</param>
	Private Function GetXmlNodeListByTagName(ByVal openXmlPart As DocumentFormat.OpenXml.Packaging.OpenXmlPart, ByVal tagName As String) As Xml.XmlNodeList
		If openXmlPart Is Nothing Then
			Throw New ArgumentNullException
		End If
		If String.IsNullOrEmpty(tagName) Then
			Throw New ArgumentNullException
		End If

		' The part stream is read fully into memory, so the returned node list stays usable after
		' the stream is closed.
		Dim doc As New Xml.XmlDocument
		Using stream = openXmlPart.GetStream
			doc.Load(stream)
		End Using

		Return doc.GetElementsByTagName(tagName)
	End Function


	''' <summary>
	''' Only the first cx:data element is read. The tag names themselves are the keys, so each kind
	''' can be stored once, and a repeated child of the same kind makes Add throw.
	''' </summary>
	Private Function GetDefinedNameDictionary(ByVal chartex As DocumentFormat.OpenXml.Packaging.OpenXmlPart) As SortedDictionary(Of String, String)
		Dim dic As New SortedDictionary(Of String, String)

		' cx:data タグを取る
		Dim nodelistData = GetXmlNodeListByTagName(chartex, TagCxChartdata)
		Dim nodeData As Xml.XmlNode = nodelistData.Item(0)
		Dim nodelistStrDim As Xml.XmlNodeList = nodeData.ChildNodes

		' cx:strDim, cx:numDim の値を取る
		For Each item As Xml.XmlNode In nodelistStrDim
			' item.Item returns the first child element named cx:f, and its inner text becomes the
			' value.
			Select Case item.Name
				Case TagCxStrDim
					' Only the formula (cx:f) is taken, not the cached values stored after it.
					dic.Add(TagCxStrDim, item.Item(TagCxFormula).InnerText)
				Case TagCxNumDim
					dic.Add(TagCxNumDim, item.Item(TagCxFormula).InnerText)
			End Select
		Next

		Dim nodelistTxData = GetXmlNodeListByTagName(chartex, TagCxTxData)
		' The title formula is taken from the first cx:txData only, and only from its direct cx:f
		' child.
		If nodelistTxData.Count > 0 Then		' タグがない場合もあるのでチェック
			Dim nodeTxData As Xml.XmlNode = nodelistTxData.Item(0)
			Dim nodelistTxChild As Xml.XmlNodeList = nodeTxData.ChildNodes

			For Each item As Xml.XmlNode In nodelistTxChild
				Select Case item.Name
					Case TagCxFormula
						dic.Add(TagCxFormula, item.InnerText)
				End Select
			Next
		End If

		Return dic
	End Function


	''' <summary>
	''' グラフタイトルの取得
	''' </summary>
	''' <remarks></remarks>
	Private Function GetGraphTitle(ByVal runs As List(Of DocumentFormat.OpenXml.Drawing.Run)) As String
		' Runs are joined in document order with no separator. Runs with text "A", no text and "B"
		' give "AB".
		Dim title As New StringBuilder
		For Each run In runs
			' Every a:r in the whole chart part is passed in, so text from rich text outside the
			' title would also be joined.
			If run.Text Is Nothing Then
				' 学習教材2016(win)の待機データに空のテキスト要素があるため、スルー
				Continue For
			End If
			title.Append(run.Text.InnerText)
		Next
		Return title.ToString
	End Function

	''' <summary>
	''' Only keys on the learner side are walked. A key missing from the answer, or an empty
	''' answer value, fails.
	''' </summary>
	Private Function IsSameDefinedname(ByVal workDictionary As SortedDictionary(Of String, String), ByVal answerDictionary As SortedDictionary(Of String, String)) As Boolean
		' The sheet indexes are looked up again here because defined names are searched in each
		' sheet's own scope.
		Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

		For Each itemWork In workDictionary
			Dim definedNameStrWork = itemWork
			If Not answerDictionary.ContainsKey(definedNameStrWork.Key) Then Return False
			Dim definedNameStrAnswer = answerDictionary(definedNameStrWork.Key)

			If String.IsNullOrEmpty(definedNameStrAnswer) Then
				Return False
			End If

			' 名前の定義はシートスコープ内で検索する
			Dim workDefinedName = WorkDocument.GetDefinedNames(workSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(definedNameStrWork.Value))
			' Each side's value is looked up in its own workbook, so the names may differ as long
			' as the text each name is defined as matches.
			Dim answerDefinedName = AnswerDocument.GetDefinedNames(answerSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(definedNameStrAnswer))
			If workDefinedName Is Nothing Then Return False

			' Compares what each defined name refers to, such as a cell range, rather than the
			' names themselves.
			If answerDefinedName.Text.Equals(workDefinedName.Text) = False Then Return False
		Next

		Return True

	End Function


End Class
