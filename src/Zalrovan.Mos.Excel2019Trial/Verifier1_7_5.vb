' Grades a table-style task by looking up the table whose reference is exactly A4:H26 on the
' same-named sheet of both documents. The work table must exist, and IsSameTableStyle must find
' its style matching the answer table's.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_7_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "セール商品リスト"
    Private Const TargetAddress As String = "A4:H26"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer
        Dim answerSheetIndex As Integer

        '目的のシートを取得する
        workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        '指定したテーブル設定でなければ不正解
        Dim workTable = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTable = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        ' A work table whose range differs, for example A4:H27 after adding a row, is not matched
        ' and fails here.
        If workTable Is Nothing Then
            Return False

        End If
        If Not IsSameTableStyle(workTable, answerTable) Then
            Return False
        End If


        '正解とする
        Return True

    End Function

End Class
