' Grades a pie-of-pie chart task on the named sheet, leaving one chart out of the comparison. The
' chart counts of both documents must match, and each side then picks its chart that does not
' carry the excluded title. The work document's anchor that does not carry the excluded name is
' checked against a fixed cell placement. The picked charts are then compared by legend and by
' their of-pie plot: vary colours, split type, second-pie size, data labels, first series values
' formula, data points and category labels. Each check returns False at its first mismatch, and
' the anchor check runs before any chart setting is compared.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports DocumentFormat.OpenXml.Drawing.Spreadsheet

Public Class Verifier1_4_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上数集計"

    ''' <summary>
    ''' These three values mark the excluded chart: VerifyInner skips it by title, while
    ''' IsSameTwoCellAnchor skips its anchor by drawing name and uses the Id to reject any
    ''' other-named anchor that carries it.
    ''' </summary>
    Private Const NonTargetGraphName As String = "グラフ 1"
    Private Const NonTargetGraphTitle As String = "商品別売上数"
    Private Const NonTargetGraphId As String = "2"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer
        Dim answerSheetIndex As Integer
        Dim workCharts As IEnumerable(Of Chart)
        Dim answerCharts As IEnumerable(Of Chart)

        '目的のシートを取得する
        workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        workCharts = WorkDocument.GetCharts(workSheetIndex)
        answerCharts = AnswerDocument.GetCharts(answerSheetIndex)

        '個数が異なっていればfalse
        If Not workCharts.Count.ToString.Equals(answerCharts.Count.ToString) Then
            Return False
        End If

        'グラフ内の特定グラフ以外のグラフを取り出す
        Dim workTargetChart As New Chart
        ' The last chart whose title differs from the excluded title, or that has no title, becomes the target.
        For Each work In workCharts
            If work.Title?.InnerText = NonTargetGraphTitle Then
            Else
                If workTargetChart Is Nothing Then
                    Return False
                Else
                    workTargetChart = work
                End If
            End If
        Next


        ' The answer's charts are filtered by the same rule, so each side's last non-excluded
        ' chart is the one compared with the other's.
        Dim answerTargetChart As New Chart
        For Each answer In answerCharts
            If answer.Title.InnerText = NonTargetGraphTitle Then
            Else
                If answerTargetChart Is Nothing Then
                    Return False
                Else
                    answerTargetChart = answer
                End If
            End If
        Next

        'セルの位置が存在しなければfalse
        If Not IsSameTwoCellAnchor(workSheetIndex, answerSheetIndex) Then
            Return False
        End If

        'グラフの設定が不一致であればfalse
        If Not IsSameChart(workTargetChart, answerTargetChart) Then
            Return False
        End If


        '正解とする
        Return True

    End Function


    ''' <summary>
    ''' The legend is compared before the plot area, and the first differing part ends the
    ''' comparison.
    ''' </summary>
    Private Function IsSameChart(workChart As Chart, answerChart As Chart) As Boolean
        '凡例が異なっていればfalse
        If Not IsSameLegend(workChart, answerChart) Then
            Return False
        End If

        If Not IsSamePlotArea(workChart, answerChart) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Two absent legends count as equal; otherwise the position is compared by its value.
    ''' </summary>
    Private Function IsSameLegend(workChart As Chart, answerChart As Chart) As Boolean

        Dim workLegend As Legend = workChart.Legend
        Dim answerLegend As Legend = answerChart.Legend

        '共に凡例がない場合はtrueとする
        If workLegend Is Nothing AndAlso answerLegend Is Nothing Then
            Return True
        End If
        '片方にのみ存在する場合はFalse
        If IsExistEither(workLegend, answerLegend) Then
            Return False
        End If

        '片方にのみ位置設定が存在する場合はFalse
        If IsExistEither(answerLegend.LegendPosition, workLegend.LegendPosition) Then
            Return False
        End If


        ' Because Is and = have equal precedence, this reads (LegendPosition Is Nothing) = False,
        ' which is true only when the answer legend has a position; only then are the position
        ' values compared.
        If answerLegend.LegendPosition Is Nothing = False Then
            '位置の設定が異なっていればFalse
            If Not IsSameVal_OpenXmlSimpleType(workLegend.LegendPosition.Val, answerLegend.LegendPosition.Val, Nothing) Then
                Return False
            End If
        End If


        Return True

    End Function

    Private Function IsSamePlotArea(workChart As Chart, answerChart As Chart) As Boolean
        Dim workPlotArea As PlotArea = workChart.PlotArea
        Dim answerPlotArea As PlotArea = answerChart.PlotArea

        ' Unlike the legend, absence is never accepted here: a missing plot area or of-pie chart
        ' on either side, or on both, fails.
        If workPlotArea Is Nothing OrElse answerPlotArea Is Nothing Then
            Return False
        End If

        Dim workOfPieChart As OfPieChart = workPlotArea.Elements(Of OfPieChart)().FirstOrDefault()
        Dim answerOfPieChart As OfPieChart = answerPlotArea.Elements(Of OfPieChart)().FirstOrDefault()

        If workOfPieChart Is Nothing OrElse answerOfPieChart Is Nothing Then
            Return False
        End If

        ' Data labels may be absent on both sides, and IsSameDataLabels accepts that case.
        Dim workDataLabels As DataLabels = workOfPieChart.Elements(Of DataLabels)().FirstOrDefault()
        Dim answerDataLabels As DataLabels = answerOfPieChart.Elements(Of DataLabels)().FirstOrDefault()


        Dim workSecondSize = workOfPieChart.Elements(Of SecondPieSize)().FirstOrDefault()
        Dim answerSecondSize = answerOfPieChart.Elements(Of SecondPieSize)().FirstOrDefault()
        If Not IsSameVal_OpenXmlSimpleType(workOfPieChart.VaryColors.Val, answerOfPieChart.VaryColors.Val, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workOfPieChart.OfPieType.Val, answerOfPieChart.OfPieType.Val, Nothing) Then
            Return False
        End If

        ' Not binds more loosely than =, so this is Not (work = answer); for example, second-pie
        ' sizes 75 and 75 pass, while 75 and 100 fail.
        If Not workSecondSize.Val.Value = answerSecondSize.Val.Value Then
            Return False
        End If

        If Not IsSameDataLabels(workDataLabels, answerDataLabels) Then
            Return False
        End If

        ' Only the first series of each of-pie chart is compared; any further series are not read.
        Dim workPieChartSeries = workOfPieChart.Elements(Of PieChartSeries)().FirstOrDefault()
        Dim answerPieChartSeries = answerOfPieChart.Elements(Of PieChartSeries)().FirstOrDefault()

        If Not IsSameValues(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If

        If Not IsSameDataPoints(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If

        If Not IsSameCategoryAxisData(workPieChartSeries, answerPieChartSeries) Then
            Return False
        End If


        Return True

    End Function

    Private Function IsSameDataLabels(work As DataLabels, answer As DataLabels) As Boolean
        If work Is Nothing AndAlso answer Is Nothing Then
            Return True
        End If

        If IsExistEither(work, answer) Then
            Return False
        End If

        ' The seven label flags are compared one child element at a time, stopping at the first
        ' that differs.
        If Not IsSameBooleanTypeVal(Of ShowLegendKey)(work.GetFirstChild(Of ShowLegendKey), answer.GetFirstChild(Of ShowLegendKey)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowValue)(work.GetFirstChild(Of ShowValue), answer.GetFirstChild(Of ShowValue)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowCategoryName)(work.GetFirstChild(Of ShowCategoryName), answer.GetFirstChild(Of ShowCategoryName)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowSeriesName)(work.GetFirstChild(Of ShowSeriesName), answer.GetFirstChild(Of ShowSeriesName)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowPercent)(work.GetFirstChild(Of ShowPercent), answer.GetFirstChild(Of ShowPercent)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowBubbleSize)(work.GetFirstChild(Of ShowBubbleSize), answer.GetFirstChild(Of ShowBubbleSize)) Then
            Return False
        End If

        If Not IsSameBooleanTypeVal(Of ShowLeaderLines)(work.GetFirstChild(Of ShowLeaderLines), answer.GetFirstChild(Of ShowLeaderLines)) Then
            Return False
        End If

        Return True

    End Function


    Private Function IsSameValues(work As PieChartSeries, answer As PieChartSeries) As Boolean

        Dim workValues As Values = work.Elements(Of Values)().FirstOrDefault()
        Dim answerValues As Values = answer.Elements(Of Values)().FirstOrDefault()

        ' String.Equals is ordinal and case-sensitive, so $B$2:$B$6 and $b$2:$b$6 count as
        ' different formulas.
        Dim workFormula = workValues.NumberReference.Formula.InnerText
        Dim answerFormula = answerValues.NumberReference.Formula.InnerText
        If Not workFormula.Equals(answerFormula) Then
            Return False
        End If

        Return True
    End Function

    Private Function IsSameDataPoints(work As PieChartSeries, answer As PieChartSeries) As Boolean

        Dim workDataPoints As IEnumerable(Of DataPoint) = work.Elements(Of DataPoint)()
        Dim answerDataPoints As IEnumerable(Of DataPoint) = answer.Elements(Of DataPoint)()

        '要素数が異なっていればFalse
        If Not workDataPoints.Count = answerDataPoints.Count Then
            Return False
        End If

        '要素数の分ループし比較（目視）
        For i As Integer = 0 To workDataPoints.Count - 1

            ' Points are paired by position in document order, not by their index child: the i-th
            ' work point is compared with the i-th answer point.
            Dim workDataPoint As DataPoint = workDataPoints.ElementAt(i)
            Dim answerDataPoint As DataPoint = answerDataPoints.ElementAt(i)

            '解答データに「Bubble3D」がある場合は比較する
            If answerDataPoint.Bubble3D Is Nothing = False Then
                '解答データにしかない場合はFalse
                If workDataPoint.Bubble3D Is Nothing Then
                    Return False
                End If

                If Not IsSameVal_OpenXmlSimpleType(workDataPoint.Bubble3D.Val, answerDataPoint.Bubble3D.Val, Nothing) Then
                    Return False
                End If
            End If

            ' 解答データに「ChartShapeProperties」がある場合は確認する
            If answerDataPoint.ChartShapeProperties Is Nothing = False Then
                '解答データにしかない場合はFalse
                If workDataPoint.ChartShapeProperties Is Nothing Then
                    Return False
                End If

            End If

        Next
        Return True

    End Function

    Private Function IsSameCategoryAxisData(work As PieChartSeries, answer As PieChartSeries) As Boolean

        ' Category axis data is compared in three steps: the reference formula text, the cached
        ' point count, then each cached label.
        Dim workCategoryAxisData As CategoryAxisData = work.Elements(Of CategoryAxisData)().FirstOrDefault()
        Dim answerCategoryAxisData As CategoryAxisData = answer.Elements(Of CategoryAxisData)().FirstOrDefault()

        Dim workStringReference As StringReference = workCategoryAxisData.StringReference
        Dim answerStringReference As StringReference = answerCategoryAxisData.StringReference

        Dim workFormula = workStringReference.Formula.InnerText
        Dim answerFormula = answerStringReference.Formula.InnerText

        If Not workFormula.Equals(answerFormula) Then
            Return False
        End If

        Dim workCacheCount = workStringReference.StringCache.PointCount.Val
        Dim answerCacheCount = answerStringReference.StringCache.PointCount.Val

        If Not workCacheCount.Value = answerCacheCount.Value Then
            Return False
        End If

        'StringPointの取得
        Dim workStringPoints = workStringReference.StringCache.Elements(Of StringPoint).ToList()
        Dim answerStringPoints = answerStringReference.StringCache.Elements(Of StringPoint).ToList()

        ' Cached category labels are compared pairwise by position, as the exact text of each
        ' point's value element.
        For i As Integer = 0 To workStringPoints.Count - 1

            Dim workStringPoint = workStringPoints(i)
            Dim answerStringPoint = answerStringPoints(i)

            If Not workStringPoint.NumericValue.InnerText.Equals(answerStringPoint.NumericValue.InnerText) Then
                Return False
            End If

        Next

        Return True

    End Function



    Private Function IsSameTwoCellAnchor(workSheetIndex As Integer, answerSheetIndex As Integer) As Boolean
        Dim workCellAnchors As IEnumerable(Of TwoCellAnchor) = WorkDocument.GetTwoCellAncor(workSheetIndex, False)
        Dim answerCellAnchors As IEnumerable(Of TwoCellAnchor) = AnswerDocument.GetTwoCellAncor(answerSheetIndex, False)

        '要素数が異なっていればFalse
        If Not workCellAnchors.Count.ToString.Equals(answerCellAnchors.Count.ToString) Then
            Return False
        End If

        '比較対象のTwoCellAncorを入れるための変数
        Dim workTargetCellAnchor = New TwoCellAnchor

        '要素数の分ループし比較（目視）
        For Each work In workCellAnchors

            Dim workGraphic As GraphicFrame = work.Elements(Of GraphicFrame)().FirstOrDefault()
            Dim workDrawingProperties = workGraphic.NonVisualGraphicFrameProperties.NonVisualDrawingProperties
            '非共通の名前を持つグラフか、Idで比較

            If Not workDrawingProperties.Name.Value.Equals(NonTargetGraphName) Then
                If workDrawingProperties.Id.InnerText.Equals(NonTargetGraphId) Then
                    Return False
                Else
                    workTargetCellAnchor = work
                End If
            End If

        Next

        '比較対象要素がない場合false
        If workTargetCellAnchor Is Nothing Then
            Return False
        End If

        '表示位置とサイズの不一致であればfalse
        If Not IsSameCellAddress(workTargetCellAnchor, 2, "H", 13, "M") Then
            Return False
        End If

        Return True

    End Function

End Class
