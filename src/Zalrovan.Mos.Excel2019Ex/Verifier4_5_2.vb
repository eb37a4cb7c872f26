' Passes only when IsSameConditionalFormatting finds that the two ranges C4:G7 and C9:G11 on the
' target sheet are formatted the same in the learner's and answer workbooks.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_5_2
    Inherits AbstractSpreadsheetVerifier

    Private Const SheetName As String = "来客数集計"
    ''' <summary>
    ''' Both ranges are held in one space-separated string, in the same form as an sqref list.
    ''' </summary>
    Private Const TargetAddress As String = "C4:G7 C9:G11"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workIndex As Integer = WorkDocument.GetSheetIndex(SheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(SheetName)

        '20191213 修正 MOSEX19-1010 MOSEX19-1011 Start.
        If Not Me.IsSameConditionalFormatting(workIndex, TargetAddress, answerIndex, Nothing) Then
            Return False
        End If
        '20191213 修正 MOSEX19-1010 MOSEX19-1011 End.

        Return True
    End Function

End Class
