' Grades a table-totals task by taking, from the same-named sheet of both documents, the table
' whose reference is exactly A3:G39. IsSameTableTotalRow then requires the work table to exist and
' to match the answer's totals-row-shown flag and totals-row count. For each column of the answer
' table, the work column with the same name must also carry the same totals label and totals
' function. Only columns present in the answer are checked, so extra columns in the work table do
' not affect the result.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_3_5
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName = "2月売上記録"
    Private Const TargetAddress = "A3:G39"

    Protected Overrides Function VerifyInner() As Boolean

        '目的のシートを取得する
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        'シートが存在しなければ不正解
        If workSheetIndex < 0 Then

            Return False
        End If

        ' FirstOrDefault gives Nothing when no table's reference is exactly A3:G39, for example a
        ' table resized to A3:G40; IsSameTableTotalRow rejects that Nothing.
        Dim workTable = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        Dim answerTable = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))

        If Not IsSameTableTotalRow(workTable, answerTable) Then
            Return False
        End If
        Return True
    End Function

    Protected Function IsSameTableTotalRow(workTable As Table, answerTable As Table) As Boolean

        If workTable Is Nothing Then
            Return False
        End If

        ''行[集計行を表示する]が同じ設定かの確認
        If Not IsSameVal_OpenXmlSimpleType(Of BooleanValue)(answerTable.TotalsRowShown, workTable.TotalsRowShown, Nothing) Then
            Return False
        End If

        '集約行の個数
        If Not IsSameVal_OpenXmlSimpleType(Of UInt32Value)(answerTable.TotalsRowCount, workTable.TotalsRowCount, Nothing) Then
            Return False
        End If


        '列数分ループ
        For Each answerTableColumn As TableColumn In answerTable.TableColumns.Elements(Of TableColumn)()
            ' Columns are paired by name, so their order does not matter; Nothing here means the
            ' work table has no column of that name, which fails below only if the answer column
            ' sets a totals label or function.
            Dim workTableColumn As TableColumn = workTable.TableColumns.Elements(Of TableColumn).FirstOrDefault(
                Function(c) c.Name.Value.Equals(answerTableColumn.Name))

            '集約行のラベル
            If workTableColumn Is Nothing AndAlso answerTableColumn.TotalsRowLabel IsNot Nothing Then
                Return False
            End If
            '集約行の関数
            If workTableColumn Is Nothing AndAlso answerTableColumn.TotalsRowFunction IsNot Nothing Then
                Return False
            End If

            '集約行のラベル
            If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(answerTableColumn.TotalsRowLabel, workTableColumn?.TotalsRowLabel, Nothing) Then
                Return False
            End If
            '集約行の関数、計算の種類
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TotalsRowFunctionValues))(answerTableColumn.TotalsRowFunction, workTableColumn?.TotalsRowFunction, Nothing) Then
                Return False
            End If


        Next

        Return True
    End Function


End Class
