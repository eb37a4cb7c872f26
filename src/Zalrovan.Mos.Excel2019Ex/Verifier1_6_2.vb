' Passes the comments on cells E3 and F3 of the July record sheet to IsSameComment; either failing
' fails the task.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier1_6_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "営業記録（7月）"
	Protected Overrides Function VerifyInner() As Boolean
		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		' Both workbooks must contain the sheet, or -1 fails the check.
		If workSheetIndex = -1 OrElse answerIndex = -1 Then
			Return False
		End If

		If Not IsSameComment(workSheetIndex, 3, "E") Then
			Return False
		End If
		If Not IsSameComment(workSheetIndex, 3, "F") Then
			Return False
		End If

		Return True

	End Function

End Class
