' Checks a combination chart on the per-room summary sheet. The first bar chart and the first line
' chart must match the answer's, followed by the first chart's title text and then the Crosses
' value of its category axis. Once every XML check passes, the result comes from a shared status
' flag. IsSameGraphTitle compares paragraph counts first and then the run text that GetGraphTitle
' joins into one string.
Imports System.Linq
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパート問題 3.1-2 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_1_2
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

    ''' <summary>
    ''' シート名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetSheetName As String = "集計（部屋別）"

#End Region

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If targetSheetIndex < 0 Then
            Return False
        End If

        '50 
        If Not Me.IsSameBarChart(Me.WorkDocument.GetBarCharts(targetSheetIndex).FirstOrDefault, Me.AnswerDocument.GetBarCharts(answerSheetIndex).FirstOrDefault()) Then
            Return False
        End If

        ' Each plot type is taken as the first of its kind on the sheet and compared separately by
        ' a base-class helper.
        If Not Me.IsSameLineChart(Me.WorkDocument.GetLineCharts(targetSheetIndex).FirstOrDefault, Me.AnswerDocument.GetLineCharts(answerSheetIndex).FirstOrDefault()) Then
            Return False
        End If

        Dim workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart = Me.WorkDocument.GetCharts(targetSheetIndex).FirstOrDefault()
        Dim answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart = Me.AnswerDocument.GetCharts(answerSheetIndex).FirstOrDefault()

        ' Without a chart on the work sheet there is no title or axis to read, so the check fails
        ' here.
        If workChart Is Nothing Then
            Return False
        End If

        If Me.IsSameGraphTitle(workChart, answerChart) = False Then
            Return False
        End If

        ' A missing category axis, or one without Crosses, fails here, before Crosses is read
        ' from it below.
        If workChart.PlotArea.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxis)() Is Nothing Then
            Return False
        End If
        If workChart.PlotArea.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxis)().GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.Crosses)() Is Nothing Then
            Return False
        End If

        '他のパターンは失敗とする
        Dim workVal As String = CType(workChart.PlotArea.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxis)().GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.Crosses)().Val, String)
        ' Val converts to its text form, such as autoZero or max, so axes crossing at different
        ' positions compare unequal.
        Dim answerVal As String = CType(answerChart.PlotArea.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxis)().GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.Crosses)().Val, String)

        If Not answerVal.Equals(workVal) Then
            Return False
        End If

        ' With every XML check passed, the outcome is whatever the shared ExcelEx3_1_2Result flag
        ' holds.
        Return Excel16Manager.Excel15Status.ExcelEx3_1_2Result

    End Function

    ''' <summary>
    ''' グラフタイトルが一致するかどうかを返します。
    ''' </summary>
    ''' <param name="workChart"></param>
    ''' <param name="answerChart"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsSameGraphTitle(ByVal workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, ByVal answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        Dim workTitle As DocumentFormat.OpenXml.Drawing.Charts.Title = workChart.Title
        Dim answerTitle As DocumentFormat.OpenXml.Drawing.Charts.Title = answerChart.Title

        ' Two charts without a title count as the same.
        If (workTitle Is Nothing AndAlso answerTitle Is Nothing) Then
            Return True
        ElseIf (Me.IsExistEither(workTitle, answerTitle)) Then
            Return False
        End If

        Dim workParagraphs As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = workTitle.Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()
        Dim answerParagraphs As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Paragraph) = answerTitle.Descendants(Of DocumentFormat.OpenXml.Drawing.Paragraph)()

        ' Paragraph counts are compared before the text, so a title split over two lines fails
        ' against a one-line answer even when the joined text agrees.
        If (workParagraphs.Count <> answerParagraphs.Count) Then
            Return False
        Else

            ' Titles are compared as joined run text, so formatting differences between runs do
            ' not matter.
            Dim workTitleText As String = Me.GetGraphTitle(workChart)
            Dim answerTitleText As String = Me.GetGraphTitle(answerChart)

            If (Not workTitleText.Equals(answerTitleText)) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' グラフのタイトルを取得します。
    ''' </summary>
    ''' <param name="chart"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetGraphTitle(ByVal chart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As String
        ' A missing title or a missing ChartText gives an empty string instead of an error.
        If chart.Title Is Nothing Then
            Return String.Empty
        End If

        If chart.Title.ChartText Is Nothing Then
            Return String.Empty
        End If

        Dim runs As IEnumerable(Of DocumentFormat.OpenXml.Drawing.Run) = chart.Title.ChartText.Descendants(Of DocumentFormat.OpenXml.Drawing.Run)()

        ' A title with no runs also yields an empty string.
        If runs.Count() <= 0 Then
            Return String.Empty
        End If

        Dim ret As New System.Text.StringBuilder()

        ' Runs are joined in document order with no separator; e.g. runs Room and Total give
        ' RoomTotal.
        For Each run As DocumentFormat.OpenXml.Drawing.Run In runs
            ' A run with no text element is skipped and adds nothing.
            If run.Text Is Nothing Then
                Continue For
            End If

            ret.Append(run.Text.InnerText)
        Next

        Return ret.ToString()

    End Function

End Class
