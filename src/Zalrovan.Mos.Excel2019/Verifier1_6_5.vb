' Checks that each chart on the 利用分析 sheet of the work document has the same axis titles as the
' chart in the same position in the answer document. VerifyInner requires both documents to have
' the same number of charts and pairs them by index. It then runs the category-axis check and the
' value-axis check on each pair and stops at the first mismatch. Both helpers follow the same
' path: the first plot area, the first axis of the given kind, its title, and then the first text
' run inside each chart-text element, whose text is compared exactly.
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Chart = DocumentFormat.OpenXml.Drawing.Charts.Chart

Public Class Verifier1_6_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "利用分析"
    Private Const GraphSheetName As String = "上位5位グラフ"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A missing work sheet fails at once, before any chart is read.
        If workSheetIndex = -1 Then Return False

        Dim workCharts As IEnumerable(Of Chart) = WorkDocument.GetCharts(workSheetIndex)
        Dim answerCharts As IEnumerable(Of Chart) = AnswerDocument.GetCharts(answerSheetIndex)

        ' The counts are compared through their string forms, which gives the same result as
        ' comparing the numbers. A work file with an extra or missing chart fails before any
        ' pairing.
        If Not workCharts.Count.ToString.Equals(answerCharts.Count.ToString) Then Return False

        ' Charts are paired only by position, in the order GetCharts returns them. Two matching
        ' charts listed in a different order therefore fail.
        For index = 0 To answerCharts.Count - 1

            Dim workChart As Chart = workCharts(index)
            Dim answerChart As Chart = answerCharts(index)

            ' 横軸
            If Not IsSameCategoryAxis(workChart, answerChart) Then Return False

            ' 縦軸
            If Not IsSameValueAxis(workChart, answerChart) Then Return False

        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns True when neither chart has a category axis, when neither axis has a title, or when
    ''' both titles have the same number of chart-text elements whose first runs hold identical
    ''' text.
    ''' </summary>
    Private Function IsSameCategoryAxis(workChart As Chart, answerChart As Chart) As Boolean

        Dim workPlotArea As PlotArea = workChart.Descendants(Of PlotArea).FirstOrDefault
        Dim answerPlotArea As PlotArea = answerChart.Descendants(Of PlotArea).FirstOrDefault

        If workPlotArea Is Nothing OrElse answerPlotArea Is Nothing Then Return False

        Dim workCategoryAxis As CategoryAxis = workPlotArea.Elements(Of CategoryAxis).FirstOrDefault
        Dim answerCategoryAxis As CategoryAxis = answerPlotArea.Elements(Of CategoryAxis).FirstOrDefault

        ' Two charts without a category axis count as a match. Past the IsExistEither check below,
        ' both axes are dereferenced, so the following steps assume both sides are present.
        If workCategoryAxis Is Nothing AndAlso answerCategoryAxis Is Nothing Then Return True
        If IsExistEither(Of CategoryAxis)(workCategoryAxis, answerCategoryAxis) Then Return False

        Dim workTitle As Title = workCategoryAxis.GetFirstChild(Of Title)
        Dim answerTitle As Title = answerCategoryAxis.GetFirstChild(Of Title)

        If IsExistEither(Of Title)(workTitle, answerTitle) Then Return False

        ' When both titles are absent, the axis is untitled in both files and passes.
        If workTitle IsNot Nothing Then

            Dim workChartTexts As IEnumerable(Of ChartText) = workTitle.Elements(Of ChartText)
            Dim answerChartTexts As IEnumerable(Of ChartText) = answerTitle.Elements(Of ChartText)

            If Not workChartTexts.Count = answerChartTexts.Count Then Return False

            For index = 0 To workChartTexts.Count - 1

                ' Only the first run of each chart text is compared, so text split across several
                ' runs is matched on its first piece alone.
                Dim workRun As Run = workChartTexts(index).Descendants(Of Run).FirstOrDefault
                Dim answerRun As Run = answerChartTexts(index).Descendants(Of Run).FirstOrDefault

                If IsExistEither(Of Run)(workRun, answerRun) Then Return False
                If IsExistEither(Of Text)(workRun.Text, answerRun.Text) Then Return False

                If workRun.Text IsNot Nothing Then
                    ' String.Equals is ordinal and case-sensitive, so any difference in
                    ' characters, spacing or width fails.
                    If Not workRun.Text.InnerText.Equals(answerRun.Text.InnerText) Then Return False
                End If

            Next

        End If

        Return True

    End Function

    ''' <summary>
    ''' Follows the same procedure as IsSameCategoryAxis, applied to the first value axis of each
    ''' plot area. A chart with more than one value axis is judged on the first one alone.
    ''' </summary>
    Private Function IsSameValueAxis(workChart As Chart, answerChart As Chart) As Boolean

        Dim workPlotArea As PlotArea = workChart.Descendants(Of PlotArea).FirstOrDefault
        Dim answerPlotArea As PlotArea = answerChart.Descendants(Of PlotArea).FirstOrDefault

        If workPlotArea Is Nothing OrElse answerPlotArea Is Nothing Then Return False

        Dim workValueAxis As ValueAxis = workPlotArea.Elements(Of ValueAxis).FirstOrDefault
        Dim answerValueAxis As ValueAxis = answerPlotArea.Elements(Of ValueAxis).FirstOrDefault

        If workValueAxis Is Nothing AndAlso answerValueAxis Is Nothing Then Return True
        If IsExistEither(Of ValueAxis)(workValueAxis, answerValueAxis) Then Return False

        Dim workTitle As Title = workValueAxis.GetFirstChild(Of Title)
        Dim answerTitle As Title = answerValueAxis.GetFirstChild(Of Title)

        If IsExistEither(Of Title)(workTitle, answerTitle) Then Return False

        If workTitle IsNot Nothing Then

            Dim workChartTexts As IEnumerable(Of ChartText) = workTitle.Elements(Of ChartText)
            Dim answerChartTexts As IEnumerable(Of ChartText) = answerTitle.Elements(Of ChartText)

            If Not workChartTexts.Count = answerChartTexts.Count Then Return False

            For index = 0 To workChartTexts.Count - 1

                Dim workRun As Run = workChartTexts(index).Descendants(Of Run).FirstOrDefault
                Dim answerRun As Run = answerChartTexts(index).Descendants(Of Run).FirstOrDefault

                If IsExistEither(Of Run)(workRun, answerRun) Then Return False
                If IsExistEither(Of Text)(workRun.Text, answerRun.Text) Then Return False

                If workRun.Text IsNot Nothing Then
                    If Not workRun.Text.InnerText.Equals(answerRun.Text.InnerText) Then Return False
                End If

            Next

        End If

        Return True

    End Function

End Class
