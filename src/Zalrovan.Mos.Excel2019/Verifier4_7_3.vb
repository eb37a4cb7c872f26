' Compares the page setup of the target sheet between the work and answer workbooks: print area,
' orientation, margins and print options, in that order, failing on the first mismatch. Margins
' are checked using only the work sheet index with SheetIndexType.Target.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_7_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "ランキング分析"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work sheet's existence is checked before both indexes are used.
        If workSheetIndex < 0 Then
            Return False
        End If

        '印刷範囲の判定
        If Not IsSamePrintArea(workSheetIndex, answerSheetIndex) Then
            Return False
        End If
        '印刷の向きの判定
        If Not IsSamePageOrientation(workSheetIndex, answerSheetIndex) Then
            Return False
        End If
        '余白の判定
        If Not IsSamePageMargins(workSheetIndex, SheetIndexType.Target) Then
            Return False
        End If
        '印刷オプションの判定
        If Not IsSamePrintOptions(workSheetIndex, answerSheetIndex, False) Then
            Return False
        End If

        Return True

    End Function

End Class
