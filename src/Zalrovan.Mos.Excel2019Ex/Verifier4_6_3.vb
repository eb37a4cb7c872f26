' Checks the first pivot table on the target sheet against the answer workbook. After
' IsSamePivotTablePart passes, it compares the last cache field of each pivot cache definition as
' outer XML, with every space removed.
Imports DocumentFormat.OpenXml.Packaging
Imports System.Linq
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_6_3
    Inherits AbstractSpreadsheetVerifier

    '20200921 最新マージ時インデックス崩れ回避
    Private Const TargetSheetName As String = "入会者数比較"
    Protected Overrides Function VerifyInner() As Boolean

        'ワークブック内のシートの位置の取得
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(Verifier4_6_3.TargetSheetName)
        Dim answerIndex As Integer = Me.AnswerDocument.GetSheetIndex(Verifier4_6_3.TargetSheetName)

        '' シートが存在しない場合は不正解
        If workIndex < 0 Then
            Return False
        End If

        'ワークブック内のピポットテーブルの判定
        'ピポットテーブルパーツを取得
        Dim workPivotTable As PivotTablePart = Me.WorkDocument.GetPivotTableParts(workIndex).FirstOrDefault()
        Dim answerPivotTable As PivotTablePart = Me.AnswerDocument.GetPivotTableParts(answerIndex).FirstOrDefault()


        '     *ピボットテーブルが取得できなかった場合
        If Not IsSamePivotTablePart(workPivotTable, answerPivotTable) Then
            Return False
        End If

        '元データの確認の前にフィールドをチェック
        '変更したフィールドをチェックする
        Dim workCacheFields As String = workPivotTable.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheFields.LastChild.OuterXml
        Dim answerCacheFields As String = answerPivotTable.PivotTableCacheDefinitionPart.PivotCacheDefinition.CacheFields.LastChild.OuterXml
        ' Removing spaces makes attribute spacing irrelevant, but it also ignores spaces inside
        ' values: a field named "A B" compares equal to "AB".
        If Not answerCacheFields.Replace(" ", "").Equals(workCacheFields.Replace(" ", "")) Then
            Return False
        End If

        Return True
    End Function
End Class
