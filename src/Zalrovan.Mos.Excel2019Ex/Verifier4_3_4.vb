Imports Zalrovan.Mos.Mos2019.Core
''' <summary>
''' All 36 cells of A3:F8 on 売上集計 must match the answer's text.
''' </summary>
Public Class Verifier4_3_4
    Inherits AbstractSpreadsheetVerifier

    Private Const SheetName As String = "売上集計"

    Protected Overrides Function VerifyInner() As Boolean
        ' Column letters become numbers so the outer loop can step through columns A to F
        ' inclusive.
        Dim startCol As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("A")
        Dim endCol As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("F")

        For colIndex As Integer = startCol To endCol
            For rowIndex As Integer = 3 To 8
                ' The check stops at the first cell that differs, so later cells are never
                ' compared.
                If Not IsSameString(SheetName, rowIndex, colIndex) Then
                    Return False
                End If
            Next
        Next

        ' Reached only after all 6 columns × 6 rows have matched.
        Return True
    End Function
End Class
