' Checks the cell formatting of the 物件分析 sheet against the answer. A local IsSameCellFormat runs
' several base-class comparisons in a fixed order and stops at the first difference. VerifyInner
' checks A3, A6 and B10 to B15, requires the work sheet to have the merged range H23:I23, and then
' checks the format of H23. VerifyInnerMistake checks cells around those areas: A3, A6, B9, B16
' and J23.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 3.1.6「物件分析」シートにスタイルがコピーされていること
''' </summary>
Public Class Verifier3_1_6
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    ''' <summary>処理対象のシート名</summary>
    Private Const TargetSheetName As String = "物件分析"

    ''' <summary>結合を判定するセル</summary>
    Private Const TargetMergeCell As String = "H23:I23"

    Private Const RealWorkSheetindex As Integer = 0
#End Region


    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
#Region "内部処理"
    ''' <summary>
    ''' 3.1.6「物件分析」シートにスタイルがコピーされていること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' Neither index is tested for a missing sheet here. Both go straight to the format
        ' comparisons.
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        'A列の書式チェック
        If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then Return False
        ' Only A3 and A6 are checked in column A; the rows between them are not compared.
        If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then Return False

        'B列の書式チェック
        For rowIndex As Integer = 10 To 15
            ' Rows 10 to 15 are inclusive, so six cells in column B are checked.
            If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, rowIndex, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then Return False
        Next

        'H23の結合状態をチェック
        Dim workMergeCell As MergeCell = WorkDocument.GetMergeCell(workTargetSheetIndex, TargetMergeCell)
        ' The merge is looked up by the exact range text H23:I23 in the work document only. The
        ' answer document's merges are not read.
        If workMergeCell Is Nothing Then Return False

        'H23:I23セルの書式チェック
        If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, 23, SpreadsheetDocument.GetColumnNumberFromLetter("H")) Then Return False

        ' This is reached when every listed cell matches and H23:I23 is merged.
        Return True
    End Function

    '---------------------------------------------------------------------
    '   内部処理関数INNERMISTAKE
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 3.1.6「物件分析」シートにスタイルがコピーされていること(delete_8)
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        'A列の書式チェック
        If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, 3, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then Return False
        ' These are the same two column A cells that VerifyInner checks.
        If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, 6, SpreadsheetDocument.GetColumnNumberFromLetter("A")) Then Return False

        'B列の書式チェック
        If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, 9, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then Return False
        ' B9 and B16 lie directly above and below the B10:B15 block that VerifyInner checks.
        If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, 16, SpreadsheetDocument.GetColumnNumberFromLetter("B")) Then Return False

        '対象行にないセルの書式チェック
        If Not IsSameCellFormat(workTargetSheetIndex, answerTargetSheetIndex, 23, SpreadsheetDocument.GetColumnNumberFromLetter("J")) Then Return False

        ' This is reached only when J23, the cell to the right of the merged H23:I23 pair, also
        ' matches the answer.
        Return True
    End Function

    ''' <summary>
    ''' Takes the work index, the answer index, the row and the column. The base helpers it calls
    ''' take the work index, the row, the column and then the answer index, so the arguments are
    ''' reordered below.
    ''' </summary>
    Private Function IsSameCellFormat(ByVal workSheetIndex As Integer, _
                                      ByVal answerSheetIndex As Integer, _
                                      ByVal rowIndex As Integer, _
                                      ByVal columnIndex As Integer) As Boolean

        ' Both styles are read at the same row and column. They are fetched up front but used only
        ' by the last, whole-style comparison.
        Dim workCellStyle As CellStyle = WorkDocument.GetCellStyle(workSheetIndex, rowIndex, columnIndex)
        Dim answerCellStyle As CellStyle = AnswerDocument.GetCellStyle(answerSheetIndex, rowIndex, columnIndex)


        If Not Me.IsSameCellAlignment(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        If Not Me.IsSameCellFill(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        If Not Me.IsSameCellStyle(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        If Not Me.IsSameCellFontSize(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        If Not Me.IsSameCellFontColor(workSheetIndex, rowIndex, columnIndex, answerSheetIndex) Then
            Return False
        End If

        ' After the narrower property checks pass, the complete style objects are compared as a
        ' last step.
        If Not Me.IsSameCellStyleFull(workCellStyle, answerCellStyle) Then
            Return False
        End If

        ' Any failing step has already returned False, so this is reached only when the cell
        ' matches in all six comparisons.
        Return True
    End Function

#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
