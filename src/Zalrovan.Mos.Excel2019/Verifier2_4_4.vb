Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Compares the radar chart on the chart sheet with the model answer. Series count is checked
''' first, then each series' name, category range and value range.
''' </summary>
Public Class Verifier2_4_4
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' Both workbooks are searched for this sheet name, and the same name locates the chart in the
    ''' learner's file and in the model answer.
    ''' </summary>
    Private Const TargetSheetName = "上位3施設比較グラフ"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)


        'ワークブック：レーダーチャートを含むプロットエリア
        Dim workPlotAreas As List(Of DocumentFormat.OpenXml.Drawing.Charts.PlotArea) = WorkDocument.GetPlotAreas(workSheetIndex)
        ' Uses the first plot area that holds a radar chart anywhere below it. Any other charts on
        ' the sheet are ignored.
        Dim workPlotArea As DocumentFormat.OpenXml.Drawing.Charts.PlotArea = workPlotAreas.FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChart)().Count <> 0)
        ' A learner sheet without any radar chart fails here, before the answer's plot areas are
        ' read.
        If workPlotArea Is Nothing Then
            Return False
        End If
        ' The radar chart is taken from the plot area's direct children, and its series are its
        ' direct RadarChartSeries children in document order.
        Dim workRadarChart As DocumentFormat.OpenXml.Drawing.Charts.RadarChart = workPlotArea.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChart).FirstOrDefault
        Dim workSeriesList As List(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChartSeries) = workRadarChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChartSeries).ToList

        '解答：レーダーチャートを含むプロットエリア
        Dim answerPlotAreas As List(Of DocumentFormat.OpenXml.Drawing.Charts.PlotArea) = AnswerDocument.GetPlotAreas(answerSheetIndex)
        Dim answerPlotArea As DocumentFormat.OpenXml.Drawing.Charts.PlotArea = answerPlotAreas.FirstOrDefault(Function(t) t.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChart)().Count <> 0)
        ' The model answer must also hold a radar chart; if it does not, the check fails rather
        ' than passing by default.
        If answerPlotArea Is Nothing Then
            Return False
        End If

        Dim answerRadarChart As DocumentFormat.OpenXml.Drawing.Charts.RadarChart = answerPlotArea.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChart).FirstOrDefault
        Dim answerSeriesList As List(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChartSeries) = answerRadarChart.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChartSeries).ToList

        'データ系列数
        If workSeriesList.Count <> answerSeriesList.Count Then
            Return False
        End If

        ' Series are paired by position once the counts agree, so the same series in another order
        ' fails. For example, answer order A, B against learner order B, A fails at index 0 on the
        ' name.
        For i As Integer = 0 To workSeriesList.Count - 1
            ' Each series name is compared as the text of the cell reference formula behind it,
            ' not as the displayed name.
            Dim workSeriesItem As DocumentFormat.OpenXml.Drawing.Charts.RadarChartSeries = workSeriesList(i)
            Dim answerSeriesItem As DocumentFormat.OpenXml.Drawing.Charts.RadarChartSeries = answerSeriesList(i)
            '系列名
            If workSeriesItem.SeriesText.StringReference.Formula.InnerText <> answerSeriesItem.SeriesText.StringReference.Formula.InnerText Then
                Return False
            End If

            ' Category ranges are matched as exact formula text, so an absolute reference such as
            ' $A$2:$A$6 and a relative A2:A6 to the same cells count as different.
            Dim workAxisData As DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData = workSeriesItem.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault
            Dim answerAxisData As DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData = answerSeriesItem.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.CategoryAxisData).FirstOrDefault

            '項目軸範囲
            If workAxisData.StringReference.Formula.InnerText <> answerAxisData.StringReference.Formula.InnerText Then
                Return False
            End If

            ' Value ranges follow the same rule, comparing only the number reference formula text
            ' and never the cached numbers.
            Dim workNumberData As DocumentFormat.OpenXml.Drawing.Charts.Values = workSeriesItem.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault
            Dim answerNumberData As DocumentFormat.OpenXml.Drawing.Charts.Values = answerSeriesItem.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.Values).FirstOrDefault

            '数値範囲
            If workNumberData.NumberReference.Formula.InnerText <> answerNumberData.NumberReference.Formula.InnerText Then
                Return False
            End If
        Next
        ' Reaching here means every series agreed on name, category range and value range.
        Return True
    End Function
End Class
