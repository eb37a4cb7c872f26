' Compares the 契約分析 sheet's pivot table and its doughnut chart between the worker's workbook and
' the model answer workbook. The checks run in a fixed order: pivot table definition, pivot table
' part, chart title, chart style ID, then six display flags on the doughnut chart's data labels.
' The first mismatch returns False. Pivot table parts, charts, chart parts, doughnut charts and
' data labels are each taken as the first one found on the sheet.
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_1_3
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const SheetName As String = "契約分析"

    Protected Overrides Function VerifyInner() As Boolean
        ' 回答者と模範解答のシートを取得する
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(SheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(SheetName)

        ' ピボットテーブルの定義が同じである
        Dim workPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = WorkDocument.GetPivotTableDefinition(workSheetIndex, 0)
        Dim answerPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerSheetIndex, 0)
        Dim isSame As Boolean = IsSamePivotTableDefinition(workPivotTableDefinition, answerPivotTableDefinition)
        If isSame = False Then Return False

        ' ピボットテーブルの基礎データが同じか
        Dim workPivotTablePart As DocumentFormat.OpenXml.Packaging.PivotTablePart = WorkDocument.GetPivotTableParts(workSheetIndex).FirstOrDefault()
        Dim answerPivotTablePart As DocumentFormat.OpenXml.Packaging.PivotTablePart = AnswerDocument.GetPivotTableParts(answerSheetIndex).FirstOrDefault()
        isSame = IsSamePivotTablePart(workPivotTablePart, answerPivotTablePart)
        If isSame = False Then Return False

        ' グラフタイトルが同じである
        Dim workChart As Chart = WorkDocument.GetCharts(workSheetIndex).FirstOrDefault()
        Dim answerChart As Chart = AnswerDocument.GetCharts(answerSheetIndex).FirstOrDefault()
        ' Only the worker's chart is tested for Nothing; the answer workbook's objects in this
        ' method are used without such a test, so the answer file is taken to contain them.
        If workChart Is Nothing Then Return False
        isSame = IsSameGraphTitle(workChart, answerChart)
        If isSame = False Then Return False

        ' グラフのスタイルIDを確認する
        Dim workChartPart As DocumentFormat.OpenXml.Packaging.ChartPart = WorkDocument.GetChartParts(workSheetIndex).FirstOrDefault()
        Dim answerChartPart As DocumentFormat.OpenXml.Packaging.ChartPart = AnswerDocument.GetChartParts(answerSheetIndex).FirstOrDefault()
        If workChartPart Is Nothing Then Return False
        Dim workChartStyleId As String = WorkDocument.GetChartStyleId(workChartPart)
        Dim answerChartStyleId As String = AnswerDocument.GetChartStyleId(answerChartPart)
        ' Equals is called on the answer's ID, so a Nothing ID from the worker's chart part yields
        ' False rather than an exception.
        isSame = answerChartStyleId.Equals(workChartStyleId)
        If isSame = False Then Return False

        ' The label flags come from the DataLabels element that is a direct child of the first
        ' doughnut chart, since Elements returns only direct children; labels set inside
        ' individual series are not read.
        Dim workDoughnutChart As DocumentFormat.OpenXml.Drawing.Charts.DoughnutChart = WorkDocument.GetDoughnutCharts(workSheetIndex).FirstOrDefault()
        Dim answerDoughnutChart As DocumentFormat.OpenXml.Drawing.Charts.DoughnutChart = AnswerDocument.GetDoughnutCharts(answerSheetIndex).FirstOrDefault()
        If workDoughnutChart Is Nothing Then Return False
        Dim workDataLabels As DataLabels = workDoughnutChart.Elements(Of DataLabels)().FirstOrDefault()
        Dim answerDataLabels As DataLabels = answerDoughnutChart.Elements(Of DataLabels)().FirstOrDefault()
        If workDataLabels Is Nothing Then Return False

        '凡例キーの表示有無が一致している
        isSame = IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowLegendKey)(), answerDataLabels.GetFirstChild(Of ShowLegendKey)())
        If isSame = False Then Return False

        '値の表示有無が一致している
        isSame = IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowValue)(), answerDataLabels.GetFirstChild(Of ShowValue)())
        If isSame = False Then Return False

        'ラベル名の表示有無が一致している
        isSame = IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowCategoryName)(), answerDataLabels.GetFirstChild(Of ShowCategoryName)())
        If isSame = False Then Return False

        '系列名の表示有無が一致している
        isSame = IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowSeriesName)(), answerDataLabels.GetFirstChild(Of ShowSeriesName)())
        If isSame = False Then Return False

        'パーセンテージの表示有無が一致している
        isSame = IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowPercent)(), answerDataLabels.GetFirstChild(Of ShowPercent)())
        If isSame = False Then Return False

        'バブルサイズの表示有無が一致している
        isSame = IsSameBooleanTypeVal(workDataLabels.GetFirstChild(Of ShowBubbleSize)(), answerDataLabels.GetFirstChild(Of ShowBubbleSize)())
        If isSame = False Then Return False

        ' Reached only when the pivot table, title, style and all six label flags matched.
        Return True
    End Function

End Class
