' Verifies the extended chart (chartEx part) on the target sheet by reading its raw XML with
' XmlDocument. VerifyInner compares the learner's and answer chart parts in order. First come the
' series count and each series' layoutId, then the legend count. Next, the data formulas collected
' by GetDefinedNameDictionary are resolved to defined names in IsSameDefinedname. Last, the title
' text is joined by GetGraphTitle from runs built by GetElementsByTagName. Each helper reloads the
' part stream into a new XmlDocument on every call, so no parsed state is shared between steps.
' The first failing step returns False.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Text
Imports System.Xml
Imports System.Reflection
Imports System.Linq

Public Class Verifier4_5_3

    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "アンケート"

    ''' <summary>
    ''' The tag names include their namespace prefixes because XmlDocument.GetElementsByTagName
    ''' matches the qualified name exactly as it is written in the part.
    ''' </summary>
    Private Const TagCxStrDim As String = "cx:strDim"
    Private Const TagCxNumDim As String = "cx:numDim"
    Private Const TagCxChartdata As String = "cx:data"
    Private Const TagCxTxData As String = "cx:txData"
    Private Const TagCxFormula As String = "cx:f"
    Private Const TagCxSeries As String = "cx:series"
    Private Const TagCxLegend As String = "cx:legend"
    Private Const TagAParagraph As String = "a:p"
    Private Const TagARun As String = "a:r"

    Private Const LayoutId As String = "layoutId"
    Private Const GapWidth As String = "gapWidth"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(Verifier4_5_3.TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(Verifier4_5_3.TargetSheetName)
        If workIndex < 0 Then
            Return False
        End If
        'ワークブック内の図形の判定


        'ドローイングパーツを取得
        Dim workDrawPart As DrawingsPart = WorkDocument.GetWorkSheetPart(workIndex).DrawingsPart
        Dim answerDrawPart As DrawingsPart = AnswerDocument.GetWorkSheetPart(answerIndex).DrawingsPart


        ' The learner's sheet must have a drawing part with a chartEx part; otherwise (no drawing,
        ' or only shapes or pictures) the task fails.
        If workDrawPart Is Nothing OrElse workDrawPart.ExtendedChartParts.FirstOrDefault Is Nothing Then
            Return False
        End If

        ' Only the first chartEx part related to the drawing is examined as the chart.
        Dim workChartPart As OpenXmlPart = workDrawPart.ExtendedChartParts.FirstOrDefault
        Dim answerChartPart As OpenXmlPart = answerDrawPart.ExtendedChartParts.FirstOrDefault

        'seriesタグ以下の比較
        Dim workSeriesNodeList As XmlNodeList = GetXmlNodeListByTagName(workChartPart, Verifier4_5_3.TagCxSeries)
        Dim answerSeriesNodeList As XmlNodeList = GetXmlNodeListByTagName(answerChartPart, Verifier4_5_3.TagCxSeries)

        ' Series are paired by position: the counts must agree, and then the nth learner series is
        ' checked against the nth answer series.
        If workSeriesNodeList.Count <> answerSeriesNodeList.Count Then
            Return False
        End If

        For index As Integer = 0 To workSeriesNodeList.Count - 1 Step 1
            Dim workSeriesNode As XmlNode = workSeriesNodeList(index)
            Dim answerSeriesNode As XmlNode = answerSeriesNodeList(index)
            'グラフのタイプ
            Dim workLayoutId As XmlAttribute = workSeriesNode.Attributes(Verifier4_5_3.LayoutId)
            ' A learner series with no layoutId fails; otherwise the two attribute values must be
            ' equal strings.
            If workLayoutId Is Nothing OrElse Not answerSeriesNode.Attributes(Verifier4_5_3.LayoutId).Value.Equals(workLayoutId.Value) Then
                Return False
            End If
        Next

        'タグcx:legendの検査
        Dim workLegendNodeList As XmlNodeList = GetXmlNodeListByTagName(workChartPart, Verifier4_5_3.TagCxLegend)
        Dim answerLegendNodeList As XmlNodeList = GetXmlNodeListByTagName(answerChartPart, Verifier4_5_3.TagCxLegend)

        ' Only the number of cx:legend elements is compared, so whether a legend exists matters,
        ' but its position and formatting do not.
        If workLegendNodeList.Count <> answerLegendNodeList.Count Then
            Return False
        End If

        ' Keys are the tag names cx:strDim, cx:numDim and cx:f, and each value is that element's
        ' formula text, which IsSameDefinedname treats as the name of a defined name.
        Dim workDefinedNameDictionary As SortedDictionary(Of String, String) = Me.GetDefinedNameDictionary(workChartPart)
        Dim answerDefinedNameDictionary As SortedDictionary(Of String, String) = GetDefinedNameDictionary(answerChartPart)


        'タグcx:strDimの値の検査
        'TagCxStrDimに設定されたタグの値と一致する定義された名前が設定されているセルの値
        If Not IsSameDefinedname(workDefinedNameDictionary, answerDefinedNameDictionary) Then
            Return False
        End If

        'グラフタイトルの検査
        'aタグComリストの取得
        Dim workParagraphs As List(Of DocumentFormat.OpenXml.Drawing.Paragraph) = Me.GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(workChartPart, Verifier4_5_3.TagAParagraph)
        ' A learner chart with no a:p fails. Every a:p in the part is counted, not only those in
        ' the title.
        If workParagraphs.Count = 0 Then
            Return False
        End If
        Dim answerParagraphs As List(Of DocumentFormat.OpenXml.Drawing.Paragraph) = Me.GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(answerChartPart, Verifier4_5_3.TagAParagraph)

        If workParagraphs.Count <> answerParagraphs.Count Then
            Return False
        End If
        '実行タグの取得
        Dim workRuns As List(Of DocumentFormat.OpenXml.Drawing.Run) = Me.GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(workChartPart, Verifier4_5_3.TagARun)
        ' All a:r runs in the part are collected in document order. GetGraphTitle joins them, so
        ' runs "A" and "B" give "AB".
        If workRuns.Count = 0 Then
            Return False
        End If
        Dim answerRuns As List(Of DocumentFormat.OpenXml.Drawing.Run) = Me.GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(answerChartPart, Verifier4_5_3.TagARun)
        'グラフタイトルの内容を取得
        Dim workGraphTitle As String = Me.GetGraphTitle(workRuns)
        Dim answerGraphTitle As String = Me.GetGraphTitle(answerRuns)

        If Not workGraphTitle.Equals(answerGraphTitle) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns raw XML nodes into typed SDK elements. It reflects T's constructor that takes a single
    ''' String and calls it with each matching node's OuterXml. T must therefore be an element class
    ''' that parses its outer XML, as the Open XML SDK element classes do. A null part or an empty
    ''' tag name throws ArgumentNullException.
    ''' </summary>
    Private Function GetElementsByTagName(Of T)(openXmlPart As OpenXmlPart, ByVal tagName As String) As List(Of T)
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException
        End If
        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException
        End If

        'xmlDocumentの作成
        Dim chartExXmlDocument As New XmlDocument()
        Using stream As IO.Stream = openXmlPart.GetStream()
            chartExXmlDocument.Load(stream)
        End Using

        '結果用の入れ物
        Dim resultValue As New List(Of T)

        'コンストラクタの検索
        Dim nodeList As XmlNodeList = chartExXmlDocument.GetElementsByTagName(tagName)
        Dim constructor As ConstructorInfo = GetType(T).GetConstructor(New List(Of Type)(New Type() {GetType(String)}).ToArray)

        For index As Integer = 0 To nodeList.Count - 1 Step 1
            Dim node As XmlNode = nodeList.Item(index)
            resultValue.Add(constructor.Invoke(New List(Of Object)(New Object() {node.OuterXml}).ToArray))
        Next

        Return resultValue
    End Function


    ''' <summary>
    ''' Loads the part the same way and returns every element in the part with this qualified name,
    ''' at any depth, in document order.
    ''' </summary>
    Private Function GetXmlNodeListByTagName(openXmlPart As OpenXmlPart, ByVal tagName As String) As XmlNodeList
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException
        End If
        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException
        End If

        'xmlDocumentの作成
        Dim chartExXmlDocument As New XmlDocument()
        Using stream As IO.Stream = openXmlPart.GetStream()
            chartExXmlDocument.Load(stream)
        End Using

        Return chartExXmlDocument.GetElementsByTagName(tagName)
    End Function


    ''' <summary>
    ''' Collects the formula (cx:f) of cx:strDim and cx:numDim under the first cx:data, plus cx:f
    ''' under the first cx:txData, keyed by tag name. Dictionary.Add throws if the same tag occurs
    ''' twice.
    ''' </summary>
    Private Function GetDefinedNameDictionary(ChartEx As OpenXmlPart) As SortedDictionary(Of String, String)
        ' A sorted dictionary makes IsSameDefinedname walk the keys in the same order for both
        ' workbooks, whatever the element order in the XML.
        Dim definedNameDictionary As New SortedDictionary(Of String, String)
        'チャートデータタグの取得
        Dim dataNodeList As XmlNodeList = Me.GetXmlNodeListByTagName(ChartEx, Verifier4_5_3.TagCxChartdata)
        '最初のタグを取り出す
        Dim firstItem As XmlNode = dataNodeList.Item(0)
        'cx:strDim,cx:numDimタグを取得
        Dim strDimCollection As XmlNodeList = firstItem.ChildNodes
        For Each node As XmlNode In strDimCollection
            Select Case node.Name
                Case Verifier4_5_3.TagCxStrDim
                    ' Only the formula is taken, not the cached points stored after it under the
                    ' dimension.
                    definedNameDictionary.Add(Verifier4_5_3.TagCxStrDim, node.Item(Verifier4_5_3.TagCxFormula).InnerText)
                Case Verifier4_5_3.TagCxNumDim
                    definedNameDictionary.Add(Verifier4_5_3.TagCxNumDim, node.Item(Verifier4_5_3.TagCxFormula).InnerText)
            End Select
        Next
        'タグcx:chartexのデータを取得
        '繰り返し系列の掌握タグの取得
        Dim nodeList As XmlNodeList = Me.GetXmlNodeListByTagName(ChartEx, Verifier4_5_3.TagCxTxData)
        ' The cx:txData formula is optional. When it is missing, the dictionary holds only the
        ' dimension keys. Only the direct cx:f child of the first cx:txData is taken, and it is
        ' stored under the key cx:f.
        If nodeList.Count > 0 Then
            Dim nameTag As XmlNode = nodeList.Item(0)
            Dim childList As XmlNodeList = nameTag.ChildNodes
            For Each node As XmlNode In childList
                Select Case node.Name
                    Case Verifier4_5_3.TagCxFormula
                        definedNameDictionary.Add(Verifier4_5_3.TagCxFormula, node.InnerText)
                    Case Else
                End Select
            Next
        End If

        Return definedNameDictionary

    End Function

    ''' <summary>
    ''' Appends the text of each run in order with no separator; a run without a text child adds
    ''' nothing.
    ''' </summary>
    Private Function GetGraphTitle(ByVal runs As List(Of DocumentFormat.OpenXml.Drawing.Run)) As String
        Dim resultValue As New StringBuilder
        For Each run As DocumentFormat.OpenXml.Drawing.Run In runs
            If run.Text Is Nothing Then
                Continue For
            End If
            resultValue.Append(run.Text.InnerText)
        Next

        Return resultValue.ToString
    End Function
    ''' <summary>
    ''' Walks the learner's keys only, so a key that only the answer chart has is never checked. For
    ''' each key, both formula strings are looked up as defined names through GetDefinedNames for
    ''' the sheet index, and their definitions must match. For example, a learner name N1 and an
    ''' answer name N2 pass when both are defined as the same range text, even though the names
    ''' themselves differ.
    ''' </summary>
    Private Function IsSameDefinedname(workDictionary As SortedDictionary(Of String, String), answerDictionary As SortedDictionary(Of String, String)) As Boolean

        'ワークブック内のシートの位置の取得
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(Verifier4_5_3.TargetSheetName)
        Dim answerIndex As Integer = Me.AnswerDocument.GetSheetIndex(Verifier4_5_3.TargetSheetName)
        'strDimに設定された値を取得し、数式のセル情報取得
        For Each workKeyValue As KeyValuePair(Of String, String) In workDictionary
            ' A tag that the learner's chart has and the answer chart lacks leaves answerValue
            ' empty, so the check fails.
            Dim answerValue As String = Nothing
            answerDictionary.TryGetValue(workKeyValue.Key, answerValue)
            If String.IsNullOrEmpty(answerValue) Then
                Return False
            End If

            ' The name must equal the formula string exactly, including letter case.
            Dim workDefinedName As DefinedName = WorkDocument.GetDefinedNames(workIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(workKeyValue.Value))
            Dim answerDefinedName As DefinedName = AnswerDocument.GetDefinedNames(answerIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(answerValue))

            '数式の値が一致するか調べる

            If workDefinedName Is Nothing OrElse Not answerDefinedName.Text.Equals(workDefinedName.Text) Then
                Return False
            End If

        Next

        Return True

    End Function
End Class
