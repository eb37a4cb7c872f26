Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Judges the task by comparing cell strings on one sheet of the learner's workbook against the
''' answer workbook.
''' </summary>
Public Class Verifier3_2_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "会員利用記録"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        ' The answer index is looked up by name on its own, so the sheet may sit at a different
        ' position in each workbook.
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only a missing learner sheet fails here; the answer index is passed on unchecked.
        If workSheetIndex < 0 Then Return False
        ' Rows 4 to 25, columns A to G, are compared cell by cell with the answer sheet. The
        ' first differing string stops the check with False.
        For i As Integer = 4 To 25
            If Not Me.IsSameString(workSheetIndex, answerSheetIndex, i, "A", SheetIndexType.Answer) Then Return False
            If Not Me.IsSameString(workSheetIndex, answerSheetIndex, i, "B", SheetIndexType.Answer) Then Return False
            If Not Me.IsSameString(workSheetIndex, answerSheetIndex, i, "C", SheetIndexType.Answer) Then Return False
            If Not Me.IsSameString(workSheetIndex, answerSheetIndex, i, "D", SheetIndexType.Answer) Then Return False
            If Not Me.IsSameString(workSheetIndex, answerSheetIndex, i, "E", SheetIndexType.Answer) Then Return False
            If Not Me.IsSameString(workSheetIndex, answerSheetIndex, i, "F", SheetIndexType.Answer) Then Return False
            If Not Me.IsSameString(workSheetIndex, answerSheetIndex, i, "G", SheetIndexType.Answer) Then Return False
        Next
        ' Reaching this line means all 154 cells, 22 rows times 7 columns, matched the answer.
        Return True

    End Function

End Class
