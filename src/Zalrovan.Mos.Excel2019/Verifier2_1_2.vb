''' <summary>
''' Requires the string in each cell of columns A through I, rows 3 to 89, on the 売上記録 sheet to
''' equal the answer document's string at the same position. That is 9 columns by 87 rows, or 783
''' cells, checked column by column and stopping at the first difference.
''' </summary>
Public Class Verifier2_1_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上記録"

    Private Shared _checkColumnList As List(Of String)
    Private Shared ReadOnly Property CheckColumnList() As List(Of String)
        Get
            If _checkColumnList Is Nothing Then
                _checkColumnList = New List(Of String)
                _checkColumnList.Add("A")
                _checkColumnList.Add("B")
                _checkColumnList.Add("C")
                _checkColumnList.Add("D")
                _checkColumnList.Add("E")
                _checkColumnList.Add("F")
                _checkColumnList.Add("G")
                _checkColumnList.Add("H")
                _checkColumnList.Add("I")
            End If
            Return _checkColumnList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A missing work sheet fails before any cell is read.
        If workSheetIndex < 0 Then Return False
        For Each columnLetter In CheckColumnList
            ' Rows are compared by number, so a row inserted or removed in the work file shifts
            ' every later cell and fails the check.
            For indexRow = 3 To 89
                If Not IsSameString(workSheetIndex, answerSheetIndex, indexRow, columnLetter, SheetIndexType.Same) Then Return False
            Next
        Next
        Return True
    End Function

End Class
