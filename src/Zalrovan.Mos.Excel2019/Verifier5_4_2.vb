' Checks that the cell text in A3:B10 of the named sheet matches the answer document. It looks up
' only the work sheet index and passes it, with the answer-side selector, to the base-class text
' comparison.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [売上集計]のA3:B10 に「取引先」の一覧が設定されていることをチェックする
''' </summary>
Public Class Verifier5_4_2
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' シート名
    ''' </summary>
    Private Const TargetSheetName As String = "売上集計"

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)

        If Not IsSameString(workSheetIndex, 3, "A", 10, "B", SheetIndexType.Answer) Then
            Return False
        End If

        Return True
    End Function

End Class
