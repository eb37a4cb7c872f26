' Checks a timeline task on the target sheet. The first timeline on the work and answer sheets
' must pass IsSameTimeLine. Then the selected date range in each workbook's first timeline cache
' part must have the same start and end text. The cache is read per workbook rather than per
' sheet, and the first mismatch returns False.
Imports DocumentFormat.OpenXml.Office2013.Excel
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_3_5
    Inherits AbstractSpreadsheetVerifier


    ''' <summary>
    ''' 対象シート名
    ''' </summary>
    Private Const TargetSheetName As String = "売上集計"

    ''' <summary>
    ''' 検証実行⇒True
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Only a missing work sheet, with an index below 0, ends the check here.
        If workIndex < 0 Then
            Return False
        End If

        ' タイムラインの存在確認・タイムライン型日付スライサー（prefix:c15）
        Dim workTimeline As Timeline = Me.WorkDocument.GetTimelines(workIndex, 0).FirstOrDefault
        Dim answTimeline As Timeline = Me.AnswerDocument.GetTimelines(answIndex, 0).FirstOrDefault
        If Not Me.IsSameTimeLine(workTimeline, answTimeline) Then
            Return False
        End If

        ' 今回は、ドキュメント単位で確認する
        Dim workTimeLineCachePart As TimeLineCachePart = Me.WorkDocument.Document.WorkbookPart.TimeLineCacheParts.FirstOrDefault
        Dim answTimeLineCachePart As TimeLineCachePart = Me.AnswerDocument.Document.WorkbookPart.TimeLineCacheParts.FirstOrDefault
        ' A work workbook with no timeline cache part fails.
        If workTimeLineCachePart Is Nothing Then
            Return False
        End If

        ' タイムライン フィルター	4 Quarters
        Dim workStartDate As DateTimeValue = workTimeLineCachePart.TimelineCacheDefinition.TimelineState.SelectionTimelineRange.StartDate
        Dim answStartDate As DateTimeValue = answTimeLineCachePart.TimelineCacheDefinition.TimelineState.SelectionTimelineRange.StartDate
        ' Dates are compared as the text from DateTimeValue.ToString, so both sides must give
        ' identical strings. The end date is tested the same way.
        If Not answStartDate.ToString.Equals(workStartDate.ToString) Then
            Return False
        End If
        Dim workEndDate As DateTimeValue = workTimeLineCachePart.TimelineCacheDefinition.TimelineState.SelectionTimelineRange.EndDate
        Dim answEndDate As DateTimeValue = answTimeLineCachePart.TimelineCacheDefinition.TimelineState.SelectionTimelineRange.EndDate
        If Not answEndDate.ToString.Equals(workEndDate.ToString) Then
            Return False
        End If

        Return True
    End Function
End Class
