' Checks that the first pivot cache definition found for the target sheet passes
' IsSamePivotCacheDefinition_CacheFields against the one from the answer workbook.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier4_4_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 対象シート名
    ''' </summary>
    Private Const TargetSheetName As String = "利用状況分析"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Only a missing work sheet stops the check early; the answer index goes to the lookup as
        ' returned.
        If workIndex < 0 Then
            Return False
        End If
        ' Pivot（既にあるもの=1ファイル想定）
        Dim workPivotCacheDef As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = Me.WorkDocument.GetPivotCacheDefinition(workIndex, 0)
        Dim answPivotCacheDef As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = Me.AnswerDocument.GetPivotCacheDefinition(answIndex, 0)
        If Not Me.IsSamePivotCacheDefinition_CacheFields(workPivotCacheDef, answPivotCacheDef) Then
            Return False
        End If

        Return True
    End Function
End Class
