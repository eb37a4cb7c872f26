Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_4

    Inherits AbstractSpreadsheetVerifier

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Takes the first chartsheet in each workbook, whatever its name.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheet As Chartsheet = WorkDocument.Document.WorkbookPart.ChartsheetParts.FirstOrDefault()?.Chartsheet
        Dim answerSheet As Chartsheet = AnswerDocument.Document.WorkbookPart.ChartsheetParts.FirstOrDefault().Chartsheet

        If workSheet Is Nothing Then Return False

        If Not IsSameHeaderFooterForChartSheet(workSheet, answerSheet) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Only the odd-page header and footer are compared, as exact text, and each must be present on
    ''' both sides or absent on both. Even-page and first-page entries are not read. The answer
    ''' chartsheet is expected to have a HeaderFooter element.
    ''' </summary>
    Protected Function IsSameHeaderFooterForChartSheet(workChartSheet As Chartsheet, answerChartSheet As Chartsheet) As Boolean
        ' workFooter and answerFooter hold the whole HeaderFooter element, header included.
        Dim workFooter As HeaderFooter = workChartSheet.Descendants(Of HeaderFooter)().FirstOrDefault()
        Dim answerFooter As HeaderFooter = answerChartSheet.Descendants(Of HeaderFooter)().FirstOrDefault()

        If workFooter Is Nothing Then Return False

        If answerFooter.OddHeader IsNot Nothing AndAlso workFooter.OddHeader Is Nothing Then
            Return False
        ElseIf answerFooter.OddHeader Is Nothing AndAlso workFooter.OddHeader IsNot Nothing Then
            Return False
        ElseIf (answerFooter.OddHeader IsNot Nothing AndAlso workFooter.OddHeader IsNot Nothing) Then
            If Not answerFooter.OddHeader.Text.Equals(workFooter.OddHeader.Text) Then Return False
        End If

        If answerFooter.OddFooter IsNot Nothing AndAlso workFooter.OddFooter Is Nothing Then
            Return False
        ElseIf answerFooter.OddFooter Is Nothing AndAlso workFooter.OddFooter IsNot Nothing Then
            Return False
        ElseIf (answerFooter.OddFooter IsNot Nothing AndAlso workFooter.OddFooter IsNot Nothing) Then
            If Not answerFooter.OddFooter.Text.Equals(workFooter.OddFooter.Text) Then Return False
        End If

        Return True
    End Function

End Class
