' Checks the first pivot table on the target sheet against the answer's in steps: pivot fields,
' row items, location, and last the extension list. The extension list is checked only for
' presence on one side and not for content. The first failed step returns False.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' ステップ 2.3[セルを操作する]-6
''' </summary>
Public Class Verifier2_3_6
	Inherits AbstractSpreadsheetVerifier


	Private Const TargetSheetName As String = "年代別評価"


	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

		' Unlike some sibling checks, both workbooks must contain the sheet.
		If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

		Dim workPivotTableDefinition = WorkDocument.GetPivotTableDefinition(workSheetIndex, 0)
		Dim answerPivotTableDefinition = AnswerDocument.GetPivotTableDefinition(answerSheetIndex, 0)

		' Runs before any member is read, so the later steps receive definitions that passed this
		' presence check.
		If IsExistEither(workPivotTableDefinition, answerPivotTableDefinition) Then Return False

		''PivotFields
		'値にデータバーを設定
		If Not IsSamePivotTableDefinition_PivotFields(workPivotTableDefinition, answerPivotTableDefinition, True) Then Return False

		''RowItems
		If Not IsSamePivotTableDefinition_RowItems(workPivotTableDefinition, answerPivotTableDefinition) Then Return False

		''Location
		If Not IsSamePivotTableDefinition_Location(workPivotTableDefinition, answerPivotTableDefinition) Then Return False

		Dim workPivotTableDefinitionExtensionList = workPivotTableDefinition.PivotTableDefinitionExtensionList
		Dim answerPivotTableDefinitionExtensionList = answerPivotTableDefinition.PivotTableDefinitionExtensionList
		' Only presence of the extension list is compared here, through IsExistEither.
		If IsExistEither(workPivotTableDefinitionExtensionList, answerPivotTableDefinitionExtensionList) Then Return False

		Return True
	End Function

End Class
