' Checks the formula in B3 of the "緑町注文数" sheet, accepting either counting form in
' ExpectedFormulaList along with the answer document.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_6_1
    Inherits AbstractSpreadsheetVerifier
    Private Const TargetSheetName = "緑町注文数"

    ''' <summary>
    ''' Both entries count the table column 会員番号 through a structured reference: COUNT counts
    ''' numbers and COUNTA counts non-empty cells. The list is built once and shared by all
    ''' instances, even though the property that reads it is an instance member.
    ''' </summary>
    Private Shared _expectedFormulaList As List(Of String)

    ''' <summary>
    ''' 検証に使う正しい数式を作成します
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaList As List(Of String)

        Get
            If _expectedFormulaList Is Nothing Then
                _expectedFormulaList = New List(Of String)
                _expectedFormulaList.Add("COUNT(緑町注文数[会員番号])")
                _expectedFormulaList.Add("COUNTA(緑町注文数[会員番号])")
            End If
            Return _expectedFormulaList
        End Get
    End Property


    ''' <summary>
    ''' 検証を行います
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim sheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)
        'B3セルの数式（COUNT/COUNTA）
        If Not (IsSameFormulaA1(sheetIndex, 3, "B", answerSheetIndex, ExpectedFormulaList)) Then
            Return False
        End If

        Return True

    End Function

End Class
