' Checks the table at A4:I44 on the target sheet against the answer workbook's table: total-row
' flags, table style and auto filter, in that order, stopping at the first mismatch. This class's
' IsSameTableTotalRow compares only TotalsRowShown and TotalsRowCount, with no per-column totals
' check.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_1_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "申込状況"
    Private Const TargetAddress As String = "A4:I44"


    ''' <summary>
    ''' 検証処理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        'Table.TotalRow属性の判定
        Dim workTable As Table = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTable As Table = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If Not IsSameTableTotalRow(workTable, answerTable) Then
            Return False
        End If

        'テーブルスタイル
        If Not IsSameTableStyle(workTable, answerTable) Then
            Return False
        End If

        'フィルター
        If Not IsSameTableAutoFilter(workTable, answerTable, Nothing) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' 行の集計行に関する設定を比較する
    ''' </summary>
    ''' <param name="workTable"></param>
    ''' <param name="answerTable"></param>
    ''' <returns></returns>
    Protected Function IsSameTableTotalRow(workTable As Table, answerTable As Table) As Boolean

        ' A missing work table fails; answer values are passed first and work values second.
        If workTable Is Nothing Then
            Return False
        End If

        '集計行の行数を設定しているか
        If Not IsSameVal_OpenXmlSimpleType(answerTable.TotalsRowShown, workTable.TotalsRowShown, Nothing) Then
            Return False
        End If

        '集計行の行数が同じか
        If Not IsSameVal_OpenXmlSimpleType(answerTable.TotalsRowCount, workTable.TotalsRowCount, Nothing) Then
            Return False
        End If

        Return True
    End Function


End Class
