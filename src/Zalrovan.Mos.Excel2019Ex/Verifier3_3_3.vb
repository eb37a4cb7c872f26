' Checks the 料金表 sheet's protection element and then its protected cell ranges against the answer
' workbook. The check fails as soon as IsExistEither returns True for the two protection elements,
' and only then are the ranges compared by sheet name.
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_3_3
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "料金表"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' The answer index is used without its own negative check.
        Dim workSP As SheetProtection = Me.WorkDocument.GetSheetProtection(workSheetIndex)
        Dim answerSP As SheetProtection = Me.AnswerDocument.GetSheetProtection(answerSheetIndex)

        '存在チェック
        If IsExistEither(workSP, answerSP) Then Return False

        '保護されているセルの範囲を確認
        If Not Me.IsSameProtectedRanges(TargetSheetName) Then Return False

        ' Both the protection check and the range check passed.
        Return True

    End Function

End Class
