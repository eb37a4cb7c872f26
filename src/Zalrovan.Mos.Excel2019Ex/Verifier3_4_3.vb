Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Compares the 会員種別売上合計 sheet of the work and answer workbooks. First the first pivot table part
''' on each sheet must match, and then the last cache field of each pivot cache definition must
''' agree as XML text; the first failed step returns False.
''' </summary>
Public Class Verifier3_4_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "会員種別売上合計"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work sheet is required here; the answer workbook is taken to hold this sheet.
        If workSheetIndex < 0 Then Return False

        Dim workPivotTablePart As PivotTablePart = Me.WorkDocument.GetPivotTableParts(workSheetIndex).FirstOrDefault()
        Dim answerPivotTablePart As PivotTablePart = Me.AnswerDocument.GetPivotTableParts(answerSheetIndex).FirstOrDefault()

        If Not Me.IsSamePivotTablePart(workPivotTablePart, answerPivotTablePart) Then Return False

        ' The last cache field holds the calculated field. Its XML is compared with all spaces
        ' removed. The answer's "'請求金額（税別）'*1.1" is also accepted when written as "*110%".
        Dim workCacheField As String = workPivotTablePart.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheFields.LastChild.OuterXml.Replace(" ", "")
        Dim answerCacheField As String = answerPivotTablePart.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheFields.LastChild.OuterXml.Replace(" ", "")

        ' Only the answer text is rewritten, so a work formula written with *1.1 passes by the
        ' first test and one with *110% by the second; any other spelling fails.
        If (answerCacheField.Equals(workCacheField) Or answerCacheField.Replace("'請求金額（税別）'*1.1", "'請求金額（税別）'*110%").Equals(workCacheField)) Then
        Else
            Return False
        End If

        Return True

    End Function

End Class
