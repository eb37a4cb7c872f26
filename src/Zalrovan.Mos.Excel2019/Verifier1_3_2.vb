' Checks that the sales range on the target sheet has been converted into a table with the
' answer's name and style options. VerifyInner and VerifyRealInner both call CommonVerify and
' differ only in which table reference they search for. The work table is found first, and if it
' is absent the check fails. The answer table is then looked up and passed with it to
' IsSameTableStyleWithoutTotalRow.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_3_2
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "2月売上記録"
    Private Const TargetAddress = "A3:G38"
    ''' <summary>
    ''' Reference used in real-inner mode; it is one row longer than TargetAddress.
    ''' </summary>
    Private Const TargetRealAddress = "A3:G39"

    Protected Overrides Function VerifyInner() As Boolean
        Return CommonVerify(False)
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean
        Return CommonVerify(True)
    End Function

    Private Function CommonVerify(isVerifyRealInner As Boolean) As Boolean
        '対象シートのindexを取得
        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        ' A3:G38の範囲でテーブルに変換されているか確認
        'added verify real inner at version 3.0
        Dim tbl As New Table
        ' In real-inner mode the work table may cover A3:G39 or A3:G38, with the longer reference
        ' tried first; the normal mode accepts only A3:G38.
        If isVerifyRealInner Then
            tbl = WorkDocument.GetTables(sheetIndex).FirstOrDefault(Function(t As Table) t.Reference.Value.Equals(TargetRealAddress))
            If tbl Is Nothing Then
                tbl = WorkDocument.GetTables(sheetIndex).FirstOrDefault(Function(t As Table) t.Reference.Value.Equals(TargetAddress))
            End If
        Else
            tbl = WorkDocument.GetTables(sheetIndex).FirstOrDefault(Function(t As Table) t.Reference.Value.Equals(TargetAddress))
        End If
        ' A reference must equal the expected text exactly, so a table of any other size fails
        ' here.
        If tbl Is Nothing Then
            Return False
        End If

        Dim answerTBL As New Table
        If isVerifyRealInner Then
            ' The answer table is looked up only by the reference for the current mode, with no
            ' fallback.
            answerTBL = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t As Table) t.Reference.Value.Equals(TargetRealAddress))
        Else
            answerTBL = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault(Function(t As Table) t.Reference.Value.Equals(TargetAddress))
        End If

        ' テーブルの名前は正しいか確認
        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(tbl.Name, answerTBL.Name, Nothing) Then
            Return False
        End If

        ' テーブルスタイルの設定は正しいか確認
        ' テーブルショートカットメニューの [設定] で、[集計行] を選択解除しておくこと
        If Not IsSameTableStyleWithoutTotalRow(tbl, answerTBL) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Compares the style name, column stripes, first and last column, row stripes and header row
    ''' count; the total row setting is not among them. Example: a work table with ShowRowStripes
    ''' on, against an answer with it off, returns False.
    ''' </summary>
    Protected Function IsSameTableStyleWithoutTotalRow(workTable As Table, answerTable As Table) As Boolean
        ' Only the work table is tested for Nothing.
        If workTable Is Nothing Then
            Return False
        End If

        Dim tableStyleInfo = workTable.TableStyleInfo
        Dim answerTableStyleInfo = answerTable.TableStyleInfo

        ' If neither table has style info they match, and the header row count check below is
        ' skipped too.
        If tableStyleInfo Is Nothing AndAlso answerTableStyleInfo Is Nothing Then
            Return True
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(answerTableStyleInfo.Name, tableStyleInfo.Name, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of BooleanValue)(answerTableStyleInfo.ShowColumnStripes, tableStyleInfo.ShowColumnStripes, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of BooleanValue)(answerTableStyleInfo.ShowFirstColumn, tableStyleInfo.ShowFirstColumn, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of BooleanValue)(answerTableStyleInfo.ShowLastColumn, tableStyleInfo.ShowLastColumn, Nothing) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(Of BooleanValue)(answerTableStyleInfo.ShowRowStripes, tableStyleInfo.ShowRowStripes, Nothing) Then
            Return False
        End If

        ' HeaderRowCount belongs to the table itself, not to its style info, so it is read from
        ' the tables.
        If Not IsSameVal_OpenXmlSimpleType(Of UInt32Value)(answerTable.HeaderRowCount, workTable.HeaderRowCount, Nothing) Then
            Return False
        End If
        Return True
    End Function
End Class
