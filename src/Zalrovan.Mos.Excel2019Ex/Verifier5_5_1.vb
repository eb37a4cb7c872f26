' Checks the chart on the 競合店調査① sheet against the answer; the trailing space is part of the sheet
' name looked up. The first bar chart and the first line chart must each match, the first chart's
' title text must agree, and its first category axis must have the same crosses value.
' IsSameGraphTitle checks title presence and paragraph counts before handing the text to
' GetGraphTitle, which concatenates the title's run texts.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml.Drawing
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_1
    Inherits AbstractSpreadsheetVerifier

    ' 操作対象のシート名
    Private Const TargetSheetName As String = "競合店調査① "

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIdx < 0 Then
            Return False
        End If

        ' 1.グラフ種類
        If Not IsSameBarChart(WorkDocument.GetBarCharts(workSheetIdx).FirstOrDefault(), AnswerDocument.GetBarCharts(answerSheetIdx).FirstOrDefault()) Then
            Return False
        End If
        If Not IsSameLineChart(WorkDocument.GetLineCharts(workSheetIdx).FirstOrDefault(), AnswerDocument.GetLineCharts(answerSheetIdx).FirstOrDefault()) Then
            Return False
        End If

        ' The first chart on each sheet is the one used for the title and axis checks.
        Dim chart_workSheet As DocumentFormat.OpenXml.Drawing.Charts.Chart = WorkDocument.GetCharts(workSheetIdx).FirstOrDefault()
        Dim chart_answerSheet As DocumentFormat.OpenXml.Drawing.Charts.Chart = AnswerDocument.GetCharts(answerSheetIdx).FirstOrDefault()

        ' 2.グラフタイトル
        If chart_workSheet Is Nothing Then
            Return False
        End If
        If Not Me.IsSameGraphTitle(chart_workSheet, chart_answerSheet) Then
            Return False
        End If

        ' 3.横（項目）軸ラベル
        Dim catAxis As DocumentFormat.OpenXml.Drawing.Charts.CategoryAxis = chart_workSheet.PlotArea.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxis)()
        If catAxis Is Nothing Then
            Return False
        End If
        ' Only the crossing setting of the first category axis is compared. An axis that crosses at
        ' a value (crossesAt) has no crosses element, so it fails.
        If catAxis.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.Crosses)() Is Nothing Then
            Return False
        End If
        Dim crosses As String = catAxis.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.Crosses)().Val
        ' The answer chart's category axis and its crosses element are read without Nothing
        ' checks, so the answer workbook must contain both.
        Dim crosses_Answer As String = chart_answerSheet.PlotArea.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxis)().GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.Crosses)().Val
        ' The crosses values are compared as strings, with the answer's value as the receiver.
        If Not crosses_Answer.Equals(crosses) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Titles match when both charts lack one, and fail when only one chart has one. Otherwise the
    ''' title paragraph counts must agree first, and then the concatenated run text must be equal.
    ''' The same text split into a different number of paragraphs therefore fails.
    ''' </summary>
    Private Function IsSameGraphTitle(ByVal workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, ByVal answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        Dim title As DocumentFormat.OpenXml.Drawing.Charts.Title = workChart.Title
        Dim title_answer As DocumentFormat.OpenXml.Drawing.Charts.Title = answerChart.Title
        If title Is Nothing AndAlso title_answer Is Nothing Then
            Return True
        End If
        If title Is Nothing OrElse title_answer Is Nothing Then
            Return False
        End If
        ' Descendants counts paragraphs anywhere inside the title element, not only those in its
        ' text body.
        Dim paragraphs As IEnumerable(Of Paragraph) = title.Descendants(Of Paragraph)()
        Dim paragraphs_answer As IEnumerable(Of Paragraph) = title_answer.Descendants(Of Paragraph)()
        If paragraphs.Count <> paragraphs_answer.Count Then
            Return False
        End If

        ' タイトルの文字列を比較
        Dim graphTitle As String = Me.GetGraphTitle(workChart)
        Dim graphTitle_answer As String = Me.GetGraphTitle(answerChart)

        ' An empty string from GetGraphTitle matches only another empty title text.
        If Not graphTitle.Equals(graphTitle_answer) Then
            Return False
        End If
        Return True

    End Function


    ''' <summary>
    ''' Joins the text of every run under the title's ChartText in document order. A missing title,
    ''' missing ChartText or no runs each give an empty string.
    ''' </summary>
    Private Function GetGraphTitle(ByVal chart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As String
        If chart.Title Is Nothing Then
            Return String.Empty
        End If

        If chart.Title.ChartText Is Nothing Then
            Return String.Empty
        End If

        Dim runs As IEnumerable(Of Run) = chart.Title.ChartText.Descendants(Of Run)()
        If runs.Count() <= 0 Then
            Return String.Empty
        End If

        Dim targetText As New System.Text.StringBuilder
        For Each current As Run In runs
            ' Runs without a Text element are skipped rather than causing a failure.
            If current.Text Is Nothing Then
                Continue For
            End If

            ' Runs are appended with no separator, so "Sales" and " 2019" in two runs give "Sales
            ' 2019".
            targetText.Append(current.Text.InnerText)
        Next

        Return targetText.ToString()

    End Function

End Class
