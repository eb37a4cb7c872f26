' Passes only when the VBAWarnings value, read through ExcelRegistry and not from the workbook,
' exists and equals 2.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_6_4
    Inherits AbstractSpreadsheetVerifier

    Protected Overloads Overrides Function VerifyInner() As Boolean
        Dim vbaWarnings As RegistoryInfo(Of Int32) = ExcelRegistry(Of Int32).VBAWarnings.GetRegistoryInfo()
        If Not vbaWarnings.HasKey Then
            Return False
        End If

        If Not vbaWarnings.Value = 2 Then
            Return False
        End If

        Return True
    End Function

End Class
