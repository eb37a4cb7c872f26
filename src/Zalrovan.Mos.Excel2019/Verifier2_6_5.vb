Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Compares every cell of A6:G29 as a string. That is 24 rows by 7 columns, 168 cells.
''' </summary>
Public Class Verifier2_6_5
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' The same sheet name is looked up in both workbooks, so the answer is read from the sheet of
    ''' the same name.
    ''' </summary>
    Private Const TargetSheetName = "中央町注文数"


    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        Dim beginRowIndex As Integer = 6
        Dim endRowIndex As Integer = 29
        'A6:G29のセルの値
        For rowIndex As Integer = beginRowIndex To endRowIndex
            ' Column letters are turned into numbers so the inner loop can step through A to G as
            ' integers, and each row gives the same bounds.
            Dim beginColumn As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
            Dim endColumn As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("G")
            For columnIndex As Integer = beginColumn To endColumn
                ' Cells are compared row by row, left to right, and the first difference returns
                ' False, so a mismatch at B6 stops before C6 is read.
                If Not IsSameString(workSheetIndex, answerSheetIndex, rowIndex, columnIndex) Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

End Class
