' Compares the 外注先 sheet's protection settings, then its ranges that can be edited without a
' password, between the worker's and model answer workbooks, failing on the first difference.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_2_3
    Inherits AbstractSpreadsheetVerifier
    '作業対象シート
    Const TargetSheetName As String = "外注先"
    Protected Overrides Function VerifyInner() As Boolean
        '対象シートを取得する
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        'シート保護の条件を確認する
        '作業者及び模範解答のブックでシート保護が含まれている
        Dim workSheetProtection As SheetProtection = WorkDocument.GetSheetProtection(workSheetIndex)
        Dim answerSheetProtection As SheetProtection = AnswerDocument.GetSheetProtection(answerSheetIndex)
        Dim isSame As Boolean = IsSameSheetProtection(workSheetProtection, answerSheetProtection)
        If isSame = False Then Return False

        'パスワード不要で他のユーザーが範囲を編集できる条件を確認する
        isSame = IsSameProtectedRanges(TargetSheetName)
        If isSame = False Then Return False

        Return True
    End Function

End Class
