' Checks that cell B2 of the named sheet holds the formula COUNTA(A4:A23). The cell is judged
' against the answer document by the base-class formula comparison, using a one-entry list of
' accepted formulas.
Imports System.Collections.Generic
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [研修受講者]のB2 セルに [=COUNTA(A4:A23)]が入力されていることをチェックする
''' </summary>
Public Class Verifier5_3_1
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' シート
    ''' </summary>
    Private Const TargetSheetName As String = "研修受講者"

    ''' <summary>
    ''' 正解の数式リスト
    ''' </summary>
    Private Shared _expectedFormulaList As List(Of String)
    ''' <summary>
    ''' 正解の数式リストの取得
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaList As List(Of String)
        Get
            ' The list is Shared and built on first read, so every instance reuses the same list.
            ' The stored formula text has no leading equals sign.
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                _expectedFormulaList.Add("COUNTA(A4:A23)")
            End If
            Return _expectedFormulaList
        End Get
    End Property

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)


        If Not IsSameFormulaA1(workSheetIndex, 2, "B", answerSheetIndex, ExpectedFormulaList) Then
            Return False
        End If

        Return True
    End Function
End Class
