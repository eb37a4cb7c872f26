Imports Zalrovan.Mos.Mos2019.Core
Imports System.Xml
Imports System.IO.Compression
Imports System.IO
''' <summary>
''' Checks the extended chart on the 分析 sheet by opening the saved workbook file as a zip archive
''' and comparing its raw chart XML with the same part of the answer workbook, instead of going
''' through the Open XML object model used for cells.
''' </summary>
Public Class Verifier2_2_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "分析"

    ''' <summary>
    ''' チャートの作成
    ''' </summary>
    Private Const PracticeWorkFileName As String = "e2-2-5.xlsx"

    ''' <summary>
    ''' チャートの作成
    ''' </summary>
    Private Const RealWorkFileName As String = "e2-2_ペンション案内_bp.xlsx"

    ''' <summary>
    ''' チャートの作成
    ''' </summary>
    Private Const AnswerFileName As String = "e2-2-f.xlsx"

    ''' <summary>
    ''' layoutId属性のタグ名
    ''' </summary>
    Private Const LayoutId As String = "layoutId"

    ''' <summary>
    ''' チャートの作成
    ''' Sheet分析、チャートオブジェクトがあればTrue
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' The sheet index is used only to test that the sheet exists; the chart itself is read
        ' from the file on disk, not from WorkDocument.
        Dim work = WorkDocument.GetSheetIndex(TargetSheetName)

        ''シート存在チェック
        If work < 0 Then
            Return False
        End If

        ''ファイルを開く
        Dim DirectoryInfoWork = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        ' The practice workbook is looked up by its fixed name in the user's Documents folder
        ' (SpecialFolder.Personal), so the check depends on the file having been saved there under
        ' that name.
        Dim ReadFileInfoWork = New FileInfo(Path.Combine(DirectoryInfoWork.FullName, PracticeWorkFileName))

        ' The answer file comes from the verifier that the factory returns for this task row.
        Dim verifier As AbstractVerifier = VerifierFactory.GetVerifier(TaskRow)

        ' ReadZip returns Nothing when the workbook has no xl/charts/chartEx1.xml, and that is how
        ' a missing chart is detected.
        Dim workxml = ReadZip(ReadFileInfoWork.FullName)
        If workxml Is Nothing Then
            Return False
        End If
        ' The answer part is read from the answer workbook of the verifier that the factory
        ' returned, through the same ReadZip path.
        Dim answerxml = ReadZip(verifier.AnswerFile.FullName)

        ''チャートがある場合は同じか比較
        If Not IsSameChartEx(workxml, answerxml) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 実地問題と模擬問題に使用するロジックが異なる場合にオーバーライドする
    ''' Sheet分析、チャートオブジェクトがあればTrue
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean
        ' Follows the same steps as VerifyInner, and only the workbook file name differs, so a
        ' change to one method usually needs the same change in the other.
        Dim work = WorkDocument.GetSheetIndex(TargetSheetName)

        ''シート存在チェック
        If work < 0 Then
            Return False
        End If

        ''ファイルを開く
        Dim DirectoryInfoWork = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal))
        Dim ReadFileInfoWork = New FileInfo(Path.Combine(DirectoryInfoWork.FullName, RealWorkFileName))

        Dim verifier As AbstractVerifier = VerifierFactory.GetVerifier(TaskRow)

        Dim workxml = ReadZip(ReadFileInfoWork.FullName)
        ' A workbook without xl/charts/chartEx1.xml fails here.
        If workxml Is Nothing Then
            Return False
        End If
        Dim answerxml = ReadZip(verifier.AnswerFile.FullName)

        ''チャートがある場合は同じか比較
        If Not IsSameChartEx(workxml, answerxml) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Opens the file as a zip archive, reads the chart part as UTF-8 text and parses it with
    ''' LoadXml. The resolver is cleared first so parsing fetches nothing external, and Using closes
    ''' the archive on both the early Nothing return and the normal return.
    ''' </summary>
    Private Function ReadZip(FileName As String) As XmlDocument
        Dim doc As XmlDocument = New XmlDocument
        doc.XmlResolver = Nothing
        Dim res As String
        Using zip As ZipArchive = ZipFile.OpenRead(FileName)
            ' Only the first extended-chart part is read. A chart stored under any other part
            ' number is not found, and Nothing is returned.
            Dim target As ZipArchiveEntry = zip.GetEntry("xl/charts/chartEx1.xml")
            If target Is Nothing Then
                Return Nothing
            End If

            Using reader As StreamReader = New StreamReader(target.Open(), System.Text.Encoding.GetEncoding("utf-8"))
                res = reader.ReadToEnd()
            End Using

            doc.LoadXml(res)
        End Using

        Return doc
    End Function
    ''' <summary>
    ''' Compares the extended-chart XML tag by tag, then the series layout, then the absence of a
    ''' legend. The first mismatch fails.
    ''' </summary>
    Private Function IsSameChartEx(workxml As XmlDocument, answerxml As XmlDocument) As Boolean


        ''cx:strDim
        If Not IsSameNode(workxml, answerxml, "cx:strDim") Then
            ' Each call compares every element with that tag anywhere in the chart part, not only
            ' those under one parent, so the tags are checked across titles, labels and series
            ' alike.
            Return False
        End If

        ''cx:numDim
        If Not IsSameNode(workxml, answerxml, "cx:numDim") Then
            Return False
        End If

        ''cx:title
        If Not IsSameNode(workxml, answerxml, "cx:title") Then
            Return False
        End If

        ''cx:v
        If Not IsSameNode(workxml, answerxml, "cx:v") Then
            Return False
        End If

        ''a:bodyPr
        If Not IsSameNode(workxml, answerxml, "a:bodyPr") Then
            Return False
        End If

        ''a:pPr
        If Not IsSameNode(workxml, answerxml, "a:pPr") Then
            Return False
        End If

        ''a:defRPr
        If Not IsSameNode(workxml, answerxml, "a:defRPr") Then
            Return False
        End If

        ''a:sysClr
        If Not IsSameNode(workxml, answerxml, "a:sysClr") Then
            Return False
        End If

        ''a:lumMod
        If Not IsSameNode(workxml, answerxml, "a:lumMod") Then
            Return False
        End If

        ''a:lumOff
        If Not IsSameNode(workxml, answerxml, "a:lumOff") Then
            Return False
        End If

        ''a:lumOff
        If Not IsSameNode(workxml, answerxml, "a:lumOff") Then
            Return False
        End If

        ''a:latin
        If Not IsSameNode(workxml, answerxml, "a:latin") Then
            Return False
        End If

        ''a:ea
        If Not IsSameNode(workxml, answerxml, "a:ea") Then
            Return False
        End If

        ''a:cs
        If Not IsSameNode(workxml, answerxml, "a:cs") Then
            Return False
        End If

        ''a:rPr
        If Not IsSameNode(workxml, answerxml, "a:rPr") Then
            Return False
        End If

        ''a:latin
        If Not IsSameNode(workxml, answerxml, "a:latin") Then
            Return False
        End If

        ''a:ea
        If Not IsSameNode(workxml, answerxml, "a:ea") Then
            Return False
        End If

        ''cx:visibility
        If Not IsSameNode(workxml, answerxml, "cx:visibility") Then
            Return False
        End If

        ''cx:separator
        If Not IsSameNode(workxml, answerxml, "cx:separator") Then
            Return False
        End If

        ''cx:dataId
        If Not IsSameNode(workxml, answerxml, "cx:dataId") Then
            Return False
        End If

        ''cx:series
        Dim WorkSeriesNodes = workxml.GetElementsByTagName("cx:series")
        ' Series are paired by document order. Their counts must match first, so a chart with one
        ' series more or fewer fails before any layoutId is read.
        Dim AnswerSeriesNodes = answerxml.GetElementsByTagName("cx:series")

        If WorkSeriesNodes.Count <> AnswerSeriesNodes.Count Then
            Return False
        End If

        For i As Integer = 0 To WorkSeriesNodes.Count - 1
            Dim workSeriesNode = WorkSeriesNodes.Item(i)
            Dim answerSeriesNode = AnswerSeriesNodes.Item(i)
            ' ItemOf returns Nothing when the work series has no layoutId attribute, and that case
            ' fails. For example, if the answer's first series has layoutId X and the work's first
            ' series has Y, the check fails even when a later work series has X.
            Dim workLayoutId = workSeriesNode.Attributes.ItemOf(LayoutId)
            If workLayoutId Is Nothing OrElse workLayoutId.Value.Equals(answerSeriesNode.Attributes.ItemOf(LayoutId).Value) = False Then
                Return False
            End If
        Next

        ''凡例がないこと
        Dim WorklegendData = workxml.GetElementsByTagName("cx:legend")
        ' Only the work chart is searched for a legend, so any cx:legend element fails whatever
        ' the answer file contains.
        If WorklegendData.Count > 0 Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' ノードの属性の全てがあっていればTrue
    ''' </summary>
    ''' <param name="workXml"></param>
    ''' <param name="answerXml"></param>
    ''' <param name="TagName"></param>
    ''' <returns></returns>
    Private Function IsSameNode(workXml As XmlDocument, answerXml As XmlDocument, TagName As String) As Boolean


        ' The tag is matched by qualified name, so the prefix must be exactly "cx:" or "a:". The
        ' same namespace under another prefix is not found.
        Dim WorkNodes = workXml.GetElementsByTagName(TagName)
        ' Nodes from the two documents are paired by their position in document order, not by
        ' parent or content.
        Dim AnswerNodes = answerXml.GetElementsByTagName(TagName)

        ''存在確認
        For i As Integer = 0 To AnswerNodes.Count - 1

            ' The loop is driven by the answer's nodes, so extra work nodes are ignored. With 2
            ' answer nodes and 3 work nodes, only the first 2 work nodes are compared. With 3
            ' answer nodes and 2 work nodes, Item(2) yields Nothing and the check fails. An answer
            ' with no such tag passes any work file.
            Dim AnswerOneNode = AnswerNodes.Item(i)
            Dim WorkOneNode = WorkNodes.Item(i)
            If WorkOneNode Is Nothing Then
                Return False
            End If

            ''属性確認
            For j As Integer = 0 To AnswerOneNode.Attributes.Count - 1
                ' Attributes are compared by position, not by name, so the work node must list the
                ' answer's attributes in the same order. With 2 answer attributes and 3 work
                ' attributes, the third is never looked at; with fewer work attributes, Item
                ' returns Nothing and the check fails.
                Dim AnswerOneAttribute = AnswerOneNode.Attributes.Item(j)
                Dim WorkOneAttribute = WorkOneNode.Attributes.Item(j)

                ''属性の値確認
                If WorkOneAttribute Is Nothing OrElse WorkOneAttribute.Value.Equals(AnswerOneAttribute.Value) = False Then
                    Return False
                End If
            Next

        Next

        ' Reached when every answer node had a partner whose leading attributes matched. Child
        ' elements and text content are not compared here; they are covered only by separate calls
        ' for their own tags.
        Return True
    End Function

End Class
