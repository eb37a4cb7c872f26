' Checks the display of the chart on the target sheet against the answer. The data table of the
' first plot area must have the same four border and key flags. The first chart's legend must be
' present or absent in both with matching position. Each helper returns False at its first
' difference.
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_3

    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "店舗別集計グラフ"

    Public Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        Dim workPlotArea As PlotArea = WorkDocument.GetPlotAreas(workSheetIndex).FirstOrDefault()
        Dim answerPlotArea As PlotArea = AnswerDocument.GetPlotAreas(answerSheetIndex).FirstOrDefault()

        ' Both plot areas are required here, unlike the work-only checks in the other verifiers.
        If workPlotArea Is Nothing OrElse answerPlotArea Is Nothing Then Return False

        ' Elements reads direct children only, so a data table must be a child of the plot area to
        ' be found.
        Dim workDataTable As DocumentFormat.OpenXml.Drawing.Charts.DataTable = workPlotArea.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.DataTable)().FirstOrDefault()
        Dim answerDataTable As DocumentFormat.OpenXml.Drawing.Charts.DataTable = answerPlotArea.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.DataTable)().FirstOrDefault()

        If workDataTable Is Nothing Then Return False
        If Not IsSameDataTable(workDataTable, answerDataTable) Then Return False

        Dim workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart = WorkDocument.GetCharts(workSheetIndex).FirstOrDefault()
        Dim answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart = AnswerDocument.GetCharts(answerSheetIndex).FirstOrDefault()

        If Not IsSameLegend(workChart, answerChart) Then Return False

        Return True
    End Function

    Private Function IsSameDataTable(workDataTable As DocumentFormat.OpenXml.Drawing.Charts.DataTable, answerDataTable As DocumentFormat.OpenXml.Drawing.Charts.DataTable) As Boolean

        ' Each flag element must exist in both tables, since its Val is read directly.
        If Not IsSameVal_OpenXmlSimpleType(workDataTable.ShowHorizontalBorder.Val, answerDataTable.ShowHorizontalBorder.Val, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workDataTable.ShowVerticalBorder.Val, answerDataTable.ShowVerticalBorder.Val, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workDataTable.ShowOutlineBorder.Val, answerDataTable.ShowOutlineBorder.Val, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workDataTable.ShowKeys.Val, answerDataTable.ShowKeys.Val, Nothing) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns True when neither chart has a legend. Otherwise IsExistEither decides the mismatch
    ''' before the positions are compared.
    ''' </summary>
    Private Overloads Function IsSameLegend(workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        Dim workLegend As Legend = workChart.Legend
        Dim answerLegend As Legend = answerChart.Legend
        If workLegend Is Nothing AndAlso answerLegend Is Nothing Then
            Return True
        ElseIf IsExistEither(Of Legend)(workLegend, answerLegend) Then
            Return False
        End If

        If IsExistEither(answerLegend.LegendPosition, workLegend.LegendPosition) Then
            Return False
        ElseIf answerLegend.LegendPosition IsNot Nothing Then
            ' Positions are compared only when the answer legend sets one.
            If Not IsSameVal_OpenXmlSimpleType(workLegend.LegendPosition.Val, answerLegend.LegendPosition.Val, Nothing) Then Return False
        End If

        Return True
    End Function

End Class
