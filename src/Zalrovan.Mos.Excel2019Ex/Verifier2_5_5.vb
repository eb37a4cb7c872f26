' Checks calculation settings by comparing two calcPr attributes with the answer book:
' recalculation before saving first, then the calculation mode. Either mismatch returns False.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパートレべル問題 2.5.5 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_5_5
    Inherits AbstractSpreadsheetVerifier

#Region "Const"

#End Region

    ''' <summary>
    ''' 検証を行います。
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        '計算方法のチェック
        Dim calcProp As DocumentFormat.OpenXml.Spreadsheet.CalculationProperties = WorkDocument.GetCalculationProperties()
        Dim ansCalcProp As DocumentFormat.OpenXml.Spreadsheet.CalculationProperties = AnswerDocument.GetCalculationProperties()

        'ブックを保存する前に再計算
        If Me.IsSameVal_OpenXmlSimpleType(calcProp.CalculationOnSave, ansCalcProp.CalculationOnSave, Nothing) = False Then
            Return False
        End If

        '計算方法
        If Me.IsSameVal_OpenXmlSimpleType(calcProp.CalculationMode, ansCalcProp.CalculationMode, Nothing) = False Then
            ' CalculationMode tells automatic, manual and automatic-except-tables apart, and it
            ' must equal the answer's value.
            Return False
        End If

        Return True
    End Function

End Class
