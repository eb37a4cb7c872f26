' Checks that C3:C8 on the 来月売上目標数 sheet each hold a SUMIF that totals 注文一覧 column G for rows
' whose column E equals the row's own B cell. The lookup ranges may end at row 77 or at row 80,
' and the formula may also be stored as an array formula. For each row, every pattern is formatted
' with the row number, and the cell must match one of the results.
Imports System.Collections.Generic
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_4_4
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "来月売上目標数"

    Private Shared _expectedFormulaBaseList As List(Of String)

    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' Row 4 turns this into "SUMIF(注文一覧!$E$6:$E$77,B4,注文一覧!$G$6:$G$77)".
                _expectedFormulaBaseList.Add("SUMIF(注文一覧!$E$6:$E$77,B{0},注文一覧!$G$6:$G$77)")
                _expectedFormulaBaseList.Add("SUMIF(注文一覧!$E$6:$E$80,B{0},注文一覧!$G$6:$G$80)")
                '配列数式の確認も行う
                _expectedFormulaBaseList.Add("{{SUMIF(注文一覧!$E$6:$E$77,B{0},注文一覧!$G$6:$G$77)}}")
                _expectedFormulaBaseList.Add("{{SUMIF(注文一覧!$E$6:$E$80,B{0},注文一覧!$G$6:$G$80)}}")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

        '数式の確認(行方向).
        For row As Integer = 3 To 8
            ' A fresh list is built for each row because the shared patterns keep the {0}
            ' placeholder.
            Dim expectedList As New List(Of String)
            For Each expected As String In ExpectedFormulaBaseList
                expectedList.Add(String.Format(expected, row))
            Next

            ' The column is passed as the letter "C"; the first row that fails ends the check.
            If Not Me.IsSameFormulaA1(workSheetIndex, row, "C", answerSheetIndex, expectedList) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
