' Checks the header and footer of the workbook's first chart sheet. The odd-page header text and
' the odd-page footer text must each match the answer's, or be absent in both.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_4

    Inherits AbstractSpreadsheetVerifier

    Public Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        ' The first chart sheet part is taken whatever its name. A workbook without a chart sheet
        ' fails.
        Dim workSheet As Chartsheet = WorkDocument.Document.WorkbookPart.ChartsheetParts.FirstOrDefault()?.Chartsheet
        Dim answerSheet As Chartsheet = AnswerDocument.Document.WorkbookPart.ChartsheetParts.FirstOrDefault().Chartsheet

        If workSheet Is Nothing Then Return False

        If Not IsSameHeaderFooterForChartSheet(workSheet, answerSheet) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Header and footer are handled the same way: present in only one workbook fails, present in
    ''' both compares text, and absent in both passes.
    ''' </summary>
    Protected Function IsSameHeaderFooterForChartSheet(workChartSheet As Chartsheet, answerChartSheet As Chartsheet) As Boolean
        ' workHeaderFooter and answerHeaderFooter hold the whole HeaderFooter element, header included.
        Dim workHeaderFooter As HeaderFooter = workChartSheet.Descendants(Of HeaderFooter)().FirstOrDefault()
        Dim answerHeaderFooter As HeaderFooter = answerChartSheet.Descendants(Of HeaderFooter)().FirstOrDefault()

        If workHeaderFooter Is Nothing Then Return False

        If answerHeaderFooter.OddHeader IsNot Nothing AndAlso workHeaderFooter.OddHeader Is Nothing Then
            Return False
        ElseIf answerHeaderFooter.OddHeader Is Nothing AndAlso workHeaderFooter.OddHeader IsNot Nothing Then
            Return False
        ElseIf (answerHeaderFooter.OddHeader IsNot Nothing AndAlso workHeaderFooter.OddHeader IsNot Nothing) Then
            ' The text includes the formatting codes such as &C, so these must match exactly as
            ' well.
            If Not answerHeaderFooter.OddHeader.Text.Equals(workHeaderFooter.OddHeader.Text) Then Return False
        End If

        If answerHeaderFooter.OddFooter IsNot Nothing AndAlso workHeaderFooter.OddFooter Is Nothing Then
            Return False
        ElseIf answerHeaderFooter.OddFooter Is Nothing AndAlso workHeaderFooter.OddFooter IsNot Nothing Then
            Return False
        ElseIf (answerHeaderFooter.OddFooter IsNot Nothing AndAlso workHeaderFooter.OddFooter IsNot Nothing) Then
            If Not answerHeaderFooter.OddFooter.Text.Equals(workHeaderFooter.OddFooter.Text) Then Return False
        End If

        Return True
    End Function

End Class
