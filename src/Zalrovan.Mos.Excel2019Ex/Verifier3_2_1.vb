' Passes when the data validation on F4:F33 of the 会員名簿 sheet matches the answer workbook.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_2_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "会員名簿"

    Protected Overrides Function VerifyInner() As Boolean

        Return Me.IsSameDataValidation(TargetSheetName, "F4:F33")

    End Function

End Class
