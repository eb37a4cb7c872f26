' Checks the conditional formatting on A6:I80 of the 注文一覧 sheet, and then that a macro named 割引対象
' exists in the workbook. In Practice mode, the macro names come from the work Office manager's
' last status. Otherwise, they come from the current RealTestContent's last status for this task's
' project row.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier3_4_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "注文一覧"
    Private Const TargetMacroName As String = "割引対象"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        If Not Me.IsSameConditionalFormatting(workSheetIndex, "A6:I80", answerSheetIndex, Nothing) Then Return False

        ' Mode picks where the macro list is read from; the conditional formatting check above
        ' applies in both modes.
        If Me.Mode = Mos2019.Core.TestMode.Practice Then
            ' 操作コンテンツ
            If Not Me.WorkOfficeManager.LastStatus.WorkBookMacroNames.Contains(TargetMacroName) Then Return False
        Else
            ' サインインコンテンツ
            Dim content As RealTestContent = CType(TestManager.Instance.CurrentTestContent, RealTestContent)
            ' The CType call throws if the stored content is of another type.
            Dim lastStatus As Excel16Manager.Excel15Status = content.LastStatuses(MyBase.TaskRow.ProjectRow)
            ' LastStatuses is indexed by the task's ProjectRow, so the status must have been
            ' recorded for that project beforehand.
            If Not lastStatus.WorkBookMacroNames.Contains(TargetMacroName) Then Return False
        End If

        Return True

    End Function

End Class
