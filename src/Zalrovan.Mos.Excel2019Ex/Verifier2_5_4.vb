' Checks workbook structure protection by comparing the workbookProtection element and its
' lockStructure value with the answer book. It then returns the shared status flag for this task.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパートレべル問題 2.5.4 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_5_4
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 検証を行います。
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        '保護のチェック
        Dim prot As DocumentFormat.OpenXml.Spreadsheet.WorkbookProtection = WorkDocument.GetWorkbookProtection()
        Dim ansProt As DocumentFormat.OpenXml.Spreadsheet.WorkbookProtection = AnswerDocument.GetWorkbookProtection()

        'タグの有無を取得
        If Me.IsExistEither(prot, ansProt) Then
            Return False
        End If

        'LockStructureのチェック
        If Me.IsSameVal_OpenXmlSimpleType(prot.LockStructure, ansProt.LockStructure, Nothing) = False Then
            Return False
        End If

        ' Once the XML matches, the outcome is whatever the shared ExcelEx2_5_4Result flag holds.
        Return Excel16Manager.Excel15Status.ExcelEx2_5_4Result

    End Function

End Class
