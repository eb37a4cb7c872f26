' Returns the shared ExcelEx4_4_2Result flag of Excel15Status without reading any workbook.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier4_4_2
    Inherits AbstractSpreadsheetVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Return Excel16Manager.Excel15Status.ExcelEx4_4_2Result
    End Function
End Class
