' Looks up the table named "キャンペーン商品一覧" on the "商品一覧" sheet of both documents and compares their
' ranges with IsSameTableReference. Because the table is found by name rather than by address, a
' table with a different range is still found and is judged by the comparison.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier2_5_4
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "商品一覧"
    Private Const TargetTableName = "キャンペーン商品一覧"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        'テーブル範囲
        Dim answerTable As Table = AnswerDocument.GetTable(answerSheetIndex, TargetTableName)
        Dim workTable As Table = WorkDocument.GetTable(workSheetIndex, TargetTableName)
        If Not (IsSameTableReference(workTable, answerTable)) Then
            Return False
        End If

        Return True

    End Function

End Class
