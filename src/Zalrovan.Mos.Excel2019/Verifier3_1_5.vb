' Checks that the sheet named 物件一覧 (並べ替え用) holds the same string values as the answer over A5:J48,
' in a single range comparison. No existence check is made first, so both indexes go straight to
' the helper.
Imports Zalrovan.Mos.Mos2019.Core

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 3.1.5「物件一覧(並べ替え用)」シートの表を見やすくするため、データおよび書式がコピーされていること
''' </summary>
Public Class Verifier3_1_5
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    ''' <summary>処理対象のシート名</summary>
    Private Const TargetSheetName As String = "物件一覧 (並べ替え用)"
#End Region


    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
#Region "内部処理"
    ''' <summary>
    ''' 3.1.5「物件一覧(並べ替え用)」シートの表を見やすくするため、データおよび書式がコピーされていること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        ' The sheet is looked up by this exact text, which has a half-width space before the
        ' parenthesis. The comparison below runs from A5 to J48, giving the start row and column
        ' before the end row and column: 44 rows by 10 columns.
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        'セルの値のチェック
        If Not IsSameString(workTargetSheetIndex, answerTargetSheetIndex, 5, "A", 48, "J", SheetIndexType.RealSheetIndex) Then Return False

        Return True
    End Function
#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
