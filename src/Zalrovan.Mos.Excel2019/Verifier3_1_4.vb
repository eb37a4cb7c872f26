' Compares the horizontal page breaks of the エリア別物件一覧 sheet in the work and answer documents. The
' two RowBreaks elements must have the same Count attribute. Then each Break, paired by position,
' must carry the same Id.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 3.1.4 「エリア別物件一覧」シートに改ページが設定されていること
''' </summary>
Public Class Verifier3_1_4
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    ''' <summary>処理対象のシート名</summary>
    Private Const TargetSheetName As String = "エリア別物件一覧"

    Private Const TargetArea As String = "A4:I91"
    Private Const TargetAreaForProfessinal As String = "A4:I88"
#End Region

#Region "内部処理"
    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 3.1.4 「エリア別物件一覧」シートに改ページが設定されていること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the work sheet is not present, and the check fails.
        If workTargetSheetIndex < 0 Then Return False

        Dim workRowBreaks As RowBreaks = WorkDocument.GetRowBreaks(workTargetSheetIndex)
        Dim answerRowBreaks As RowBreaks = AnswerDocument.GetRowBreaks(answerTargetSheetIndex)

        '改ページ数のチェック
        If workRowBreaks Is Nothing Then Return False
        ' The work sheet must have a RowBreaks element, and its Count attribute must equal the
        ' answer's.
        If Not IsSameVal_OpenXmlSimpleType(workRowBreaks.Count, answerRowBreaks.Count, Nothing) Then Return False

        '改ページ位置のチェック
        For index As Integer = 0 To CInt(workRowBreaks.Count.Value - 1)
            ' Breaks are paired by position, so the order of the elements matters as well as their
            ' Ids. The loop bound comes from the Count attribute, and ElementAtOrDefault returns
            ' Nothing past the last element.
            Dim workBreak As Break = workRowBreaks.Elements(Of Break)().ElementAtOrDefault(index)
            Dim answerBreak As Break = answerRowBreaks.Elements(Of Break)().ElementAtOrDefault(index)
            If Not IsSameVal_OpenXmlSimpleType(workBreak.Id, answerBreak.Id, Nothing) Then Return False
        Next

        ' This is reached only when every break position matches the answer.
        Return True
    End Function
#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
