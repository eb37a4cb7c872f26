' Works like the B7:B34 check but covers the wider range F7:I34 of the "優勝記録" sheet, giving
' IsSameString the corner rows and column letters. It returns False when the work sheet is
' missing.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_7_2
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "優勝記録"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        'F7:I34のセルの値
        If Not IsSameString(workSheetIndex, answerSheetIndex, 7, "F", 34, "I") Then
            Return False
        End If
        Return True
    End Function

End Class
