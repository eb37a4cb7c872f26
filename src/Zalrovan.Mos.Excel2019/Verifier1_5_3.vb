' Compares the print setup of one sheet in the work workbook against the answer workbook. The
' fit-to-page flag, paper size and fit-to-width value must match, and the work sheet must not be
' set to landscape. A missing work sheet, sheet properties or page setup on the work side fails
' the check.
Imports System.Linq
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_5_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "売上集計"

    Private Shared ReadOnly TargetMistakeSheetNames As New List(Of String)({
        "移動店舗売上集計",
        "5月の売上",
        "6月の売上"
    })

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the sheet was not found in the work workbook.
        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workSheetPrp = WorkDocument.GetWorkSheet(workSheetIndex).Elements(Of SheetProperties)().FirstOrDefault
        Dim answerSheetPrp = AnswerDocument.GetWorkSheet(answerSheetIndex).Elements(Of SheetProperties)().FirstOrDefault

        Dim workPgSetup = WorkDocument.GetPageSetup(workSheetIndex)
        Dim answerPgSetup = AnswerDocument.GetPageSetup(answerSheetIndex)

        If workSheetPrp Is Nothing OrElse workSheetPrp.PageSetupProperties Is Nothing Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workSheetPrp.PageSetupProperties.FitToPage, answerSheetPrp.PageSetupProperties.FitToPage) Then
            Return False
        End If

        If workPgSetup Is Nothing Then
            Return False
        End If

        ' An absent orientation attribute is accepted; only an explicit landscape setting fails.
        If workPgSetup.Orientation IsNot Nothing Then
            If workPgSetup.Orientation.Value.Equals(OrientationValues.Landscape) Then
                Return False
            End If
        End If

        ' Paper size and fit-to-width are compared by value with the answer's page setup.
        If Not IsSameVal_OpenXmlSimpleType(workPgSetup.PaperSize, answerPgSetup.PaperSize) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlSimpleType(workPgSetup.FitToWidth, answerPgSetup.FitToWidth) Then
            Return False
        End If


        Return True
    End Function
End Class
