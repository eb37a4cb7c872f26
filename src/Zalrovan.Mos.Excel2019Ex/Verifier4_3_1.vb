' Checks column B of the target sheet, rows 3 through 44, with the base helper IsSameFormulaA1,
' against the answer workbook and a per-row list of expected formulas. Both sheets must exist, and
' the first row that fails stops the check.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier4_3_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 対象シート名
    ''' </summary>
    Private Const TargetSheetName As String = "申込状況"
    ''' <summary>
    ''' 対象シートの式群（回答の数だけ）
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' This base has no {0} placeholder, so String.Format returns it unchanged for
                ' every row. The structured reference [@開催日] points at the current table row, so
                ' one text fits all rows.
                _expectedFormulaBaseList.Add("WORKDAY(" & "[@開催日]" & ",-3,祭日8_10月)")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    ''' <summary>
    ''' 検証実行⇒True
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        If workIndex = -1 OrElse answIndex = -1 Then
            Return False
        End If
        ' The loop covers 42 rows. For row 10, for example, the list still holds only the one
        ' unchanged formula text.
        For i As Integer = 3 To 44
            ' 回答の項目セルと対象シートの項目セルは同じとみなす。
            Dim targetFormulaList As New List(Of String)
            For Each expectedFormulaBase As String In ExpectedFormulaBaseList
                Dim targetFormula As String = String.Format(expectedFormulaBase, i)
                ' 編集
                targetFormulaList.Add(targetFormula)
            Next
            If Not Me.IsSameFormulaA1(workIndex, i, "B", answIndex, targetFormulaList) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
