' Checks that every cell from D3 to D24 on the named sheet has the same sparkline setting as the
' answer document. It stops at the first row that differs, and a missing work sheet fails at once.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [修了テスト成績]の成績グラフ D3:D24 にグラフ設定されていることをチェックする
''' </summary>
Public Class Verifier5_3_3
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' シート
    ''' </summary>
    Private Const TargetSheetName As String = "修了テスト成績"

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        For rowCounter As Integer = 3 To 24 Step 1
            If Not IsSameSparkLine(workSheetIndex, answerSheetIndex, rowCounter, "D") Then
                Return False
            End If
        Next

        Return True

    End Function
End Class
