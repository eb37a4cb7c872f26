' Checks the first bar chart on the target sheet against the answer workbook. The sheet is found
' by name in both workbooks, then the first chart part's style ID is compared, then the first bar
' chart's chart-level data labels. Six label flags are compared: legend key, value, category name,
' series name, percent and bubble size. The steps run in a fixed order, and each one needs the
' sheet index or element found by the step before it. Any missing learner element or any mismatch
' returns False immediately, so True means every step passed.
Imports System.Linq
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Drawing.Charts

Public Class Verifier4_4_5
    Inherits AbstractSpreadsheetVerifier

    '20191219 修正 MOSEX19-1005 Start.
    Private Const TargetSheetName As String = "利用状況分析"
    '20191219 修正 MOSEX19-1005 End.

    Protected Overloads Overrides Function VerifyInner() As Boolean
        '20191213 修正 MOSEX19-1003 MOSEX19-1004 Start.
        Dim workIndex As Integer
        Dim answerIndex As Integer
        '20191213 修正 MOSEX19-1003 MOSEX19-1004 End.
        workIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        answerIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' A negative index means the sheet is absent from the learner's workbook, and the task
        ' fails before any chart lookup.
        If workIndex < 0 Then
            Return False
        End If

        '20200430 インデックス順序をdiffから差し替え
        Dim workChartSpace = WorkDocument.GetChartParts(workIndex).FirstOrDefault()
        Dim answerChartSpace = AnswerDocument.GetChartParts(answerIndex).FirstOrDefault()
        If workChartSpace Is Nothing Then
            Return False
        End If
        '20200131 未設定の時はデフォルト値を参照するように改修 MOSEX19-1367
        'グラフスタイルの設定のチェック
        Dim workChartStyleId As String = WorkDocument.GetChartStyleId(workChartSpace)
        Dim answerChartStyleId As String = AnswerDocument.GetChartStyleId(answerChartSpace)
        ' The style IDs must be equal strings; the answer's ID is the one Equals is called on.
        If Not answerChartStyleId.Equals(workChartStyleId) Then
            Return False
        End If

        '20200527 df76f49 統合時インデックス崩れ回避
        Dim workBarChart = WorkDocument.GetBarCharts(workIndex).FirstOrDefault()
        Dim answerBarChart = AnswerDocument.GetBarCharts(answerIndex).FirstOrDefault()
        If workBarChart Is Nothing Then
            Return False
        End If
        ' Elements(Of T) returns only direct children, so these are the bar chart's own dLbls and
        ' not labels set on individual series.
        Dim workDataLabels As DataLabels = workBarChart.Elements(Of DataLabels).FirstOrDefault()
        Dim answerDataLabels As DataLabels = answerBarChart.Elements(Of DataLabels).FirstOrDefault()
        If workDataLabels Is Nothing Then
            Return False
        End If

        ' The six flags are compared one pair at a time by IsSameBooleanTypeVal, and the first
        ' pair that differs fails the task.
        If Not IsSameBooleanTypeVal(Of DocumentFormat.OpenXml.Drawing.Charts.ShowLegendKey)(workDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowLegendKey)(), answerDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowLegendKey)()) Then
            Return False
        End If
        If Not IsSameBooleanTypeVal(Of DocumentFormat.OpenXml.Drawing.Charts.ShowValue)(workDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowValue)(), answerDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowValue)()) Then
            Return False
        End If
        If Not IsSameBooleanTypeVal(Of DocumentFormat.OpenXml.Drawing.Charts.ShowCategoryName)(workDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowCategoryName)(), answerDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowCategoryName)()) Then
            Return False
        End If
        If Not IsSameBooleanTypeVal(Of DocumentFormat.OpenXml.Drawing.Charts.ShowSeriesName)(workDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowSeriesName)(), answerDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowSeriesName)()) Then
            Return False
        End If
        If Not IsSameBooleanTypeVal(Of DocumentFormat.OpenXml.Drawing.Charts.ShowPercent)(workDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowPercent)(), answerDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowPercent)()) Then
            Return False
        End If
        If Not IsSameBooleanTypeVal(Of DocumentFormat.OpenXml.Drawing.Charts.ShowBubbleSize)(workDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowBubbleSize)(), answerDataLabels.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.ShowBubbleSize)()) Then
            Return False
        End If
        Return True
    End Function

End Class
