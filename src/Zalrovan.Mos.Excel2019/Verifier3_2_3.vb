Imports Zalrovan.Mos.Mos2019.Core

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 3.2.3 「年代別」シートの 2007～2012 年(B2:B7 範囲)の「売上」の書式が、他の年と同一の表示形式になっていること
''' </summary>
Public Class Verifier3_2_3
    Inherits AbstractSpreadsheetVerifier

    '---------------------------------------------------------------------
    '   定数定義
    '---------------------------------------------------------------------
#Region "定数定義"
    ''' <summary>処理対象のシート名</summary>
    Private Const TargetSheetName As String = "年代別"

    ''' <summary>比較する書式の定義</summary>
    Private Shared _expectedNumberFormats As List(Of String)
#End Region

    '---------------------------------------------------------------------
    '   プロパティ
    '---------------------------------------------------------------------
#Region "プロパティ"
    ''' <summary>
    ''' 表示形式の定義を取得します。 
    ''' </summary>
    Private ReadOnly Property ExpectedNumberFormats As List(Of String)
        Get
            ' Built once and shared. A cell passes if its number format is any of these yen
            ' formats with thousands separators. They differ only in how negatives are shown: red,
            ' in brackets, or with a minus sign.
            If _expectedNumberFormats Is Nothing Then
                ' The list is filled once and kept in a Shared field, so every instance and both
                ' verify methods use this same list.
                _expectedNumberFormats = New List(Of String)
                ' Positive part: yen sign, thousands separator, and _) which pads with the width
                ' of a closing bracket so positives line up with bracketed negatives; negatives
                ' are red and in brackets.
                _expectedNumberFormats.Add("""¥""#,##0_);[Red]\(""¥""#,##0\)")
                ' Same layout as the previous pattern, but bracketed negatives are not coloured.
                _expectedNumberFormats.Add("""¥""#,##0_);\(""¥""#,##0\)")
                ' No padding here; negatives keep the yen sign and are shown in red without a
                ' minus sign.
                _expectedNumberFormats.Add("""¥""#,##0;[Red]""¥""#,##0")
                ' Negatives show a minus sign after the yen sign, written as \- so it is printed
                ' literally, with no colour.
                _expectedNumberFormats.Add("""¥""#,##0;""¥""\-#,##0")
                _expectedNumberFormats.Add("""¥""#,##0_);[Red]\(""¥""#,##0\)")
                ' Combines red text with the yen-then-minus layout of the earlier pattern.
                _expectedNumberFormats.Add("""¥""#,##0;[Red]""¥""\-#,##0")
            End If
            Return _expectedNumberFormats
        End Get
    End Property
#End Region

#Region "内部処理"
    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 3.2.3 「年代別」シートの 2007～2012 年(B2:B7 範囲)の「売上」の書式が、他の年と同一の表示形式になっていること 
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        'シートの存在チェック
        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workTargetSheetIndex < 0 Then Return False

        ' Column B is turned into its column number once here and reused for every row in the
        ' loop.
        Dim ColumnIndex As Integer = SpreadsheetDocument.GetColumnNumberFromLetter("B")
        If workTargetSheetIndex = -1 OrElse answerTargetSheetIndex = -1 Then Return False

        ' Only rows 2 to 6 of column B are checked.
        For rowIndex = 2 To 6
            ' Cells are checked row by row, B2 then B3 and so on; the first cell that
            ' IsSameCellStyle rejects returns False at once, so later rows are not examined.
            If Not IsSameCellStyle(workTargetSheetIndex, rowIndex, ColumnIndex, answerTargetSheetIndex, ExpectedNumberFormats, False) Then Return False
        Next

        Return True
    End Function
    '---------------------------------------------------------------------
    '   内部処理関数 Mistake
    '---------------------------------------------------------------------
    ''' <summary>
    '''  3.2.3 「年代別」シートの 2007～2012 年(B2:B7 範囲)の「売上」の書式が、他の年と同一の表示形式になっていること (排除課題)
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        'シートの存在チェック
        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Only the work sheet is checked for absence here; the answer index is passed on as found.
        If workTargetSheetIndex < 0 Then Return False

        '排除課題がチェック対象の場合
        If Not IsSameCellStyle(workTargetSheetIndex, 1, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerTargetSheetIndex, ExpectedNumberFormats, False) Then Return False
        ' The mistake check applies the same format list to cells around the range: B1 above it,
        ' A2 and C2 beside its first row, and B7.
        If Not IsSameCellStyle(workTargetSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("A"), answerTargetSheetIndex, ExpectedNumberFormats, False) Then Return False
        If Not IsSameCellStyle(workTargetSheetIndex, 2, SpreadsheetDocument.GetColumnNumberFromLetter("C"), answerTargetSheetIndex, ExpectedNumberFormats, False) Then Return False
        If Not IsSameCellStyle(workTargetSheetIndex, 7, SpreadsheetDocument.GetColumnNumberFromLetter("B"), answerTargetSheetIndex, ExpectedNumberFormats, False) Then Return False
        ' True only if all four surrounding cells passed.
        Return True
    End Function
#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
