' Passes only when IsSameDataValidation finds that the data validation on D4:D33 of the target
' sheet matches the answer.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_1_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "契約一覧"

    Protected Overrides Function VerifyInner() As Boolean
        If Not IsSameDataValidation(TargetSheetName, "D4:D33") Then
            Return False
        End If
        Return True
    End Function

End Class
