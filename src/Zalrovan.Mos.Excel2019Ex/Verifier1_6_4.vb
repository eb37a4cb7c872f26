' Returns a result already stored in Excel16Manager's status instead of reading either workbook.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_6_4
	Inherits AbstractSpreadsheetVerifier

	Protected Overrides Function VerifyInner() As Boolean
		Return Excel16Manager.Excel15Status.ExcelEx1_6_4Result
	End Function

End Class
