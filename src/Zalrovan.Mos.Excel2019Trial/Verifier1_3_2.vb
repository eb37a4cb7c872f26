' Checks that a table covering the expected range exists on the named sheet, and that its name,
' style options and header row count match the answer workbook's table. VerifyInner and
' VerifyRealInner both call CommonVerify; the flag selects which range reference is looked up.
' CommonVerify then calls IsSameTableStyleWithoutTotalRow.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier1_3_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "2月売上記録"
    Private Const TargetAddress As String = "A3:G38"
    ''' <summary>
    ''' This range has one more row than TargetAddress and is used only when real values are
    ''' verified.
    ''' </summary>
    Private Const TargetRealAddress As String = "A3:G39"

    ' リアル値を検証します。
    Protected Overrides Function VerifyRealInner() As Boolean
        Return CommonVerify(True)
    End Function

    ' リアル値を検証しない。
    Protected Overrides Function VerifyInner() As Boolean
        Return CommonVerify(False)
    End Function

    Private Function CommonVerify(isVerifyRealInner As Boolean) As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' 指定範囲のテーブルが作成されているか
        Dim workTable As Table = New Table
        If isVerifyRealInner Then
            ' In real-value mode, a work table on A3:G39 is preferred and A3:G38 is accepted as a
            ' fallback. The answer table below is searched only by the range for the current mode.
            workTable = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetRealAddress))
            If workTable Is Nothing Then
                workTable = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
            End If
        Else
            workTable = WorkDocument.GetTables(workSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        End If
        If workTable Is Nothing Then Return False

        ' テーブル設定
        Dim answerTable As Table = New Table
        If isVerifyRealInner Then
            answerTable = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetRealAddress))
        Else
            answerTable = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t) t.Reference.Value.Equals(TargetAddress))
        End If

        ' テーブル名とテーブルのスタイル設定が同じであることを検証する
        If Not IsSameVal_OpenXmlSimpleType(workTable.Name, answerTable.Name, Nothing) Then Return False
        If Not IsSameTableStyleWithoutTotalRow(workTable, answerTable) Then Return False

        Return True
    End Function

    ' 集計行以外のテーブルスタイルと見出し行数を検証する
    Protected Function IsSameTableStyleWithoutTotalRow(workTable As Table, answerTable As Table) As Boolean
        If workTable Is Nothing Then Return False

        Dim workStyleInfo As TableStyleInfo = workTable.TableStyleInfo
        Dim answerStyleInfo As TableStyleInfo = answerTable.TableStyleInfo
        ' When neither table has style info, they count as the same, and HeaderRowCount is then
        ' not compared.
        If workStyleInfo Is Nothing AndAlso answerStyleInfo Is Nothing Then Return True

        ' The style name, the four stripe and first/last column flags, and HeaderRowCount are
        ' compared; totals-row attributes are not among them.
        If Not IsSameVal_OpenXmlSimpleType(answerStyleInfo.Name, workStyleInfo.Name, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(answerStyleInfo.ShowColumnStripes, workStyleInfo.ShowColumnStripes, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(answerStyleInfo.ShowFirstColumn, workStyleInfo.ShowFirstColumn, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(answerStyleInfo.ShowLastColumn, workStyleInfo.ShowLastColumn, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(answerStyleInfo.ShowRowStripes, workStyleInfo.ShowRowStripes, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(answerTable.HeaderRowCount, workTable.HeaderRowCount, Nothing) Then Return False

        Return True
    End Function
End Class
