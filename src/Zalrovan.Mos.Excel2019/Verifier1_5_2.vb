' Passes only when the header and footer of the sheet named by TargetSheetName match between the
' work and answer workbooks.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_5_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上集計"

    Protected Overrides Function VerifyInner() As Boolean
        If Not IsSameHeaderFooter(TargetSheetName) Then
            Return False
        End If

        Return True
    End Function
End Class
