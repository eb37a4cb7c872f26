' Checks that the table at A2:B13 on the target sheet was removed in the work workbook. The work
' sheet must exist, its table count must equal the answer sheet's, and no work table may have the
' reference A2:B13.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_7_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "前回順位"
    Private Const TargetTableAddress As String = "A2:B13"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        '表の設定を比較
        Dim workTables As IEnumerable(Of Table) = WorkDocument.GetTables(workSheetIndex)
        Dim answerTables As IEnumerable(Of Table) = AnswerDocument.GetTables(answerSheetIndex)

        'テーブル数が異なる場合はNG
        If workTables.Count <> answerTables.Count Then
            Return False
        End If

        '該当セル範囲に表が存在しないことを確認
        Dim workTable As Table = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetTableAddress))
        If workTable IsNot Nothing Then
            Return False
        End If

        '表の設定を削除しているため、表やフィルターの判定は行わない。

        Return True

    End Function
End Class
