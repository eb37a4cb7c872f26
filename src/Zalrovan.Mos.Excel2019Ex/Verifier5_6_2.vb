' Compares the first extended chart (chartEx part) on the target sheet of the work document with
' the one in the answer document, returning False at the first difference. The checks run in this
' order: series layoutId values, bin-size values, data formulas resolved through the workbook's
' defined names, and the concatenated title text. Each XML lookup reloads the chart part into a
' fresh XmlDocument. GetDefinedNameDictionary collects the formulas that IsSameDefinedname then
' resolves against the defined names of each document.
Imports System.Text
Imports System.Xml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_6_2 : Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "筆記試験"
    Private Const TagCxStrDim = "cx:strDim"
    Private Const TagCxNumDim = "cx:numDim"
    Private Const TagCxChartdata = "cx:data"
    Private Const TagCxTxData = "cx:txData"
    Private Const TagCxFormula = "cx:f"
    Private Const TagCxSeries = "cx:series"
    Private Const TagCxBinSize = "cx:binSize"
    Private Const TagAParagraph = "a:p"
    Private Const TagARun = "a:r"
    Private Const LayoutId = "layoutId"
    Private Const Val = "val"

    ''' <summary>
    ''' ヒストグラムの分析を追加し、垂直(縦)軸はパーセントで表示、階級の幅は76で表示する。
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function VerifyInner() As Boolean
        ' A negative index means the sheet is missing, and that is checked only for the work
        ' document.
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workDrawingsPart = WorkDocument.GetWorkSheetPart(workSheetIndex).DrawingsPart
        Dim answerDrawingsPart = AnswerDocument.GetWorkSheetPart(answerSheetIndex).DrawingsPart
        ' Without a drawings part, or with one that has no chartEx part (only shapes or pictures),
        ' the sheet has no chart, so the task fails.
        If workDrawingsPart Is Nothing OrElse workDrawingsPart.ExtendedChartParts.FirstOrDefault() Is Nothing Then
            Return False
        End If

        'グラフが図のセット・系列を追加したグラフの押し込み以外で追加された
        Dim workChartEx = workDrawingsPart.ExtendedChartParts.FirstOrDefault()
        Dim answerChartEx = answerDrawingsPart.ExtendedChartParts.FirstOrDefault()

        ' Tag names are matched by qualified name, prefix included, so series written under a
        ' prefix other than "cx" would not be found.
        Dim workSeriesElementList = Me.GetXmlNodeListByTagName(workChartEx, TagCxSeries)
        Dim answerSeriesElementList = Me.GetXmlNodeListByTagName(answerChartEx, TagCxSeries)
        ' Series are paired by document order, so both charts must list the same number of series
        ' in the same sequence of layouts.
        If workSeriesElementList.Count() <> answerSeriesElementList.Count() Then
            Return False
        End If
        For i = 0 To workSeriesElementList.Count() - 1
            Dim workSeriesElement = workSeriesElementList(i)
            Dim answerSeriesElement = answerSeriesElementList(i)
            If workSeriesElement.Attributes(LayoutId) Is Nothing OrElse Not answerSeriesElement.Attributes(LayoutId).Value.Equals(workSeriesElement.Attributes(LayoutId).Value) Then
                Return False
            End If
        Next

        ' Values are compared as raw attribute strings, so "76" and "76.0" count as different;
        ' when neither chart has a binSize element both counts are zero and the loop passes.
        Dim workBinSizeElementList = Me.GetXmlNodeListByTagName(workChartEx, TagCxBinSize)
        Dim answerBinSizeElementList = Me.GetXmlNodeListByTagName(answerChartEx, TagCxBinSize)
        If workBinSizeElementList.Count() <> answerBinSizeElementList.Count() Then
            Return False
        End If
        For i = 0 To workBinSizeElementList.Count() - 1
            Dim workBinSizeElement = workBinSizeElementList(i)
            Dim answerBinSizeElement = answerBinSizeElementList(i)
            If Not answerBinSizeElement.Attributes(Val).Value.Equals(workBinSizeElement.Attributes(Val).Value) Then
                Return False
            End If
        Next

        'cx:dataタグ内タグの定義名関数と比較
        Dim workChartexDataTagDictionary = Me.GetDefinedNameDictionary(workChartEx)
        Dim answerChartexDataTagDictionary = Me.GetDefinedNameDictionary(answerChartEx)
        If Not Me.IsSameDefinedname(workChartexDataTagDictionary, answerChartexDataTagDictionary) Then
            Return False
        End If

        ' A chart with no a:r runs has no typed title text, which fails here before any comparison
        ' with the answer.
        Dim workRuns = Me.GetElementsByTagName(Of Run)(workChartEx, TagARun)
        If workRuns.Count = 0 Then
            Return False
        End If

        Dim answerRuns = Me.GetElementsByTagName(Of Run)(answerChartEx, TagARun)

        'グラフタイトルが解答データと同じかを確認する
        Dim workGraphTitle = Me.GetGraphTitle(workRuns)
        ' The concatenated titles must match exactly, with case and spacing taken into account.
        Dim answerGraphTitle = Me.GetGraphTitle(answerRuns)
        If Not workGraphTitle.Equals(answerGraphTitle) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds each T by reflection, passing the matched element's OuterXml to T's single-String
    ''' constructor, so T must have one; the part is re-read from its stream on every call.
    ''' </summary>
    Private Function GetElementsByTagName(Of T)(openXmlPart As OpenXmlPart, tagName As String) As List(Of T)

        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException()
        End If

        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException()
        End If

        Dim chartExXmlDocument As New System.Xml.XmlDocument()
        ' With no resolver, external DTDs or entities referenced by the part are not fetched while
        ' loading.
        chartExXmlDocument.XmlResolver = Nothing
        Using stream As IO.Stream = openXmlPart.GetStream()
            chartExXmlDocument.Load(stream)
        End Using
        Dim list As New List(Of T)
        Dim xmlNodeList = chartExXmlDocument.GetElementsByTagName(tagName)

        ' GetConstructor returns Nothing when T has no public constructor taking one String, and
        ' the Invoke below would then fail.
        Dim constructor = GetType(T).GetConstructor(New List(Of Type)({GetType(String)}).ToArray())

        For i = 0 To xmlNodeList.Count() - 1
            Dim xmlNode = xmlNodeList(i)
            list.Add(constructor.Invoke(New List(Of Object)({xmlNode.OuterXml}).ToArray()))
        Next

        Return list

    End Function

    ''' <summary>
    ''' Parses the part afresh on each call, so repeated lookups on the same chart reload and
    ''' reparse the whole part every time.
    ''' </summary>
    Private Function GetXmlNodeListByTagName(openXmlPart As OpenXmlPart, tagName As String) As XmlNodeList
        If openXmlPart Is Nothing Then
            Throw New ArgumentNullException()
        End If

        If String.IsNullOrEmpty(tagName) Then
            Throw New ArgumentNullException()
        End If

        Dim chartExXmlDocument As New System.Xml.XmlDocument()
        chartExXmlDocument.XmlResolver = Nothing
        Using stream As IO.Stream = openXmlPart.GetStream()
            chartExXmlDocument.Load(stream)
        End Using
        Return chartExXmlDocument.GetElementsByTagName(tagName)

    End Function

    ''' <summary>
    ''' cx:dataタグ内のcx:strDim,cx:numDim,cx:valタグとタグ内値をDictionaryにして戻す
    ''' </summary>
    ''' <param name="ChartEx">XLSXファイル内 xl/charts/chartEx配下のChartex</param>
    ''' <returns></returns>
    Private Function GetDefinedNameDictionary(ChartEx As OpenXmlPart) As SortedDictionary(Of String, String)

        ' Add throws on a duplicate key, so a second cx:strDim or cx:numDim under the first
        ' cx:data would raise an exception instead of returning False.
        Dim DefinedNameDictionary As New SortedDictionary(Of String, String)()

        '<cx:data>配下のcx:strDim,cx:numDimについて検索する
        Dim xmlNodeList = Me.GetXmlNodeListByTagName(ChartEx, TagCxChartdata)

        ' Only the first cx:data element is read, and the part must contain one, because Item(0)
        ' is Nothing otherwise.
        Dim xmlNode = xmlNodeList.Item(0)
        Dim xmlNodeChildList = xmlNode.ChildNodes
        For Each Definednamenode As XmlNode In xmlNodeChildList
            Select Case Definednamenode.Name
                Case TagCxStrDim
                    ' Only the formula (cx:f) is taken, not the cached values stored after it.
                    DefinedNameDictionary.Add(TagCxStrDim, Definednamenode.Item(TagCxFormula).InnerText)

                Case TagCxNumDim
                    DefinedNameDictionary.Add(TagCxNumDim, Definednamenode.Item(TagCxFormula).InnerText)
            End Select
        Next

        'グラフの系列毎の<cx:txData>配下のcx:fについて検索する
        Dim xmlNodeTxDataList = Me.GetXmlNodeListByTagName(ChartEx, TagCxTxData)

        ' Series text data is optional; only the first cx:txData is read, so at most one cx:f key
        ' comes from it.
        If xmlNodeTxDataList.Count > 0 Then

            Dim xmlNodeTxData = xmlNodeTxDataList.Item(0)
            Dim xmlNodeTxDataChildList = xmlNodeTxData.ChildNodes
            For Each nodeTxDataChild As XmlNode In xmlNodeTxDataChildList
                Select Case nodeTxDataChild.Name
                    Case TagCxFormula
                        DefinedNameDictionary.Add(TagCxFormula, nodeTxDataChild.InnerText)
                End Select
            Next
        End If

        Return DefinedNameDictionary
    End Function

    ''' <summary>
    ''' タイトルを構成するテキストを連結して返す
    ''' </summary>
    ''' <param name="runs"> タイトルを構成するテキスト(a:r)のリスト </param>
    ''' <returns></returns>
    Private Function GetGraphTitle(runs As List(Of Run)) As String

        ' Runs are joined with no separator: runs "Score " and "Dist" give "Score Dist", and runs
        ' with no text child add nothing.
        Dim title As New StringBuilder

        For Each r As Run In runs

            If r.Text Is Nothing Then
                Continue For
            End If

            title.Append(r.Text.InnerText)
        Next

        Return title.ToString()

    End Function

    ''' <summary>
    ''' グラフの系列のcx:strDim,cx:numDimと、一致するSheet名!定義名の値を取得し、比較する
    ''' </summary>
    ''' <param name="workDictionary">作成ドキュメントのcx:data配下のcx:strDim,cx:numDim,cx:fタグの値を格納したディクショナリ</param>
    ''' <param name="answerDictionary">解答ドキュメントのcx:data配下のcx:strDim,cx:numDim,cx:fタグの値を格納したディクショナリ</param>
    ''' <returns></returns>
    Private Function IsSameDefinedname(workDictionary As SortedDictionary(Of String, String), answerDictionary As SortedDictionary(Of String, String)) As Boolean

        ' For each key in the work dictionary, the formula stored there is treated as a
        ' defined-name name and looked up in each document's names for the sheet.
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        For Each pair In workDictionary

            ' The answer must hold every key the work holds, or answerValue stays empty and the check
            ' fails. Keys found only in the answer are not checked.
            Dim answerValue As String = Nothing
            ' TryGetValue leaves answerValue as Nothing when the key is missing, which
            ' IsNullOrEmpty below then rejects.
            answerDictionary.TryGetValue(pair.Key, answerValue)

            If String.IsNullOrEmpty(answerValue) Then
                Return False
            End If

            ' Name matching is exact and case-sensitive against the formula text taken from the
            ' chart.
            Dim workDefinedName = WorkDocument.GetDefinedNames(workSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(pair.Value))

            Dim answerDefinedName = AnswerDocument.GetDefinedNames(answerSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(answerValue))

            ' The two defined names may differ, because only their Text (what they refer to) is
            ' compared, so the same range under different names still passes.
            If workDefinedName Is Nothing OrElse Not answerDefinedName.Text.Equals(workDefinedName.Text) Then
                Return False
            End If
        Next

        ' An empty work dictionary reaches this line directly and counts as a match.
        Return True

    End Function
End Class
