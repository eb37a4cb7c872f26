' Compares the page orientation and then the paper size of the "請求書" sheet between the work and
' answer documents, returning False at the first difference. No sheet-missing test is made before
' the comparisons.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_5_2
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "請求書"

    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        '印刷の向き
        If Not (IsSamePageOrientation(workSheetIndex, answerSheetIndex)) Then
            Return False
        End If
        '用紙サイズ
        If Not (IsSamePaperSize(workSheetIndex, answerSheetIndex)) Then
            Return False
        End If

        Return True
    End Function
End Class
