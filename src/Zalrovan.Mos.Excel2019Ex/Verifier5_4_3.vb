' Verifies the 高評価 sheet in two stages. First, its first pivot table must match the answer. Then
' both workbooks must have the same number of slicers, and each slicer, paired with the answer's
' by position, must have a cache with the same name, source name and number of selected items.
' Selected items are resolved from the slicer cache's atom indices into the numeric shared items
' of the matching pivot cache field. Their value and unused flag are then compared in order, and
' any mismatch returns False at once.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Office2010.Excel


''' <summary>
''' 問題"5.4.3"検証クラス
''' </summary>
Public Class Verifier5_4_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "高評価"

    ''' <summary>
    ''' 内部的な検証を実行する
    ''' </summary>
    ''' <returns>True:検証結果OK, False:検証結果NG</returns>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        ' Without the work sheet nothing further is compared.
        If workIndex < 0 Then
            Return False
        End If

        ' 1.ピボットテーブル存在チェック
        Dim pivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = WorkDocument.GetPivotTableDefinition(workIndex, 0)
        Dim pivotTableDefinition_Answer As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerIndex, 0)
        ' The whole first pivot table definition must match before any slicer is considered.
        If Not IsSamePivotTableDefinition(pivotTableDefinition, pivotTableDefinition_Answer) Then
            Return False
        End If

        '2 Slicer確認
        Dim slicers As IEnumerable(Of DocumentFormat.OpenXml.Office2010.Excel.Slicer) = WorkDocument.GetSlicers(workIndex)
        Dim slicers_Answer As IEnumerable(Of DocumentFormat.OpenXml.Office2010.Excel.Slicer) = AnswerDocument.GetSlicers(answerIndex)
        '2.1 数のチェック
        If slicers.Count <> slicers_Answer.Count Then
            Return False
        End If
        ' Slicers are paired by their order in each sequence. The same slicers created in a
        ' different order fail even if each one has an equal counterpart in the answer.
        For index As Integer = 0 To slicers.Count - 1
            Dim slicer As DocumentFormat.OpenXml.Office2010.Excel.Slicer = slicers(index)
            Dim slicer_Answer As DocumentFormat.OpenXml.Office2010.Excel.Slicer = slicers_Answer(index)
            '2.2 SlicerCache を取得
            Dim slicerCacheDefinition As DocumentFormat.OpenXml.Office2010.Excel.SlicerCacheDefinition = WorkDocument.GetSlicerCacheDefinition(slicer)
            Dim slicerCacheDefinition_Answer As DocumentFormat.OpenXml.Office2010.Excel.SlicerCacheDefinition = AnswerDocument.GetSlicerCacheDefinition(slicer_Answer)
            '2.3 Nameの比較
            If Not IsSameVal_OpenXmlSimpleType(slicerCacheDefinition.Name, slicerCacheDefinition_Answer.Name) Then
                Return False
            End If
            '2.4 SourceNameの比較
            If Not IsSameVal_OpenXmlSimpleType(slicerCacheDefinition.SourceName, slicerCacheDefinition_Answer.SourceName) Then
                Return False
            End If
            ' 2.5 選択されたアイテムの比較
            Dim tabularSlicerCacheItems As TabularSlicerCacheItems = slicerCacheDefinition.SlicerCacheData.TabularSlicerCache.TabularSlicerCacheItems
            Dim tabularSlicerCacheItems_Answer As TabularSlicerCacheItems = slicerCacheDefinition_Answer.SlicerCacheData.TabularSlicerCache.TabularSlicerCacheItems
            ' Items whose IsSelected attribute is absent count as not selected, and each selected
            ' item's Atom becomes an integer index. Example: items with atoms 0, 2 and 5, where 2
            ' and 5 are selected, give the list {2, 5}.
            Dim selectedItems As List(Of Integer) = tabularSlicerCacheItems.Elements(Of TabularSlicerCacheItem)().Where(Function(item) item.IsSelected IsNot Nothing AndAlso item.IsSelected.Value).ToList().ConvertAll(Of Integer)(Function(i) CInt(i.Atom.Value))
            Dim selectedItems_Answer As List(Of Integer) = tabularSlicerCacheItems_Answer.Elements(Of TabularSlicerCacheItem)().Where(Function(item) item.IsSelected IsNot Nothing AndAlso item.IsSelected.Value).ToList().ConvertAll(Of Integer)(Function(i) CInt(i.Atom.Value))
            ' Only the counts must agree here. The selected items themselves are compared pairwise
            ' below, by their position in each list.
            If selectedItems.Count <> selectedItems_Answer.Count Then
                Return False
            End If

            ' The same first pivot cache of the sheet is fetched on every slicer iteration,
            ' because it does not depend on the slicer.
            Dim pivotCacheDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = WorkDocument.GetPivotCacheDefinition(workIndex, 0)
            Dim pivotCacheDefinition_Answer As DocumentFormat.OpenXml.Spreadsheet.PivotCacheDefinition = AnswerDocument.GetPivotCacheDefinition(answerIndex, 0)
            ' The cache field whose Name equals the slicer's SourceName supplies the items.
            ' FirstOrDefault gives Nothing when no field matches.
            Dim cacheField As DocumentFormat.OpenXml.Spreadsheet.CacheField = pivotCacheDefinition.CacheFields.Elements(Of DocumentFormat.OpenXml.Spreadsheet.CacheField)().FirstOrDefault(Function(c) c.Name.Value.Equals(CStr(slicerCacheDefinition.SourceName)))
            Dim cacheField_Answer As DocumentFormat.OpenXml.Spreadsheet.CacheField = pivotCacheDefinition_Answer.CacheFields.Elements(Of DocumentFormat.OpenXml.Spreadsheet.CacheField)().FirstOrDefault(Function(c) c.Name.Value.Equals(CStr(slicerCacheDefinition_Answer.SourceName)))
            ' Only NumberItem children of SharedItems are taken, so the atom index counts
            ' positions among numeric items only.
            Dim sharedItems As IEnumerable(Of NumberItem) = cacheField.SharedItems.Elements(Of NumberItem)()
            Dim sharedItems_Answer As IEnumerable(Of NumberItem) = cacheField_Answer.SharedItems.Elements(Of NumberItem)()

            ' The i-th selected work item is paired with the i-th selected answer item. Example:
            ' selected atoms {2, 5} on both sides compare sharedItems(2) with sharedItems(2), then
            ' sharedItems(5) with sharedItems(5). The atoms need not be equal, only the items they
            ' point to.
            For i As Integer = 0 To selectedItems.Count - 1
                Dim workItemIndex As Integer = selectedItems(i)
                Dim answerItemIndex As Integer = selectedItems_Answer(i)

                Dim item As DocumentFormat.OpenXml.Spreadsheet.NumberItem = sharedItems(workItemIndex)
                Dim item_Answer As DocumentFormat.OpenXml.Spreadsheet.NumberItem = sharedItems_Answer(answerItemIndex)

                ' Both the Unused flag and the Val of the pointed items must match.
                If Not IsSameVal_OpenXmlSimpleType(item.Unused, item_Answer.Unused) Then
                    Return False
                End If

                If Not IsSameVal_OpenXmlSimpleType(item.Val, item_Answer.Val) Then
                    Return False
                End If

            Next

        Next index

        ' Reached when the pivot table and every slicer pair agree. With zero slicers in both
        ' workbooks, only the pivot table comparison decides the result.
        Return True
    End Function
End Class
