' Checks cell G1 on the 料金計算 sheet in two steps. It must have a number format from an accepted
' date-and-time list, and its formula must be NOW(). Both lists are built lazily on first property
' access and stored in Shared fields, so every instance of this class reuses the same lists. The
' format check runs first, and the formula is compared only if it passes.
Imports System.Collections.Generic

Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' 料金計算シートの設定を確認します.
''' </summary>
Public Class Verifier3_3_1
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' チェック対象のシート名
    ''' </summary>
    Private Const TargetSheetName As String = "料金計算"

    ''' <summary>
    ''' G1の表示形式は編集モードによって異なるため複数指定する.
    ''' </summary>
    Private Shared _expectedNumberFormats As List(Of String)
    ''' <summary>
    ''' G1の表示形式は編集モードによって異なるため複数指定する.
    ''' </summary>
    Private ReadOnly Property ExpectedNumberFormats As List(Of String)
        Get
            ' Filled only once, on first access. The four entries are the same pattern with and
            ' without the [$-409] locale prefix and with and without the ";@" text section.
            If _expectedNumberFormats Is Nothing Then
                _expectedNumberFormats = New List(Of String)
                _expectedNumberFormats.Add("[$-409]yyyy/m/d\ h:mm\ AM/PM;@")
                _expectedNumberFormats.Add("[$-409]yyyy/m/d\ h:mm\ AM/PM")
                _expectedNumberFormats.Add("yyyy/m/d\ h:mm\ AM/PM;@")
                _expectedNumberFormats.Add("yyyy/m/d\ h:mm\ AM/PM")
            End If
            Return _expectedNumberFormats
        End Get
    End Property

    ''' <summary>
    ''' 以下の計算式となる.
    ''' </summary>
    ' =NOW()
    Private Shared _expectedFormulaBaseList As List(Of String)

    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' Only one accepted formula; the leading "=" is not part of the stored text.
                _expectedFormulaBaseList.Add("NOW()")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = Me.WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = Me.AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then Return False

        ' Row 1 with column G makes the target cell G1.
        Const targetRow As Integer = 1
        Dim targetColumn As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("G")

        'G1の表示形式の確認(値が日付+時間のシリアル値であるのかを確認する).
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 OrElse Not Me.IsSameCellStyle(workSheetIndex, targetRow, targetColumn, answerSheetIndex, Me.ExpectedNumberFormats, False) Then
            ' The -1 tests add a check that the answer sheet exists. The work index is already
            ' guarded above. The style comparison receives the accepted formats and False as its
            ' last argument.
            Return False
        End If

        '数式の確認.
        If Not Me.IsSameFormulaA1(workSheetIndex, targetRow, targetColumn, answerSheetIndex, Me.ExpectedFormulaBaseList) Then
            ' Runs only after the number format check has passed.
            Return False
        End If

        Return True
    End Function
End Class
