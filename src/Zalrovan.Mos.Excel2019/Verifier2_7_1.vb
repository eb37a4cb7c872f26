' Compares the values of B7:B34 on the "優勝記録" sheet by passing row and column bounds to
' IsSameString, and returns its result. It fails early when the work sheet is missing.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_7_1
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "優勝記録"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        If workSheetIndex < 0 Then Return False

        'B7:B34のセルの値
        If Not IsSameString(workSheetIndex, answerSheetIndex, 7, "B", 34, "B") Then
            Return False
        End If
        Return True
    End Function

End Class
