' Checks the 集計（割合） sheet by comparing the data fields of its first pivot table with those of the
' answer workbook. A missing work sheet or a data-field mismatch gives False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_4_2
    Inherits AbstractSpreadsheetVerifier

    ' 操作対象のシート名
    Private Const TargetSheetName As String = "集計（割合）"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIdx As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIdx < 0 Then
            Return False
        End If

        Dim workPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = WorkDocument.GetPivotTableDefinition(workSheetIdx, 0)
        Dim answerPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerSheetIdx, 0)

        ' This single comparison decides the result. No cell values or cache definitions are
        ' examined in this method.
        If Not IsSamePivotTableDefinition_DataFields(workPivotTableDefinition, answerPivotTableDefinition) Then
            Return False
        End If

        Return True
    End Function
End Class
