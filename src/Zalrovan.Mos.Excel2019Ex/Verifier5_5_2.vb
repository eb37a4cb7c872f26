' Returns a stored flag from Excel16Manager rather than inspecting either workbook.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_2
    Inherits AbstractSpreadsheetVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Return Excel16Manager.Excel15Status.ExcelEx5_5_2Result
    End Function
End Class
