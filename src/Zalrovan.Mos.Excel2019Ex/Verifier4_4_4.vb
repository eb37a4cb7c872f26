' Checks a pivot chart format task on the target sheet. The first pivot table's data fields must
' match the answer's, first by count and then by name and field one by one. The work sheet's first
' bar chart must carry a format code from ExpectedList, and the work pivot table must have no
' Formats entries. IsSamePivotTableDefinition_DataFields and IsSameDataField follow one pattern: a
' pair where both are Nothing passes, IsExistEither returning True fails, and otherwise the values
' are compared.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_4_4
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 対象シート名
    ''' </summary>
    Private Const TargetSheetName As String = "利用状況分析"
    ''' <summary>
    ''' 期待値
    ''' </summary>
    Public Shared ExpectedList As New List(Of String)(New String() {"h:mm;@", "h:mm"})

    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        If workIndex < 0 Then
            Return False
        End If

        Dim workPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = Me.WorkDocument.GetPivotTableDefinition(workIndex, 0)
        Dim answPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition = Me.AnswerDocument.GetPivotTableDefinition(answIndex, 0)
        If Not Me.IsSamePivotTableDefinition_DataFields(workPivotTableDefinition, answPivotTableDefinition) Then
            Return False
        End If

        Dim workBarChart As DocumentFormat.OpenXml.Drawing.Charts.BarChart = Me.WorkDocument.GetBarCharts(workIndex).FirstOrDefault
        Dim answBarChart As DocumentFormat.OpenXml.Drawing.Charts.BarChart = Me.AnswerDocument.GetBarCharts(answIndex).FirstOrDefault
        ' 内部的に、Descendantsメソッドを使っており、Childrenではなくネストされたものすべて吐き出す
        ' が、FirstOrDefaultした時は、1番目に見つかるものを吐いてくれる（深さ優先走査の考え方）
        If workBarChart Is Nothing OrElse workBarChart.Descendants(Of DocumentFormat.OpenXml.Drawing.Charts.FormatCode).FirstOrDefault(Function(fc) ExpectedList.Contains(fc.Text)) Is Nothing Then
            Return False
        End If

        ' Formats is optional. When it is present with a count above 0, the check fails.
        If Not workPivotTableDefinition.Formats Is Nothing AndAlso 0 < workPivotTableDefinition.Formats.Count.Value Then
            ' 書式の設定は無し
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' データフィールドの設定は同じか
    ''' </summary>
    Protected Function IsSamePivotTableDefinition_DataFields(workPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition, answerPivotTableDefinition As DocumentFormat.OpenXml.Spreadsheet.PivotTableDefinition) As Boolean
        ' Two missing definitions count as equal.
        If workPivotTableDefinition Is Nothing AndAlso answerPivotTableDefinition Is Nothing Then
            Return True
        End If
        If Me.IsExistEither(workPivotTableDefinition, answerPivotTableDefinition) Then ' ←チェックは終わっている
            Return False
        End If
        Dim workDataFields As DocumentFormat.OpenXml.Spreadsheet.DataFields = workPivotTableDefinition.DataFields
        Dim answDataFields As DocumentFormat.OpenXml.Spreadsheet.DataFields = answerPivotTableDefinition.DataFields
        If workDataFields Is Nothing AndAlso answDataFields Is Nothing Then
            Return True
        End If
        If Me.IsExistEither(workDataFields, answDataFields) Then ' ←チェックは終わっている
            Return False
        End If
        ' The counts are compared before the elements, so the loop below can index both lists by
        ' the same position.
        If Not Me.IsSameVal_OpenXmlSimpleType(workDataFields.Count, answDataFields.Count, Nothing) Then
            Return False
        End If

        '==============================
        ' Countは同じであると処理を進める。
        ' 　各Index(DataField名)を見る（必ず、DataField名はある。初期値属性としてある）
        '==============================
        Dim workDataFieldList As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.DataField) = workDataFields.Elements(Of DocumentFormat.OpenXml.Spreadsheet.DataField)
        Dim answDataFieldList As IEnumerable(Of DocumentFormat.OpenXml.Spreadsheet.DataField) = answDataFields.Elements(Of DocumentFormat.OpenXml.Spreadsheet.DataField)

        '各要素を比較
        For i As Integer = 0 To workDataFieldList.Count - 1
            If Not Me.IsSameDataField(workDataFieldList.ElementAtOrDefault(i), answDataFieldList.ElementAtOrDefault(i)) Then
                Return False
            End If
        Next
        Return True
    End Function


    Protected Function IsSameDataField(work As DocumentFormat.OpenXml.Spreadsheet.DataField, answer As DocumentFormat.OpenXml.Spreadsheet.DataField) As Boolean
        If work Is Nothing AndAlso answer Is Nothing Then
            Return True
        End If
        If Me.IsExistEither(work, answer) Then ' ←チェックは終わっている
            Return False
        End If
        ' Name属性
        If Not Me.IsSameVal_OpenXmlSimpleType(work.Name, answer.Name, Nothing) Then
            Return False
        End If
        ' フィールド
        If Not Me.IsSameVal_OpenXmlSimpleType(work.Field, answer.Field, Nothing) Then
            Return False
        End If
        Return True
    End Function


End Class
