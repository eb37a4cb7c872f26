' Checks a data consolidation task on the target sheet. The values in B3:D7 go through
' IsSameString. The first DataConsolidate element of the work and answer sheets must then pass
' IsSameDataConsolidate with the sheets in ConsolidateSheetList. VerifyInnerMistake separately
' tests A2:A7. Each check returns False at the first mismatch.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier4_3_2
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 対象シート名
    ''' </summary>
    Private Const TargetSheetName As String = "申込人数集計"
    ''' <summary>
    ''' 対象範囲
    ''' </summary>
    Private Const TargetArea As String = "B3:D7"
    ''' <summary>
    ''' 統合シート名リスト
    ''' </summary>
    Private Shared ReadOnly Property ConsolidateSheetList As New List(Of String)(New String() {"銀座", "池袋", "秋葉原"})

    ''' <summary>
    ''' 検証実行⇒True
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)
        If workIndex = -1 OrElse answIndex = -1 Then
            Return False
        End If
        ' B3:D7の値が改変されていないことを確認
        For r As Integer = 3 To 7
            ' The column letters are turned into numbers, so c runs over the three columns B to D,
            ' giving fifteen cells over rows 3 to 7.
            Dim startCol As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("B")
            Dim endCol As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("D")
            For c As Integer = startCol To endCol
                ' Only workIndex is passed, tagged as the work sheet; the answer sheet index is
                ' not given to this call.
                If Not Me.IsSameString(workIndex, r, c, SheetIndexType.Work) Then
                    Return False
                End If
            Next
        Next

        Dim workWorksheet As Worksheet = Me.WorkDocument.GetWorkSheet(workIndex)
        Dim answWorksheet As Worksheet = Me.AnswerDocument.GetWorkSheet(answIndex)

        ' 統合確認【Spreadsheetライブラリ】
        Dim workDataConsolidate As DataConsolidate = workWorksheet.Descendants(Of DataConsolidate)().FirstOrDefault
        Dim answDataConsolidate As DataConsolidate = answWorksheet.Descendants(Of DataConsolidate)().FirstOrDefault

        If Not Me.IsSameDataConsolidate(workDataConsolidate, answDataConsolidate, ConsolidateSheetList) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 誤操作を確認する
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' Only the work sheet index is looked up here. Each of the six cells A2 to A7 goes to
        ' IsSameString with it.
        Dim workIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)

        Dim c As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")

        ' A2:A7が改変されていないことを確認
        For r As Integer = 2 To 7
            If Not Me.IsSameString(workIndex, r, c, SheetIndexType.Work) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
