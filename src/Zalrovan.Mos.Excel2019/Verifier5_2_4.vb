' Checks that the table on A4:H79 of the named sheet has the same table name in the work document
' as in the answer document. The table is found by its exact reference in each document. A missing
' work sheet or work table fails; otherwise the result is the name comparison.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [1月履歴]の表のフィルターの名前が[1月履歴]の表のフィルター名が「学ヶ学2020履歴一覧」に設定されていることをチェックする
''' </summary>
Public Class Verifier5_2_4
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' シート名
    ''' </summary>
    Private Const TargetSheetName As String = "1月履歴"
    Private Const PracticeTargetAddress = "A4:H79"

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
        Dim workTable = workTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))
        Dim answerTables As List(Of Table) = AnswerDocument.GetTables(answerSheetIndex)
        Dim answerTable = answerTables.FirstOrDefault(Function(t) t.Reference.Value.Equals(PracticeTargetAddress))

        ' A work table with any other reference is treated as absent, so a name set on a
        ' differently sized table fails.
        If workTable Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workTable.Name, answerTable.Name) Then
            Return False
        End If

        Return True
    End Function


End Class
