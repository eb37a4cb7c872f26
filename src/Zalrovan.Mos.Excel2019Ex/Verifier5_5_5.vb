Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' Passes only when the work workbook's recalculate-on-save flag and its calculation mode each
''' equal the answer workbook's, comparing the save flag first and returning False at the first
''' mismatch.
''' </summary>
Public Class Verifier5_5_5
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' Compares two workbook calculation settings with the answer: recalculation on save and
    ''' calculation mode.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workCalculationProperties As DocumentFormat.OpenXml.Spreadsheet.CalculationProperties = WorkDocument.GetCalculationProperties()
        Dim answerCalculationProperties As DocumentFormat.OpenXml.Spreadsheet.CalculationProperties = AnswerDocument.GetCalculationProperties()

        ' 1. ブックを保存する場合に、再計算を行う
        If Not IsSameVal_OpenXmlSimpleType(workCalculationProperties.CalculationOnSave, answerCalculationProperties.CalculationOnSave) Then
            Return False
        End If

        ' 2. 数式を含むセルが変更されるとき、再計算を実行する
        If Not IsSameVal_OpenXmlSimpleType(workCalculationProperties.CalculationMode, answerCalculationProperties.CalculationMode) Then
            Return False
        End If

        ' Reached only when both calculation settings matched the answer workbook.
        Return True
    End Function
End Class
