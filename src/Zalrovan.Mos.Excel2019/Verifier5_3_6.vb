' Checks that the print margins of the named sheet match the answer document. It first requires
' the sheet to sit at the same index in both documents, then hands the margin comparison to the
' base class with the work sheet index.
Imports System
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [修了テスト成績]の印刷の余白が標準に設定されていることチェックする
''' </summary>
Public Class Verifier5_3_6
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' シート名
    ''' </summary>
    Private Const TargetSheetName As String = "修了テスト成績"

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex <> answerSheetIndex Then
            Return False
        End If

        If Not IsSamePageMargins(workSheetIndex, SheetIndexType.Answer) Then
            Return False
        End If

        Return True
    End Function

End Class
