' Checks that cells C7 to C9 on the 実績_目標 sheet match in both formula and string value, returning
' False at the first mismatch. It overrides VerifyInner of AbstractSpreadsheetVerifier.
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Collections.Generic

' 問題5.3.3
Public Class Verifier5_3_3
    Inherits AbstractSpreadsheetVerifier

    ' 操作対象のシート名
    Private Const TargetSheetName As String = "実績_目標"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIdx As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim columnNumber As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("C")
        For rowNumber As Integer = 7 To 9
            ' The typed Nothing selects the IsSameFormulaA1 overload that takes a List(Of String).
            ' A bare Nothing would also convert to Integer, the type of the sheet-index argument
            ' used in other verifiers.
            If Not IsSameFormulaA1(workSheetIdx, rowNumber, columnNumber, CType(Nothing, List(Of String))) Then
                Return False
            End If
            If Not IsSameString(TargetSheetName, rowNumber, columnNumber) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
