' Checks that A1:B1 on the target sheet has been unmerged and that both cells match the answer in
' style and alignment. VerifyInner first rejects any merge that remains. It then walks the shared
' column list for row 1, and finally compares the widths of columns A to C. IsSameCellAlign does
' the alignment comparison; it treats a missing cell format as equal to one that does not apply
' alignment.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_2_5
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "店舗コード"
    Private Const TargetMergeCell = "A1:B1"
    ''' <summary>
    ''' Built once on first access and shared by all instances; it lists the columns whose row 1
    ''' cells are compared.
    ''' </summary>
    Private Shared _targetColumnLetterList As Generic.List(Of String)
    Private ReadOnly Property TargetColumnLetterList As Generic.List(Of String)
        Get
            If _targetColumnLetterList Is Nothing Then
                _targetColumnLetterList = New Generic.List(Of String)
                _targetColumnLetterList.Add("A")
                _targetColumnLetterList.Add("B")
            End If
            Return _targetColumnLetterList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        '対象シートのindexを取得
        Dim sheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)
        If sheetIndex < 0 Then
            Return False
        End If

        ' Fails while the merge still exists, the reverse of the merge test in Verifier1_3_1.
        If WorkDocument.GetMergeCell(sheetIndex, TargetMergeCell) IsNot Nothing Then
            Return False
        End If

        For Each colLetter In TargetColumnLetterList
            If Not IsSameCellStyle(sheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter(colLetter), answerSheetIndex) Then
                Return False
            End If
            If Not IsSameCellAlign(sheetIndex, 1, colLetter, answerSheetIndex) Then
                Return False
            End If
        Next
        ''約0.25 Cm列幅
        If Not IsSameColumnWidth(sheetIndex, answerSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter("A"), 0.25) Then
            Return False
        End If
        If Not IsSameColumnWidth(sheetIndex, answerSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter("B"), 0.25) Then
            Return False
        End If
        If Not IsSameColumnWidth(sheetIndex, answerSheetIndex, SpreadsheetDocument.GetColumnNumberFromLetter("C"), 0.25) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True when the alignment at row and column matches between the two workbooks. A
    ''' format missing on one side is accepted only when the other side's format leaves
    ''' ApplyAlignment unset or False.
    ''' </summary>
    Private Function IsSameCellAlign(sheetIndex As Integer, row As Integer, ColumnLetter As String, answerSheetIndex As Integer) As Boolean
        Dim column As Integer = SpreadsheetDocument.GetColumnNumberFromLetter(ColumnLetter)

        If sheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        Dim cellFormat As CellFormat = WorkDocument.GetCellFormat(sheetIndex, row, column, False)
        Dim answerCellFormat As CellFormat = AnswerDocument.GetCellFormat(answerSheetIndex, row, column, False)

        If cellFormat Is Nothing AndAlso answerCellFormat Is Nothing Then
            Return True
        ElseIf IsExistEither(Of CellFormat)(cellFormat, answerCellFormat) Then
            ' Example: the work cell has no format and the answer format has no ApplyAlignment, so
            ' alignment is not in effect and this returns True; if ApplyAlignment were True, it
            ' falls through to False.
            If cellFormat Is Nothing AndAlso (answerCellFormat.ApplyAlignment Is Nothing OrElse answerCellFormat.ApplyAlignment.Value = False) Then
                Return True
            ElseIf answerCellFormat Is Nothing AndAlso (cellFormat.ApplyAlignment Is Nothing OrElse cellFormat.ApplyAlignment.Value = False) Then
                Return True
            Else
                Return False
            End If
        Else
            ' An Alignment element on only one side fails; when both sides lack it, the formats
            ' count as equally aligned.
            If (cellFormat.Alignment Is Nothing Xor answerCellFormat.Alignment Is Nothing) = True Then
                Return False
            End If

            If cellFormat.Alignment IsNot Nothing AndAlso answerCellFormat.Alignment IsNot Nothing Then
                If Not IsSameAlignment(cellFormat.Alignment, answerCellFormat.Alignment) Then
                    Return False
                End If
            End If
            Return True
        End If
    End Function
End Class
