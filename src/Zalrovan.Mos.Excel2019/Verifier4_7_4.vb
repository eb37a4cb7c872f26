' Compares the radar chart on the target sheet in the work and answer workbooks. It checks the
' chart title first, then the number of series, then, for each series paired by position, the
' formula text of its name, its categories and its values. Charts and plot areas are each chosen
' as the first one that contains a RadarChart descendant. Because series are paired by index, the
' same series in a different order fail.
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_7_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "ランキング分析"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        'グラフの存在確認
        Dim workChart As Chart = WorkDocument.GetCharts(workSheetIndex).FirstOrDefault(Function(c) c.Descendants(Of RadarChart).Count() <> 0)
        Dim answerChart As Chart = AnswerDocument.GetCharts(answerSheetIndex).FirstOrDefault(Function(c) c.Descendants(Of RadarChart).Count() <> 0)

        'レーダーチャートのタイトルを確認
        If Not IsSameGraphTitle(workChart, answerChart) Then
            Return False
        End If

        ' The plot area is looked up separately from the chart; the radar chart is then taken as a
        ' direct child of that plot area.
        Dim workPlotArea As PlotArea = WorkDocument.GetPlotAreas(workSheetIndex).FirstOrDefault(Function(t) t.Descendants(Of RadarChart).Count() <> 0)
        If workPlotArea Is Nothing Then
            Return False
        End If
        Dim workRadarChart As RadarChart = workPlotArea.Elements(Of RadarChart).FirstOrDefault
        Dim workSeriesList As List(Of RadarChartSeries) = workRadarChart.Elements(Of RadarChartSeries).ToList

        Dim answerPlotArea As PlotArea = AnswerDocument.GetPlotAreas(answerSheetIndex).FirstOrDefault(Function(t) t.Descendants(Of RadarChart).Count() <> 0)
        If answerPlotArea Is Nothing Then
            Return False
        End If
        Dim answerRadarChart As RadarChart = answerPlotArea.Elements(Of RadarChart).FirstOrDefault
        Dim answerSeriesList As List(Of RadarChartSeries) = answerRadarChart.Elements(Of RadarChartSeries).ToList

        'チャート対象データ数が同じでない場合はNG
        If workSeriesList.Count <> answerSeriesList.Count Then
            Return False
        End If

        For i As Integer = 0 To workSeriesList.Count - 1

            Dim workSeries As RadarChartSeries = workSeriesList(i)
            Dim answerSeries As RadarChartSeries = answerSeriesList(i)

            '比較元となるイメージシートの見出し取得
            If workSeries.SeriesText?.StringReference?.Formula?.InnerText <> answerSeries.SeriesText.StringReference.Formula.InnerText Then
                Return False
            End If

            '分類項目（軸ラベルシリーズ）が異なる場合はNG
            If workSeries.Elements(Of CategoryAxisData).FirstOrDefault?.StringReference?.Formula?.InnerText <> answerSeries.Elements(Of CategoryAxisData).FirstOrDefault.StringReference.Formula.InnerText Then
                Return False
            End If

            '第1目盛単位シリーズを比較
            If workSeries.Elements(Of Values).FirstOrDefault?.NumberReference?.Formula?.InnerText <> answerSeries.Elements(Of Values).FirstOrDefault.NumberReference.Formula.InnerText Then
                Return False
            End If

        Next

        Return True

    End Function




End Class
