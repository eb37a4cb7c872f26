' Compares the first pivot table on the 集計 sheet with the answer workbook in two steps: first the
' pivot table definition's own attributes, then the pivot cache definition's own attributes. All
' four definitions are fetched before either comparison, and the first failing comparison returns
' False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_4_1
    Inherits AbstractSpreadsheetVerifier

    ' 操作対象のシート名
    Private Const TargetSheetName As String = "集計"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIdx < 0 Then
            Return False
        End If

        ' Position 0 selects only the first pivot table of each sheet. Any further pivot tables on
        ' the sheet are not compared.
        Dim workPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = WorkDocument.GetPivotTableDefinition(workSheetIdx, 0)
        Dim answerPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerSheetIdx, 0)

        Dim workPivotCacheDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = WorkDocument.GetPivotCacheDefinition(workSheetIdx, 0)
        Dim answerPivotCacheDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = AnswerDocument.GetPivotCacheDefinition(answerSheetIdx, 0)
        If Not IsSamePivotTableDefinitionOnlySelfAttribute(workPivotTableDefinition, answerPivotTableDefinition) Then
            Return False
        End If

        If Not IsSamePivotCacheDefinitionOnlySelfAttribute(workPivotCacheDefinition, answerPivotCacheDefinition) Then
            Return False
        End If

        Return True
    End Function

End Class
