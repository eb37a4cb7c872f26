' Compares the name of the first pivot table on the per-person summary sheet with the answer
' workbook's.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier2_1_2
	Inherits AbstractSpreadsheetVerifier

	Private Const TargetSheetName As String = "担当者別集計"

	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
		Dim answerPivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerIndex, 0)
		Dim targetPivotTableDefinition = WorkDocument.GetPivotTableDefinition(workSheetIndex, 0)

		' When IsExistEither reports True, the check fails before either definition's Name is
		' read.
		If IsExistEither(answerPivotTableDefinition, targetPivotTableDefinition) Then
			Return False
		End If

		' Only the pivot table's Name is compared; Nothing is passed as the third argument.
		If Not IsSameVal_OpenXmlSimpleType(targetPivotTableDefinition.Name, answerPivotTableDefinition.Name, Nothing) Then
			Return False
		End If

		Return True

	End Function

End Class
