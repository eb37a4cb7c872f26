' Compares the first pivot table definition on the target sheet with the answer's through
' IsSamePivotTableDefinition; a learner workbook without the sheet fails at once.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' ステップ 2.3[セルを操作する]-5
''' </summary>
Public Class Verifier2_3_5
	Inherits AbstractSpreadsheetVerifier


	Private Const TargetSheetName As String = "店舗評価詳細"


	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

		If workSheetIndex < 0 Then
			Return False
		End If

		' Index 0 takes the first pivot table on each sheet.
		Dim workPivotTableDefinition = WorkDocument.GetPivotTableDefinition(workSheetIndex, 0)
		Dim answerPivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerSheetIndex, 0)

		If Not IsSamePivotTableDefinition(workPivotTableDefinition, answerPivotTableDefinition) Then Return False


		Return True
	End Function

End Class
