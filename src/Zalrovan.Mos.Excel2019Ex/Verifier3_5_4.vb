Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Passes only when IsSamePivotTableDefinition accepts the pivot table definitions read from 会員集計
''' in both workbooks; nothing else is compared.
''' </summary>
Public Class Verifier3_5_4
    Inherits AbstractSpreadsheetVerifier
    Private Const SheetName As String = "会員集計"

    Protected Overrides Function VerifyInner() As Boolean
        ' The indexes go to GetPivotTableDefinition without a range check, so a missing sheet is
        ' left to that method and the comparison.
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(SheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(SheetName)
        ' The first pivot table definition (index 0) on 会員集計 must match in both workbooks.
        Dim workPivotTableDefinition As PivotTableDefinition = Me.WorkDocument.GetPivotTableDefinition(workSheetIndex, 0)

        Dim answerPivotTableDefinition As PivotTableDefinition = Me.AnswerDocument.GetPivotTableDefinition(answerSheetIndex, 0)

        If Not Me.IsSamePivotTableDefinition(workPivotTableDefinition, answerPivotTableDefinition) Then Return False

        Return True
    End Function
End Class
