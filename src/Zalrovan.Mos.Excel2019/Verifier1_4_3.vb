Imports System.Linq
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Checks that the bar chart on the target sheet of the work document matches the one in the answer
''' document. VerifyInner finds the sheet by name in both documents and compares the chart style
''' ids, taken from the first chart part that holds a bar chart. It then takes the last chart on the
''' sheet and passes it through IsSameChart to IsSamePlotArea. That comparison covers bar direction,
''' grouping, vary-colors, the data label flags, and the first series' values, title and category
''' data. Each comparison returns False at the first difference, and only the work document's sheet
''' and chart are checked for absence.
''' </summary>
Public Class Verifier1_4_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' The sheet is looked up by name in each document, so its index may differ between the work
    ''' and answer workbooks.
    ''' </summary>
    Private Const TargetSheetName As String = "売上数集計"

    Private Const TargetChartTitle As String = "商品別売上数"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)

        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the sheet was not found, so only the work document is checked for
        ' this case.
        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workChartParts As IEnumerable(Of ChartPart) = WorkDocument.GetChartParts(workSheetIndex)
        If workChartParts Is Nothing Then
            Return False
        End If

        ' A sheet's chart parts may hold other chart kinds, so the style is taken from the first
        ' part whose chart space contains any BarChart descendant.
        Dim workChartPart = workChartParts.FirstOrDefault(Function(c) c.ChartSpace.Descendants(Of BarChart)().Count() <> 0)

        Dim answerChartParts As IEnumerable(Of ChartPart) = AnswerDocument.GetChartParts(answerSheetIndex)
        Dim answerChartPart = answerChartParts.FirstOrDefault(Function(c) c.ChartSpace.Descendants(Of BarChart)().Count() <> 0)

        Dim workStyleId As String = WorkDocument.GetChartStyleId(workChartPart)
        Dim answerStyleId As String = AnswerDocument.GetChartStyleId(answerChartPart)

        ' Because Equals is called on the answer id, a work id of Nothing counts as a mismatch
        ' here.
        If Not answerStyleId.Equals(workStyleId) Then
            Return False
        End If

        ' The style came from the first bar chart part, but the structure is compared on the last
        ' chart of the sheet; with a single chart these are the same one.
        Dim workChart = WorkDocument.GetCharts(workSheetIndex).LastOrDefault

        If workChart Is Nothing Then
            Return False
        End If

        Dim answerChart = AnswerDocument.GetCharts(answerSheetIndex).LastOrDefault

        If Not IsSameChart(workChart, answerChart) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The plot area comparison is the only criterion, and its result is returned unchanged.
    ''' </summary>
    Private Function IsSameChart(workChart As Chart, answerChart As Chart) As Boolean
        If Not IsSamePlotArea(workChart, answerChart) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSamePlotArea(workChart As Chart, answerChart As Chart) As Boolean
        Dim workPlotArea = workChart.PlotArea
        Dim answerPlotArea = answerChart.PlotArea

        ' Both plot areas missing also fails, unlike the category data check below, where both
        ' missing passes.
        If workPlotArea Is Nothing OrElse answerPlotArea Is Nothing Then
            Return False
        End If

        Dim workBarChart = workPlotArea.Elements(Of BarChart)().FirstOrDefault()
        Dim answerBarChart = answerPlotArea.Elements(Of BarChart)().FirstOrDefault()

        If workBarChart Is Nothing OrElse answerBarChart Is Nothing Then
            Return False
        End If

        ' The bar direction (bar or column), the grouping and vary-colors are each compared on
        ' their Val attribute through the shared helper.
        If Not IsSameVal_OpenXmlSimpleType(workBarChart.BarDirection.Val, answerBarChart.BarDirection.Val, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workBarChart.BarGrouping.Val, answerBarChart.BarGrouping.Val, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workBarChart.VaryColors.Val, answerBarChart.VaryColors.Val, Nothing) Then
            Return False
        End If

        ' Data labels are compared at the bar chart level, not per series.
        If Not IsSameDataLabels(workBarChart, answerBarChart) Then
            Return False
        End If

        ' Only the first series of each chart is compared, so extra series in either chart are
        ' ignored.
        Dim workSeries As BarChartSeries = workBarChart.Elements(Of BarChartSeries)().FirstOrDefault
        Dim answerSeries As BarChartSeries = answerBarChart.Elements(Of BarChartSeries)().FirstOrDefault

        If Not IsSameValues(workSeries, answerSeries) Then
            Return False
        End If

        If Not IsSameSeriesText(workSeries, answerSeries) Then
            Return False
        End If

        If Not IsSameCategoryAxisData(workSeries, answerSeries) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The six show flags are compared pairwise, and the first differing flag ends the check.
    ''' </summary>
    Private Function IsSameDataLabels(work As BarChart, answer As BarChart) As Boolean
        Dim workDataLabels As DataLabels = work.Elements(Of DataLabels)().FirstOrDefault
        Dim answerDataLabels As DataLabels = answer.Elements(Of DataLabels)().FirstOrDefault

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowLegendKey), answerDataLabels.GetFirstChild(Of ShowLegendKey)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowValue), answerDataLabels.GetFirstChild(Of ShowValue)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowCategoryName), answerDataLabels.GetFirstChild(Of ShowCategoryName)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowSeriesName), answerDataLabels.GetFirstChild(Of ShowSeriesName)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowPercent), answerDataLabels.GetFirstChild(Of ShowPercent)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowBubbleSize), answerDataLabels.GetFirstChild(Of ShowBubbleSize)) Then
            Return False
        End If

        Return True
    End Function


    Private Function IsSameValues(work As BarChartSeries, answer As BarChartSeries) As Boolean
        Dim workValue As Values = work.Elements(Of Values)().FirstOrDefault
        Dim answerValue As Values = answer.Elements(Of Values)().FirstOrDefault

        ' Values are matched by the exact text of the number reference formula rather than by
        ' cached numbers, so two formulas for the same range that are written differently count as
        ' a mismatch.
        Dim workString = workValue.NumberReference.Formula.InnerText
        Dim answerString = answerValue.NumberReference.Formula.InnerText

        If Not workString.Equals(answerString) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameSeriesText(work As BarChartSeries, answer As BarChartSeries) As Boolean
        ' The series title must match first by its reference formula, then by the text of its
        ' first cached string point.
        Dim workString = work.SeriesText.StringReference.Formula.InnerText
        Dim answerString = answer.SeriesText.StringReference.Formula.InnerText

        If Not workString.Equals(answerString) Then
            Return False
        End If

        Dim workNumValue = work.SeriesText.StringReference.StringCache.Elements(Of StringPoint).FirstOrDefault.NumericValue.InnerText
        Dim answerNumValue = answer.SeriesText.StringReference.StringCache.Elements(Of StringPoint).FirstOrDefault.NumericValue.InnerText

        If Not workNumValue.Equals(answerNumValue) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameCategoryAxisData(work As BarChartSeries, answer As BarChartSeries) As Boolean
        Dim workCategoryAxisData As CategoryAxisData = work.Elements(Of CategoryAxisData)().FirstOrDefault
        Dim answerCategoryAxisData As CategoryAxisData = answer.Elements(Of CategoryAxisData)().FirstOrDefault

        Dim workStringReference = workCategoryAxisData.StringReference
        Dim answerStringReference = answerCategoryAxisData.StringReference

        ' Categories count as equal only when both series lack a string reference.
        If workStringReference Is Nothing AndAlso answerStringReference Is Nothing Then
            Return True
        End If

        ' The InnerText of the whole reference joins the formula and all cached point texts, so
        ' this compares everything at once; the formula and points are then compared separately.
        Dim workString = workStringReference.InnerText
        Dim answerString = answerStringReference.InnerText

        If Not workString.Equals(answerString) Then
            Return False
        End If

        Dim workFormulaString = workStringReference.Elements(Of Formula)().FirstOrDefault.Text
        Dim answerFormulaString = answerStringReference.Elements(Of Formula)().FirstOrDefault.Text

        If Not workFormulaString.Equals(answerFormulaString) Then
            Return False
        End If

        Dim workStringCache As StringCache = workStringReference.Elements(Of StringCache)().FirstOrDefault
        Dim answerStringCache As StringCache = answerStringReference.Elements(Of StringCache)().FirstOrDefault

        ' The declared point counts must agree before the loop indexes both lists in step.
        If workStringCache.PointCount.Val.Value <> answerStringCache.PointCount.Val.Value Then
            Return False
        End If

        Dim workStringPointList As List(Of StringPoint) = workStringCache.Elements(Of StringPoint).ToList
        Dim answerStringPointList As List(Of StringPoint) = answerStringCache.Elements(Of StringPoint).ToList

        ' Each index pairs the same category position, so three categories compare points 0, 1 and
        ' 2 of both lists by their text.
        For i As Integer = 0 To workStringPointList.Count - 1
            Dim workPoint = workStringPointList(i)
            Dim answerPoint = answerStringPointList(i)

            If Not workPoint.NumericValue.InnerText.Equals(answerPoint.NumericValue.InnerText) Then
                Return False
            End If
        Next

        Return True

    End Function

End Class
