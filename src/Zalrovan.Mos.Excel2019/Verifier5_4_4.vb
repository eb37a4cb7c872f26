' Compares the extended (chartEx) chart on the target sheet of the work workbook with the answer's
' and returns False at the first difference. VerifyInner takes the first chartEx part under each
' sheet's drawing. It then checks, in order, the series layoutId values, the data ranges resolved
' through defined names, the paragraph count and the joined run text. Each lookup parses the part
' again through GetXmlNodeListByTagName or GetElementsByTagName. VerifyInnerMistake looks only at
' where the drawing's first two-cell anchor starts, using IsSettingCellFromRight.
Imports System.Text
Imports System.Xml
Imports System.Reflection
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier5_4_4

    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Looked up by name in both workbooks, so the work and answer sheets are paired by name rather
    ''' than by position.
    ''' </summary>
    Private Const TargetSheetName As String = "返品理由"

    ''' <summary>
    ''' Tag names keep their prefix because XmlDocument.GetElementsByTagName and XmlNode.Item match
    ''' the qualified name, so a part that writes the same namespace with another prefix finds no
    ''' elements.
    ''' </summary>
    Private Const TagCxStrDim As String = "cx:strDim"
    Private Const TagCxNumDim As String = "cx:numDim"
    Private Const TagCxChartdata As String = "cx:data"
    Private Const TagCxTxData As String = "cx:txData"
    Private Const TagCxFormula As String = "cx:f"
    Private Const TagCxSeries As String = "cx:series"
    Private Const TagAParagraph As String = "a:p"
    Private Const TagARun As String = "a:r"
    Private Const LayoutId As String = "layoutId"

    Private Const NontargetGraph As String = "グラフ 1"
    Private Const NonTargetGraphId As String = "2"

    Public Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workDrawingPart As DrawingsPart = WorkDocument.GetWorkSheetPart(workSheetIndex)?.DrawingsPart
        Dim answerDrawingPart As DrawingsPart = AnswerDocument.GetWorkSheetPart(answerSheetIndex).DrawingsPart
        If workDrawingPart Is Nothing Then Return False

        ' The first chartEx part related to the drawing is taken as the chart; a drawing with only
        ' shapes or pictures fails.
        Dim workChartEx As IdPartPair = workDrawingPart.Parts.FirstOrDefault(Function(p) TypeOf p.OpenXmlPart Is ExtendedChartPart)
        Dim answerChartEx As IdPartPair = answerDrawingPart.Parts.FirstOrDefault(Function(p) TypeOf p.OpenXmlPart Is ExtendedChartPart)
        If workChartEx Is Nothing Then Return False

        ' Series are paired in document order, so the same layouts written in a different order
        ' fail.
        Dim workSeries As XmlNodeList = GetXmlNodeListByTagName(workChartEx.OpenXmlPart, TagCxSeries)
        Dim answerSeries As XmlNodeList = GetXmlNodeListByTagName(answerChartEx.OpenXmlPart, TagCxSeries)

        If workSeries.Count <> answerSeries.Count Then Return False
        For index As Integer = 0 To workSeries.Count - 1
            Dim workNode As XmlNode = workSeries(index)
            Dim answerNode As XmlNode = answerSeries(index)
            Dim workLayoutId As XmlAttribute = workNode.Attributes(LayoutId)
            ' A work series without layoutId fails, and the values must match as exact,
            ' case-sensitive strings.
            If workLayoutId Is Nothing OrElse Not answerNode.Attributes(LayoutId).Value.Equals(workLayoutId.Value) Then Return False
        Next

        ' The keys are tag names, so each key holds one value. Only the first cx:data is read, a
        ' second cx:strDim or cx:numDim makes Add throw instead of returning False, and of several
        ' cx:f the last one is kept.
        Dim workDictionary As SortedDictionary(Of String, String) = GetDefinedNameDictionary(workChartEx.OpenXmlPart)
        Dim answerDictionary As SortedDictionary(Of String, String) = GetDefinedNameDictionary(answerChartEx.OpenXmlPart)
        If Not IsSameDefinedname(workDictionary, answerDictionary) Then Return False

        ' Paragraphs are collected from the whole chartEx part, not only the title, and only their
        ' number is compared.
        Dim workParagraphs As List(Of DocumentFormat.OpenXml.Drawing.Paragraph) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(workChartEx.OpenXmlPart, TagAParagraph)
        If workParagraphs.Count = 0 Then Return False

        Dim answerParagraphs As List(Of DocumentFormat.OpenXml.Drawing.Paragraph) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Paragraph)(answerChartEx.OpenXmlPart, TagAParagraph)
        If workParagraphs.Count <> answerParagraphs.Count Then Return False

        Dim workRuns As List(Of DocumentFormat.OpenXml.Drawing.Run) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(workChartEx.OpenXmlPart, TagARun)
        If workRuns.Count = 0 Then Return False

        Dim answerRuns As List(Of DocumentFormat.OpenXml.Drawing.Run) = GetElementsByTagName(Of DocumentFormat.OpenXml.Drawing.Run)(answerChartEx.OpenXmlPart, TagARun)

        ' GetGraphTitle joins every run in the part in document order, so text from other text
        ' bodies is included; runs "Return" and " reasons" give "Return reasons".
        Dim workGraphTitle As String = GetGraphTitle(workRuns)
        Dim answerGraphTitle As String = GetGraphTitle(answerRuns)
        ' String.Equals is ordinal and case-sensitive, so any extra space or different character
        ' width fails.
        If Not workGraphTitle.Equals(answerGraphTitle) Then Return False

        Return True
    End Function

    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)

        Dim workDrawingPart As DrawingsPart = WorkDocument.GetWorkSheetPart(workSheetIndex)?.DrawingsPart
        If workDrawingPart Is Nothing Then Return False
        Dim workTwoCellAnchor As TwoCellAnchor = workDrawingPart.RootElement.Descendants(Of TwoCellAnchor)().FirstOrDefault()
        If workTwoCellAnchor Is Nothing Then Return False

        ' Row 9 becomes row id 8 and column C its zero-based id; the offsets are in EMU and limit
        ' how far into the cell left or below the start may lie.
        If Not IsSettingCellFromRight(workTwoCellAnchor, 9, "C", 400000, 150000) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Tests only the start marker of the anchor against a one-based row and a column letter.
    ''' Marker ids are zero-based, so one is taken from both target values before comparing.
    ''' </summary>
    Protected Function IsSettingCellFromRight(target As TwoCellAnchor, row As Integer, columnLetter As String, allowCenterColOffset As Integer, allowCenterRowOffset As Integer) As Boolean
        Dim targetRowId As Integer = row - 1
        Dim targetColumnId As Integer = Zalrovan.Mos.Mos2019.Core.SpreadsheetDocument.GetColumnNumberFromLetter(columnLetter) - 1

        Dim rowId As Integer = CInt(target.FromMarker.RowId.InnerText)
        Dim rowOffset As Integer = CInt(target.FromMarker.RowOffset.InnerText)
        Dim colId As Integer = CInt(target.FromMarker.ColumnId.InnerText)
        Dim colOffset As Integer = CInt(target.FromMarker.ColumnOffset.InnerText)

        ' Any column at or right of the target passes. With allowance 400000, a start one column
        ' left at offset 300000 passes, at 400000 it fails, and two columns left fails whatever
        ' the offset.
        If colId < targetColumnId Then
            If colId < targetColumnId - 1 OrElse colOffset >= allowCenterColOffset Then Return False
        End If

        ' A start in or above the target row passes. One row below passes only with an offset below
        ' allowCenterRowOffset, and anything further down fails.
        If rowId > targetRowId Then
            ' With the values from VerifyInnerMistake the target row id is 8: row id 9 at offset
            ' 100000 passes, at 150000 it fails, and row id 10 fails.
            If rowId > targetRowId + 1 OrElse rowOffset >= allowCenterRowOffset Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Parses the part into a new XmlDocument and builds one T from the outer XML of each element
    ''' with the given qualified name, in document order. T needs a public constructor taking one
    ''' String, as Open XML SDK element types have. A null part or empty tag name throws
    ''' ArgumentNullException.
    ''' </summary>
    Private Overloads Function GetElementsByTagName(Of T)(openXmlPart As OpenXmlPart, tagName As String) As List(Of T)
        If openXmlPart Is Nothing Then Throw New ArgumentNullException()
        If String.IsNullOrEmpty(tagName) Then Throw New ArgumentNullException()
        Dim xmlDoc As New XmlDocument()
        Using stream As IO.Stream = openXmlPart.GetStream()
            xmlDoc.Load(stream)
        End Using
        Dim result As New List(Of T)
        Dim xmlNodeList As XmlNodeList = xmlDoc.GetElementsByTagName(tagName)
        Dim constructor As ConstructorInfo = GetType(T).GetConstructor(New List(Of Type) From {
                                                                        GetType(String)
                                                                   }.ToArray())
        For index As Integer = 0 To xmlNodeList.Count - 1
            Dim xmlNode As XmlNode = xmlNodeList(index)
            result.Add(constructor.Invoke(New List(Of Object) From {
            xmlNode.OuterXml
            }.ToArray()))

        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns the XmlNodeList itself, whose nodes belong to a document created for this call
    ''' alone.
    ''' </summary>
    Private Function GetXmlNodeListByTagName(openXmlPart As OpenXmlPart, tagName As String) As XmlNodeList
        If openXmlPart Is Nothing Then Throw New ArgumentNullException()
        If String.IsNullOrEmpty(tagName) Then Throw New ArgumentNullException()
        Dim xmlDoc As New XmlDocument()
        Using stream As IO.Stream = openXmlPart.GetStream()
            xmlDoc.Load(stream)
        End Using
        Return xmlDoc.GetElementsByTagName(tagName)
    End Function

    ''' <summary>
    ''' Maps tag names to formula text. cx:strDim and cx:numDim take the cx:f of that dimension in
    ''' the first cx:data, and cx:f takes a formula found under any cx:txData in the part. For
    ''' example, a text dimension plus a series name formula gives the keys cx:strDim and cx:f.
    ''' </summary>
    Private Function GetDefinedNameDictionary(ChartEx As OpenXmlPart) As SortedDictionary(Of String, String)
        Dim result As New SortedDictionary(Of String, String)
        Dim xmlNodeListData As XmlNodeList = GetXmlNodeListByTagName(ChartEx, TagCxChartdata)

        ' The part needs at least one cx:data; children other than the two dimension kinds are
        ' passed over.
        Dim xmlNode As XmlNode = xmlNodeListData.Item(0)
        Dim xmlNodeList As XmlNodeList = xmlNode.ChildNodes
        For Each node As XmlNode In xmlNodeList
            Dim nodeName As String = node.Name

            Select Case nodeName
                ' Each dimension needs a cx:f child, because node.Item returns the first child
                ' element of that name.
                Case TagCxStrDim
                    ' Only the formula (cx:f) is taken, not the cached values stored after it.
                    result.Add(TagCxStrDim, node.Item(TagCxFormula).InnerText)
                Case TagCxNumDim
                    result.Add(TagCxNumDim, node.Item(TagCxFormula).InnerText)
                Case Else
            End Select
        Next

        Dim xmlNodeListTxData As XmlNodeList = GetXmlNodeListByTagName(ChartEx, TagCxTxData)
        ' The indexer adds or replaces, so repeated formulas never throw; with no cx:txData there
        ' is no cx:f key.
        If xmlNodeListTxData.Count > 0 Then
            For Each node As XmlNode In xmlNodeListTxData
                Dim dataNodes As XmlNodeList = node.ChildNodes
                For Each dataNode As XmlNode In dataNodes
                    Select Case dataNode.Name
                        Case TagCxFormula
                            result(TagCxFormula) = dataNode.InnerText
                    End Select
                Next
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs without an a:t child add nothing, and an empty list gives an empty string.
    ''' </summary>
    Private Function GetGraphTitle(runs As List(Of DocumentFormat.OpenXml.Drawing.Run)) As String
        Dim sb As New StringBuilder()

        For Each run As DocumentFormat.OpenXml.Drawing.Run In runs
            Dim t As DocumentFormat.OpenXml.Drawing.Text = run.Text
            If t Is Nothing Then Continue For
            sb.Append(t.InnerText)
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Treats each stored formula text as a defined name and finds it by exact name among the names
    ''' GetDefinedNames returns for each sheet index. The Text of the two names is then compared, so
    ''' differently named names holding the same reference pass. Keys found only in the answer are
    ''' never read.
    ''' </summary>
    Private Function IsSameDefinedname(workDictionary As SortedDictionary(Of String, String), answerDictionary As SortedDictionary(Of String, String)) As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        For Each workKvp As KeyValuePair(Of String, String) In workDictionary
            ' A key the work file has and the answer lacks fails. An empty answer value skips that
            ' key.
            If Not answerDictionary.ContainsKey(workKvp.Key) Then Return False
            Dim answerValue As String = answerDictionary(workKvp.Key)
            If String.IsNullOrEmpty(answerValue) Then
                Continue For
            End If

            Dim workDefinedName As DefinedName = WorkDocument.GetDefinedNames(workSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(workKvp.Value))
            Dim answerDefinedName As DefinedName = AnswerDocument.GetDefinedNames(answerSheetIndex).FirstOrDefault(Function(d) d.Name.Value.Equals(answerValue))

            If Not answerDefinedName.Text.Equals(workDefinedName.Text) Then Return False
        Next

        Return True
    End Function

End Class
