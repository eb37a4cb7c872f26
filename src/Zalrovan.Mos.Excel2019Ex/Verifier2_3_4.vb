' Checks the chart on the target sheet in two stages. First it compares the radar chart data of
' the first chart, then every value axis in the first plot area, pairing learner and answer axes
' by position. IsSameValueAxis compares the delete flag, the position, the major and minor tick
' marks, the tick label position, and the scaling orientation and min/max bounds of each pair. Any
' mismatch ends the check with False.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' ステップ 2.3[セルを操作する]-4
''' </summary>
Public Class Verifier2_3_4
	Inherits AbstractSpreadsheetVerifier


	Private Const TargetSheetName As String = "店舗評価"


	Protected Overrides Function VerifyInner() As Boolean

		Dim workSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
		Dim answerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

		' Only the first chart on each sheet is compared; a learner sheet with no chart fails on
		' the next line.
		Dim workChart = WorkDocument.GetCharts(workSheetIndex).FirstOrDefault()
		Dim answerChart = AnswerDocument.GetCharts(answerSheetIndex).FirstOrDefault()
		If workChart Is Nothing Then Return False

		'データが正しいか
		Dim workRadarChart = workChart.PlotArea.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChart)()
		Dim answerRadarChart = answerChart.PlotArea.GetFirstChild(Of DocumentFormat.OpenXml.Drawing.Charts.RadarChart)()
		' The radar chart data is compared before the axes, so a data mismatch fails without the
		' axes being read.
		If Not IsSameRadarChart(workRadarChart, answerRadarChart) Then Return False



		'2019版
		'縦軸の値を変更する
		'主目盛を外向き、軸ラベルを下に設定

		Dim workPlotArea = WorkDocument.GetPlotAreas(workSheetIndex).FirstOrDefault
		' The first plot area of each sheet is used, and both sides must have one.
		Dim answerPlotArea = AnswerDocument.GetPlotAreas(answerSheetIndex).FirstOrDefault

		If workPlotArea Is Nothing OrElse answerPlotArea Is Nothing Then
			Return False
		End If

		'縦軸	※重複して軸がある場合を考慮
		Dim workVAxisList = workPlotArea.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.ValueAxis)().ToList
		' Elements takes only direct children of the plot area, so every value axis placed
		' directly in it is collected, including a duplicated axis.
		Dim answerVAxisList = answerPlotArea.Elements(Of DocumentFormat.OpenXml.Drawing.Charts.ValueAxis)().ToList


		' Axes are paired by index, so both plot areas need the same number of value axes.
		If Not workVAxisList.Count = answerVAxisList.Count Then Return False

		For workVAxisIndex As Integer = 0 To workVAxisList.Count - 1
			Dim workAxis = workVAxisList(workVAxisIndex)
			Dim answerAxis = answerVAxisList(workVAxisIndex)

			If Not IsSameValueAxis(workAxis, answerAxis) Then Return False
		Next

		Return True
	End Function

	''' <summary>
	''' 値軸が合致するか
	''' </summary>
	''' <param name="work">作業者側の値軸</param>
	''' <param name="answer">解答側の値軸</param>
	''' <returns></returns>
	Private Function IsSameValueAxis(ByVal work As DocumentFormat.OpenXml.Drawing.Charts.ValueAxis,
								ByVal answer As DocumentFormat.OpenXml.Drawing.Charts.ValueAxis) As Boolean

		' Two absent axes count as a match; otherwise IsExistEither decides a failure before any
		' member of either axis is read.
		If work Is Nothing AndAlso answer Is Nothing Then
			Return True
		ElseIf IsExistEither(work, answer) Then
			Return False
		End If

		'軸の削除
		If Not IsSameVal_OpenXmlLeafElement(work.Delete, answer.Delete) Then
			Return False
		End If

		'軸の位置
		If Not IsSameVal_OpenXmlLeafElement(work.AxisPosition, answer.AxisPosition) Then
			Return False
		End If

		'主目盛
		If Not IsSameVal_OpenXmlLeafElement(work.MajorTickMark, answer.MajorTickMark) Then
			Return False
		End If

		'補助目盛
		If Not IsSameVal_OpenXmlLeafElement(work.MinorTickMark, answer.MinorTickMark) Then
			Return False
		End If

		'軸ラベル
		If Not IsSameVal_OpenXmlLeafElement(work.TickLabelPosition, answer.TickLabelPosition) Then
			Return False
		End If

		'Scaling
		If IsExistEither(work.Scaling, answer.Scaling) Then
			Return False
		End If

		'１つずつの要素についてチェック
		'	向き
		If Not IsSameVal_OpenXmlLeafElement(work.Scaling.Orientation, answer.Scaling.Orientation) Then
			Return False
		End If

		'範囲
		If Not IsSameVal_OpenXmlLeafElement(work.Scaling.MinAxisValue, answer.Scaling.MinAxisValue) Then
			Return False
		End If
		'範囲
		If Not IsSameVal_OpenXmlLeafElement(work.Scaling.MaxAxisValue, answer.Scaling.MaxAxisValue) Then
			Return False
		End If

		Return True
	End Function
End Class
