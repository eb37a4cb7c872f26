' Checks the pivot setup on the chart sheet against the same sheet in the answer book. It
' compares, in turn, the first pivot table definition, the first pivot cache definition and the
' first bar chart. Each comparison is handed to a base-class helper. The first mismatch returns
' False, so later parts are not examined once an earlier one differs.
Imports System.Linq
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパート問題 2.5.3 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_5_3
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

    ''' <summary>
    ''' シート名
    ''' </summary>
    ''' <remarks></remarks>
    Private Const TargetSheetName As String = "コース別グラフ"

#End Region

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' 指定されたシートが存在するか
        If targetSheetIndex < 0 Then
            ' Without the sheet there is nothing to compare, so the check fails at once.
            Return False
        End If

        '3001
        ' ピボットテーブル定義(PivotTableDefinition)のチェック（項目が完全一致か）]
        ' OOXMLとして調査した結果、月の順序変更のみならずフィルターの時間軸への変更も反映された Task MOSE-2597


        Dim workPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = WorkDocument.GetPivotTableDefinition(targetSheetIndex, 0)
        ' Index 0 selects the first pivot table on each sheet, and only that one is compared.
        Dim answerPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerSheetIndex, 0)

        If (Not Me.IsSamePivotTableDefinition(workPivotTableDefinition, answerPivotTableDefinition)) Then
            Return False
        End If

        '3002
        Dim workPivotCacheDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = WorkDocument.GetPivotCacheDefinition(targetSheetIndex, 0)
        ' The cache definition carries the source fields and their items, so it is compared
        ' alongside the table definition, using the same index 0.
        Dim answerPivotCacheDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = AnswerDocument.GetPivotCacheDefinition(answerSheetIndex, 0)

        If (Not Me.IsSamePivotCacheDefinition(workPivotCacheDefinition, answerPivotCacheDefinition)) Then
            Return False
        End If

        '3003：集合縦棒

        Dim workChart As DocumentFormat.OpenXml.Drawing.Charts.BarChart = WorkDocument.GetBarCharts(targetSheetIndex).FirstOrDefault()
        ' FirstOrDefault yields Nothing when a sheet has no bar chart, and IsSameBarChart receives
        ' that Nothing as it is.
        Dim answerChart As DocumentFormat.OpenXml.Drawing.Charts.BarChart = AnswerDocument.GetBarCharts(answerSheetIndex).FirstOrDefault()

        If (Not Me.IsSameBarChart(workChart, answerChart)) Then
            Return False
        End If

        Return True
    End Function

End Class
