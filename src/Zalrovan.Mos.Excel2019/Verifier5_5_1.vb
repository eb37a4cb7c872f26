' Checks rows 2 to 14 of the target sheet: each row must exist in both workbooks or in neither.
' Rows present in both must have the same height and style index as the answer's.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

Public Class Verifier5_5_1

    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "来客数集計"

    Public Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        For rowIndex As Integer = 2 To 14
            Dim workRow As Row = WorkDocument.GetRow(workSheetIndex, rowIndex)
            Dim answerRow As Row = AnswerDocument.GetRow(answerSheetIndex, rowIndex)
            ' Xor is true when exactly one of the two rows is missing, which fails.
            If (workRow Is Nothing) Xor (answerRow Is Nothing) Then
                Return False
            ElseIf workRow Is Nothing AndAlso answerRow Is Nothing Then
                'Nothing to do
            Else
                If Not IsSameVal_OpenXmlSimpleType(workRow.Height, answerRow.Height, Nothing) Then Return False
                If Not IsSameVal_OpenXmlSimpleType(workRow.StyleIndex, answerRow.StyleIndex, Nothing) Then Return False
            End If
        Next

        Return True
    End Function

End Class
