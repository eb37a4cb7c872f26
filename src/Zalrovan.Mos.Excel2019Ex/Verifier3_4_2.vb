' Checks the 会員種別注文数 sheet's pivot table definition and then the bar chart on the 会員種別注文数比較グラフ
' sheet. The pivot definitions are fetched with 0 as the second argument in both workbooks. The
' chart sheet is then found by name, and the first bar chart on each side is compared. Any
' mismatch returns False at once.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_4_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "会員種別注文数"
    Private Const TargetGraphSheetName As String = "会員種別注文数比較グラフ"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' The same second argument, 0, is used for work and answer, so matching positions are
        ' compared.
        Dim workPTD As PivotTableDefinition = Me.WorkDocument.GetPivotTableDefinition(workSheetIndex, 0)
        Dim answerPTD As PivotTableDefinition = Me.AnswerDocument.GetPivotTableDefinition(answerSheetIndex, 0)

        If Not Me.IsSamePivotTableDefinition(workPTD, answerPTD) Then Return False

        'グラフシートの棒グラフを比較する
        Dim workGraphSheet As Sheet = Me.WorkDocument.GetGraphSheet()
        Dim answerGraphSheet As Sheet = Me.AnswerDocument.GetGraphSheet()

        ' The chart sheet is located by its name through GetSheetIndex, and that index is what
        ' GetBarCharts uses below.
        Dim workGraphSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetGraphSheetName)
        Dim answerGraphSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetGraphSheetName)

        ' Only the work chart sheet index is guarded; a missing work chart sheet fails the check.
        If workGraphSheetIndex < 0 Then Return False

        ' FirstOrDefault gives Nothing if there is no bar chart, and IsSameBarChart then handles
        ' that case.
        Dim workBarChart As BarChart = Me.WorkDocument.GetBarCharts(workGraphSheetIndex).FirstOrDefault()
        Dim answerBarChart As BarChart = Me.AnswerDocument.GetBarCharts(answerGraphSheetIndex).FirstOrDefault()

        If Not Me.IsSameBarChart(workBarChart, answerBarChart) Then Return False

        Return True

    End Function

End Class
