' Checks the pivot table on the 予約月別集計 sheet against the model answer in two steps: first the
' cache fields of its pivot cache definition, then the pivot table definition itself. The first
' difference returns False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_3_2
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const TargetSheetName As String = "予約月別集計"

    Protected Overrides Function VerifyInner() As Boolean
        ''対象シートの判定
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Only the worker's sheet index is tested; the answer workbook is taken to contain the
        ' sheet.
        If workSheetIndex < 0 Then Return False

        'ピボットテーブルのキャッシュが同じであることを確認する
        Dim workPivotCacheDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = WorkDocument.GetPivotCacheDefinition(workSheetIndex, 0)
        Dim answerPivotCacheDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = AnswerDocument.GetPivotCacheDefinition(answerSheetIndex, 0)
        ' The cache is compared first, so a differing field set fails before the table definition
        ' is examined.
        Dim isSame As Boolean = IsSamePivotCacheDefinition_CacheFields(workPivotCacheDefinition, answerPivotCacheDefinition)
        If isSame = False Then Return False

        'ピボットテーブルの定義が同じであることを確認する
        Dim workPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = WorkDocument.GetPivotTableDefinition(workSheetIndex, 0)
        Dim answerPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerSheetIndex, 0)
        isSame = IsSamePivotTableDefinition(workPivotTableDefinition, answerPivotTableDefinition)
        If isSame = False Then Return False

        Return True
    End Function

End Class
