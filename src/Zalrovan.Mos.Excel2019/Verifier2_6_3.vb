' Checks that a chart has been moved off the "緑町注文数" sheet onto its own chart sheet. The data
' sheet must have no plot areas left, and a chart sheet must exist with the answer's name. Its
' first chart must contain a bar chart with the answer's title, and the chart sheet must sit
' directly after the data sheet.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Drawing.Charts

Public Class Verifier2_6_3
    Inherits AbstractSpreadsheetVerifier
    Private Const WorkSheetName = "緑町注文数"
    Private Const GraphSheetName = "緑町注文合計分析グラフ"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(WorkSheetName)
        'ワークシート上にグラフが残っていない
        If workSheetIndex < 0 Then Return False
        ' GetPlotAreas is called twice; a Nothing result and an empty list both count as no chart
        ' remaining.
        If (WorkDocument.GetPlotAreas(workSheetIndex) IsNot Nothing) AndAlso (0 < WorkDocument.GetPlotAreas(workSheetIndex).Count) Then
            Return False
        End If

        'グラフシート
        Dim workGraphSheet As Sheet = WorkDocument.GetGraphSheet()
        Dim answerGraphSheet As Sheet = AnswerDocument.GetGraphSheet()
        If workGraphSheet Is Nothing Then
            Return False
        End If
        'グラフシート名
        If Not (IsSameVal_OpenXmlSimpleType(workGraphSheet.Name, answerGraphSheet.Name)) Then
            Return False
        End If

        ' The chart sheet is found by the fixed name, so the chart lookups below depend on that
        ' name, not on the sheet returned by GetGraphSheet.
        Dim workGraphSheetIndex As Integer = WorkDocument.GetSheetIndex(GraphSheetName)
        Dim answerGraphSheetIndex As Integer = AnswerDocument.GetSheetIndex(GraphSheetName)

        'グラフタイトル
        Dim workChart As Chart = WorkDocument.GetCharts(workGraphSheetIndex).FirstOrDefault
        Dim answerChart As Chart = AnswerDocument.GetCharts(answerGraphSheetIndex).FirstOrDefault
        '棒グラフを含みます
        If workChart Is Nothing Then Return False
        ' Descendants searches the whole chart tree, so a bar chart combined with other chart
        ' types still passes.
        If workChart.Descendants(Of BarChart).FirstOrDefault Is Nothing Then Return False
        If Not (IsSameGraphTitle(workChart, answerChart)) Then
            Return False
        End If


        'シート位置
        Dim index As Integer = WorkDocument.GetSheetIndex(GraphSheetName)
        ' Position is judged by index. For example, with the data sheet at index 2, the chart
        ' sheet must be at index 3.
        If Not (workSheetIndex + 1 = index) Then
            Return False
        End If
        Return True
    End Function

End Class
