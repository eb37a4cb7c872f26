' Checks that each cell F4 to F23 of the named sheet holds a formula that joins columns B and D
' with a fixed domain string, accepting several equivalent functions. A shared list of templates
' with a {0} row placeholder is expanded for each row into concrete formulas. These are passed to
' the base-class formula comparison, and the first row that does not match fails the check.
' Afterwards F24 is compared against the answer without an accepted list, which catches entries
' past the range.
Imports System
Imports System.Collections.Generic
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [研修受講者]のF4:F23 セル範囲に
''' 　=CONCAT(B4,D4,"@training.example")を入力することをチェックする
''' </summary>
Public Class Verifier5_3_2
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' シート
    ''' </summary>
    Private Const TargetSheetName As String = "研修受講者"
    ''' <summary>
    ''' 判定用の置き換え文字
    ''' </summary>
    Private Const TargetMailDomain As String = """@training.example"""

    ''' <summary>
    ''' 正解の数式リスト(ひな型）
    ''' </summary>
    Private Shared _expectedFormulaBaseList As List(Of String)
    ''' <summary>
    ''' 正解の数式リスト(ひな型）の取得
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' TargetMailDomain already includes its surrounding quotes, so for row 4 this
                ' yields CONCAT(B4,D4,"@training.example").
                _expectedFormulaBaseList.Add("CONCAT(B{0},D{0}," & TargetMailDomain & ")")
                _expectedFormulaBaseList.Add("CONCATENATE(B{0},D{0}," & TargetMailDomain & ")")
                _expectedFormulaBaseList.Add("_xlfn.CONCATENATE(B{0},D{0}," & TargetMailDomain & ")")
                ' These are TEXTJOIN variants with an empty delimiter, where the ignore-empty
                ' argument is either True or omitted.
                _expectedFormulaBaseList.Add("TEXTJOIN(""""" & ",True,B{0},D{0}," & TargetMailDomain & ")")
                _expectedFormulaBaseList.Add("TEXTJOIN(""""" & ",,B{0},D{0}," & TargetMailDomain & ")")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Both indexes are tested because both feed every per-row comparison below.
        If workSheetIndex = -1 OrElse answerSheetIndex = -1 Then
            Return False
        End If

        For rowCounter As Integer = 4 To 23 Step 1
            Dim expectedFormulaList As New List(Of String)
            For Each expectedFormula In ExpectedFormulaBaseList
                expectedFormulaList.Add(String.Format(expectedFormula, rowCounter))
            Next

            If Not IsSameFormulaA1(workSheetIndex, rowCounter, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex, expectedFormulaList) Then
                Return False
            End If
            expectedFormulaList.Clear()
        Next

        '余分なセルに入力されていないかを確認する
        If Not IsSameFormulaA1(workSheetIndex, 24, SpreadsheetDocument.GetColumnNumberFromLetter("F"), answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function
End Class
