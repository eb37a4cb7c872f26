' Checks column I, rows 2 to 5, of the target sheet against formulas built for each row. It then
' checks J4 with no expected list. Both sheets must exist, and the first failing cell returns
' False.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_4_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 対象シート名
    ''' </summary>
    Private Const TargetSheetName As String = "会員名簿"
    ''' <summary>
    ''' 対象シートの式群（回答の数だけ、但し、最初に出てくるもの）
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)
    ''' <summary>
    ''' Built once and shared. Each entry is a format string whose {0} becomes the row number.
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                _expectedFormulaBaseList.Add("COUNTIF(名簿[会員ランク],H" & "{0})")
                ' Doubled braces are escapes in String.Format. For row 3 this entry yields
                ' {COUNTIF(名簿[会員ランク],H3)}, the array-formula form of the first entry, which yields
                ' COUNTIF(名簿[会員ランク],H3).
                _expectedFormulaBaseList.Add("{{COUNTIF(名簿[会員ランク],H" & "{0})}}")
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
        For i As Integer = 2 To 5
            ' 回答の項目セルと対象シートの項目セルは同じとみなす。
            Dim targetFormulaList As New List(Of String)
            For Each expectedFormulaBase As String In ExpectedFormulaBaseList
                Dim targetFormula As String = String.Format(expectedFormulaBase, i)
                ' 編集
                targetFormulaList.Add(targetFormula)
            Next
            If Not Me.IsSameFormulaA1(workIndex, i, "I", answIndex, targetFormulaList) Then
                Return False
            End If
        Next
        ' J4 is passed with Nothing in place of an expected formula list.
        If Not Me.IsSameFormulaA1(workIndex, 4, "J", answIndex, Nothing) Then
            Return False
        End If

        Return True
    End Function
End Class
