Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' ステップ 2.3[セルを操作する]-3
''' </summary>
Public Class Verifier2_3_3
	Inherits AbstractSpreadsheetVerifier


	Private Const TargetSheetName As String = "アンケートデータ"


	Protected Overrides Function VerifyInner() As Boolean

		' F1:J1048576 runs from row 1 to the last row of a sheet, so the rule has to cover
		' whole columns F to J.
		If Not IsSameDataValidation(TargetSheetName, "F1:J1048576") Then Return False

		Return True
	End Function

	''' <summary>
	''' Compares the data validation at one address on the named sheet in both workbooks. Both
	''' missing counts as a match, and only one missing fails.
	''' </summary>
	Protected Function IsSameDataValidation(ByVal sheetName As String, ByVal address As String) As Boolean

		Dim workSheetIndex = WorkDocument.GetSheetIndex(sheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(sheetName)

		If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then Return False

		Dim workDV = WorkDocument.GetDataValidation(workSheetIndex, address)
		Dim answerDV = AnswerDocument.GetDataValidation(answerSheetIndex, address)

		'存在チェック
		If workDV Is Nothing AndAlso answerDV Is Nothing Then
			'対象地点にデータ規則が指定されていないことが本来の期待値である場合、両者NOTHINGのときに
			'正解と判断して抜ける。
			'※例：失敗例の作成時に「気温」の項目の設定をすべてOFFにするよう指示される場合など
			Return True
		ElseIf workDV Is Nothing AndAlso answerDV IsNot Nothing Then
			Return False
		ElseIf workDV IsNot Nothing AndAlso answerDV Is Nothing Then
			Return False
		End If

		'判定☆	入力値を無視する
		If Not IsSameVal_OpenXmlSimpleType(workDV.AllowBlank, answerDV.AllowBlank, Nothing) Then Return False


		'判断☆	エラーメッセージ
		Dim workErrorString = If(workDV.Error Is Nothing, "", workDV.Error.Value).Replace("_x000a_", "")
		' _x000a_ is the escaped line feed in the stored message. It is removed on both sides,
		' so line breaks in the error message do not change the result. A rule with no error
		' message counts as one with an empty message.
		Dim answerErrorString = If(answerDV.Error Is Nothing, "", answerDV.Error.Value).Replace("_x000a_", "")
		' String.Equals here is ordinal and case-sensitive.
		If Not workErrorString.Equals(answerErrorString) Then
			Return False
		End If

		'判断☆	スタイル
		If Not IsSameVal_OpenXmlSimpleType(workDV.ErrorStyle, answerDV.ErrorStyle, Nothing) Then Return False

		'判断☆	タイトル
		If Not IsSameVal_OpenXmlSimpleType(workDV.ErrorTitle, answerDV.ErrorTitle, Nothing) Then Return False

		'判断☆ 「日本語入力」
		If Not IsSameVal_OpenXmlSimpleType(workDV.ImeMode, answerDV.ImeMode, Nothing) Then Return False

		'判断☆ 抽出条件	「次の間の整数」 学習指導ＰＤＦ的には「日付」となっているが、Ｏｘｍｌ的には「次の間の」を指す、が正解なので
		If Not IsSameVal_OpenXmlSimpleType(workDV.Operator, answerDV.Operator, Nothing) Then Return False

		'判断☆	メッセージ
		If Not IsSameVal_OpenXmlSimpleType(workDV.Prompt, answerDV.Prompt, Nothing) Then Return False

		'判断☆	メッセージタイトル
		If Not IsSameVal_OpenXmlSimpleType(workDV.PromptTitle, answerDV.PromptTitle, Nothing) Then Return False

		'判断☆	ドロップダウン内のデータを非表示
		If Not IsSameVal_OpenXmlSimpleType(workDV.ShowDropDown, answerDV.ShowDropDown, Nothing) Then Return False

		'判断☆	無効なデータが入力された場合
		If Not IsSameVal_OpenXmlSimpleType(workDV.ShowErrorMessage, answerDV.ShowErrorMessage, Nothing) Then Return False

		'判断☆	入力時にメッセージを表示する
		If Not IsSameVal_OpenXmlSimpleType(workDV.ShowInputMessage, answerDV.ShowInputMessage, Nothing) Then Return False


		'判断☆	条件
		If Not IsSameVal_OpenXmlSimpleType(workDV.Type, answerDV.Type, Nothing) Then Return False


		'抽出条件

		If Not IsSameVal_OpenXmlLeafElement(workDV.Formula1, answerDV.Formula1) Then Return False
		' Formula1 and Formula2 hold the rule's values. For a between rule they are the lower
		' and upper limit, and both must match.
		If Not IsSameVal_OpenXmlLeafElement(workDV.Formula2, answerDV.Formula2) Then Return False

		Return True
	End Function

End Class
