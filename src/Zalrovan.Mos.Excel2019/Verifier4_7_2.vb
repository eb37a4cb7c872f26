' Checks that the table at A2:L16 on the target sheet of the work workbook has the same total-row
' settings as the answer workbook's table at that address. VerifyInner finds the sheet in both
' workbooks, picks each table by its exact reference range, and passes both to
' IsSameTableTotalRow. That method compares the table-level total flags first, then each answer
' column's total label and function, finding the work column by name. Two named columns may pass
' with a count-numbers function even when the answer uses another function.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_7_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "ランキング分析"
    Private Const TargetAddress As String = "A2:L16"

    Private Const FacilityNameColumnName As String = "宿泊施設名"
    Private Const TotalScoreColumnName As String = "総合点"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work sheet's index is checked, so a missing work sheet fails at once.
        If workSheetIndex < 0 Then
            Return False
        End If

        'Table.TotalRow属性の判定
        Dim workTable As Table = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTable As Table = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        If Not IsSameTableTotalRow(workTable, answerTable) Then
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

        ' The answer table is the reference: each comparison passes the answer value first and the
        ' work value second.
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

        '各列ごとの集計設定が同じか
        For Each column In answerTable.TableColumns.Elements(Of TableColumn)()

            '列名をキーに対象列を取得
            Dim workColumn As TableColumn = workTable.TableColumns.Elements(Of TableColumn)().FirstOrDefault(Function(c) c.Name.Value.Equals(column.Name))

            '列ごとの集計を設定しているか
            If workColumn Is Nothing AndAlso column.TotalsRowLabel IsNot Nothing Then
                ' A work column missing by name fails only if the answer column has a total label
                ' or a total function; otherwise the checks below still run with a Nothing work
                ' value.
                Return False
            End If

            '列ごとの集計関数を設定しているか
            If workColumn Is Nothing AndAlso column.TotalsRowFunction IsNot Nothing Then
                Return False
            End If

            '列ごとの集計行のラベル文字同じか
            If Not IsSameVal_OpenXmlSimpleType(column.TotalsRowLabel, workColumn?.TotalsRowLabel, Nothing) Then
                Return False
            End If


            '列ごとの集計関数が同じか
            If Not IsSameVal_OpenXmlSimpleType(column.TotalsRowFunction, workColumn?.TotalsRowFunction, Nothing) Then

                '対象列で数値の個数の場合はOKとする。
                If workColumn.Name.Value.Equals(FacilityNameColumnName) OrElse workColumn.Name.Value.Equals(TotalScoreColumnName) Then
                    ' Example: the answer's total-score column uses a sum, but the work column
                    ' uses countNums; the comparison above fails, the name matches a constant, the
                    ' function is CountNumbers, and the loop moves on instead of failing.
                    If workColumn.TotalsRowFunction Is Nothing OrElse workColumn.TotalsRowFunction.Value <> TotalsRowFunctionValues.CountNumbers Then
                        Return False
                    End If

                Else
                    Return False
                End If

            End If

        Next

        ' Passing requires every answer column with a total label or function to match by
        ' name, whatever order the columns are in.
        Return True
    End Function


End Class
