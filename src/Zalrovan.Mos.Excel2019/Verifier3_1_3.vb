' Compares the names defined on the 物件一覧 sheet. Each answer name that appears in a fixed list must
' have a work name with the same text and the same reference once any sheet prefix is removed.
' Answer names outside the list are skipped, and extra names in the work document are ignored.
' GetReference strips the sheet part from each name's formula text before the comparison.
Imports Zalrovan.Mos.Mos2019.Core
Imports DocumentFormat.OpenXml.Spreadsheet

'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
''' <summary>
''' 3.1.3 「物件一覧」シートに名前が定義されていること
''' </summary>
Public Class Verifier3_1_3
    Inherits AbstractSpreadsheetVerifier

#Region "定数定義"
    ''' <summary>処理対象のシート名</summary>
    Private Const TargetSheetName As String = "物件一覧"

    ''' <summary>チェック対象の名前の一覧</summary>
    Private Shared _definedNames As List(Of String)
#End Region

#Region "プロパティ"
    ''' <summary>
    ''' チェック対象の名前の一覧を取得します。
    ''' </summary>
    Private Shared ReadOnly Property DefinedNames() As List(Of String)
        Get
            ' Contains uses the default string equality, which is exact and ordinal. Full-width
            ' parentheses such as （分） must therefore match character for character.
            If _definedNames Is Nothing Then
                _definedNames = New List(Of String)
                _definedNames.Add("物件番号")
                _definedNames.Add("物件名")
                _definedNames.Add("エリア")
                _definedNames.Add("徒歩（分）")
                _definedNames.Add("駅近")
                _definedNames.Add("間取り")
                _definedNames.Add("築年数")
                _definedNames.Add("階")
                _definedNames.Add("ペット可")
                _definedNames.Add("価格（万円）")
                _definedNames.Add("契約形態")
            End If
            Return _definedNames
        End Get
    End Property
#End Region

#Region "内部処理"
    '---------------------------------------------------------------------
    '   内部処理関数
    '---------------------------------------------------------------------
    ''' <summary>
    ''' 3.1.3 「物件一覧」シートに名前が定義されていること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workTargetSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerTargetSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' A negative index means the work sheet does not exist, and the check fails.
        If workTargetSheetIndex < 0 Then Return False

        Dim workDefinedNames As IEnumerable(Of DefinedName) = WorkDocument.GetDefinedNames(workTargetSheetIndex)
        ' If no defined names can be read for the work sheet, the result is False.
        If workDefinedNames Is Nothing Then Return False

        Dim answerDefinedNames As IEnumerable(Of DefinedName) = AnswerDocument.GetDefinedNames(answerTargetSheetIndex)

        '完成ファイルの名前ごとに参照範囲を比較する
        For Each answerDefinedName As DefinedName In answerDefinedNames
            ' Answer names not in the fixed list are ignored, so only names that appear in both
            ' the list and the answer document are required.
            If Not DefinedNames.Contains(answerDefinedName.Name.InnerText) Then Continue For

            Dim found As Boolean = False
            ' The comparison uses the reference without its sheet qualifier. A work name counts as
            ' matching whether or not its own text carries the sheet name.
            Dim answerReference As String = GetReference(answerDefinedName.InnerText)
            For Each workDefinedName As DefinedName In workDefinedNames
                Dim workReference As String = GetReference(workDefinedName.InnerText)
                ' A match needs both the reference and the name to be exactly equal. The loop
                ' stops at the first such work name.
                If workReference.Equals(answerReference) AndAlso workDefinedName.Name.InnerText.Equals(answerDefinedName.Name.InnerText) Then
                    found = True
                    Exit For
                End If
            Next

            ' If any listed answer name has no match in the work document, the check fails.
            If Not found Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' 名前の定義からシート名を除いた参照範囲を取得します。
    ''' </summary>
    Private Function GetReference(ByVal definedNameValue As String) As String
        ' The text is split at every "!" and only the second piece is kept. For example,
        ' "Sheet!$A$1" gives "$A$1", and text with no "!" is returned unchanged.
        Dim values As String() = definedNameValue.Split("!"c)
        If values.Count = 1 Then Return definedNameValue
        Return values(1)
    End Function
#End Region

End Class
'+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
