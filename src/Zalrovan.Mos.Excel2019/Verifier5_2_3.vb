' Checks that the table on the named sheet has the same sort and filter state in the work document
' as in the answer document. There are separate practice and real variants. Each variant finds the
' sheet in both documents, picks the table whose reference matches a fixed range, and compares
' sort state first. When sort state differs, the cell text over the range is compared against the
' answer instead, so matching text in the range is still accepted. A missing work sheet fails at
' once.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [1月履歴]の表の[並べ替え・抽出]が[1月履歴]の表の[並べ替え・抽出]が[^]を含んだ文字列で条件が定義されていることをチェックする
''' </summary>
Public Class Verifier5_2_3
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' シート名
    ''' </summary>
    Private Const TargetSheetName As String = "1月履歴"
    ''' <summary>
    ''' 範囲(練習問題)
    ''' </summary>
    Private Const PracticeTargetAddress = "A4:H79"
    ''' <summary>
    ''' 範囲(実問題)
    ''' </summary>
    Private Const RealTargetAddress = "A4:G79"

    ''' <summary>
    ''' 練習問題のチェック
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workTables As List(Of Table) = WorkDocument.GetTables(workSheetIndex)
        ' FirstOrDefault yields Nothing when no table has exactly the reference A4:H79, and that
        ' Nothing is then passed to the sort-state comparison.
        Dim workTable = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
        Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))

        If Not IsSameTableSortState(workTable, answerTable) Then
            ' This is the fallback comparison over rows 4 to 79 and columns A to H against the
            ' answer sheet. The check fails only when this comparison also fails.
            If Not IsSameString(workSheetIndex, answerSheetIndex, 4, "A", 79, "H", SheetIndexType.Answer) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' 実問題のチェック
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workTable As New Table
        ' A4:G79の範囲のテーブルが作成されていれば実問題とみなす
        Dim workTables As List(Of Table) = WorkDocument.GetTables(workSheetIndex)
        ' A table on A4:G79 counts as the real-exam layout. The New Table created above is
        ' replaced by the result, which may be Nothing.
        workTable = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(RealTargetAddress))
        ' A4:G79の範囲のテーブルがない場合にはA4:H79が作成されていないかを確認するために
        ' 再度取得する
        If workTable Is Nothing Then
            Dim workTablesAgain As List(Of Table) = WorkDocument.GetTables(workSheetIndex)
            workTable = workTablesAgain.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
        End If

        Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
        ' The answer table is looked up on A4:H79 in this variant too.
        Dim answerTable = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))

        If Not IsSameTableSortState(workTable, answerTable) Then
            ' The fallback here stops at column G, matching the narrower real-exam range.
            If Not IsSameString(workSheetIndex, answerSheetIndex, 4, "A", 79, "G", SheetIndexType.Answer) Then
                Return False
            End If
        End If

        Return True
    End Function

End Class
