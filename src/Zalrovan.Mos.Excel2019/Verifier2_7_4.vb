' Compares the 優勝回数 sheet of the work document with the same-named sheet of the answer document.
' VerifyInner requires the string values of columns A and B in rows 3 to 10 to match, and it also
' requires that no table named テーブル1 is found on the work sheet. VerifyInnerMistake only compares
' the fill of A9 and B9. Both methods look up each sheet's index by name and pass the two indexes
' to comparison helpers from the base class.
Imports Zalrovan.Mos.Mos2019.Core

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 2.7.4「優勝回数」シートが作成されていること
''' </summary>
Public Class Verifier2_7_4
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    '''<summary>シート名</summary>
    Private Const TargetSheetName As String = "優勝回数"

    '''<summary>テーブル名</summary>
    Private Const TargetTableName As String = "テーブル1"

    '''<summary>完成ファイルのチェック対象列</summary>
    Private Shared _checkColumnList As List(Of String)
#End Region

#Region "プロパティ"

    '''<summary>
    '''チェックするセルの位置情報
    '''</summary>
    Private Shared ReadOnly Property CheckColumnList() As List(Of String)
        Get
            ' The list is built on first access and kept in a shared field, so every instance
            ' reuses one list. Column A comes before B, and that order decides which column is
            ' compared first.
            If _checkColumnList Is Nothing Then
                _checkColumnList = New List(Of String)
                _checkColumnList.Add("A")
                _checkColumnList.Add("B")

            End If
            Return _checkColumnList
        End Get
    End Property

#End Region


#Region "内部処理"
    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 2.7.4「優勝回数」シートが作成されていること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        'シートの存在チェック
        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)


        'データの確定チェック
        For Each columnName In CheckColumnList
            ' Rows 3 to 10 are inclusive, which is 8 rows for each of the 2 columns, or 16 string
            ' comparisons. The first mismatch ends the whole check with False.
            For rowIndex = 3 To 10
                If Not IsSameString(workTargetSheetIndex, answerTargetSheetIndex, rowIndex, columnName, AbstractSpreadsheetVerifier.SheetIndexType.RealSheetIndex) Then
                    Return False
                End If
            Next
        Next

        'テーブルのチェック
        Dim workTable As DocumentFormat.OpenXml.Spreadsheet.Table = WorkDocument.GetTable(workTargetSheetIndex, TargetTableName)
        ' The test is inverted. If the work sheet has a table named テーブル1, the check fails, so it
        ' passes only when the matching data is there and that table is absent.
        If workTable IsNot Nothing Then
            Return False
        End If

        ' This is reached only after all 16 cells match and the named table is absent.
        Return True
    End Function

    '---------------------------------------------------------------------
    '   内部処理関数 Mistake
    '   clear_4
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 2.7.4「優勝回数」シートが作成されていること (clear_4)
    ''' </summary>
    ''' <remarks>OK</remarks>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        '帳票インデックス
        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Only row 9 is examined. Column letters are turned into column numbers because the fill
        ' helper takes the work index, then the row, then the column number, then the answer
        ' index.
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        'データクリアチェック （9行目）
        'Aセル
        If Not IsSameCellFill(workTargetSheetIndex, 9, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerTargetSheetIndex) Then Return False

        'Bセル
        If Not IsSameCellFill(workTargetSheetIndex, 9, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerTargetSheetIndex) Then Return False

        ' This is reached only when both A9 and B9 have the same fill as the answer sheet.
        Return True

    End Function

#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
