' Checks that B4:B23 and C4:C23 of the named sheet each carry the same ranking conditional
' formatting as the answer document. The shared comparison fetches both the standard and the
' Office 2010 (x14) formatting blocks for an exact range from each document, and requires each
' kind to be present in both or absent in both. It then walks the standard rules in priority
' order, comparing type, percent, rank, the bottom flag, and the differential format's font and
' fill. A separate mistake check compares the plain cell fill of B5 and C5 against the answer.
Imports X14 = DocumentFormat.OpenXml.Office2010.Excel
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' [修了テスト成績]のB4:C23 に「プロフェッショナル」ルールの条件付き書式が設定されていることをチェックする
''' </summary>
Public Class Verifier5_3_5
    Inherits AbstractSpreadsheetVerifier
    ''' <summary>
    ''' シート
    ''' </summary>
    Private Const TargetSheetName As String = "修了テスト成績"

    ''' <summary>
    ''' 基準フォントの種類
    ''' </summary>
    Private Const FontColorForProfessional As String = "FF9C6500"

    ''' <summary>
    ''' 検証処理
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        ' Both columns must pass, and each is compared under its own exact range address.
        If Not IsSameConditionalFormattingForProfessional(workSheetIndex, "B4:B23", answerSheetIndex, FontColorForProfessional) Then
            Return False
        End If

        If Not IsSameConditionalFormattingForProfessional(workSheetIndex, "C4:C23", answerSheetIndex, FontColorForProfessional) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 間違いチェック
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        ' Row 5 serves as a sample cell in each column, and a differing fill there makes the
        ' mistake check fail.
        If Not IsSameCellFill(workSheetIndex, 5, "B", answerSheetIndex) Then
            Return False
        End If

        If Not IsSameCellFill(workSheetIndex, 5, "C", answerSheetIndex) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns True when neither document has either kind of block for the address. Returns False
    ''' whenever one document has a block of a given kind and the other lacks it. Only the rules of
    ''' the standard block are compared further; x14 blocks present in both documents are accepted
    ''' on presence alone.
    ''' </summary>
    Protected Function IsSameConditionalFormattingForProfessional(ByVal sheetIndex As Integer, ByVal address As String, ByVal answerSheetIndex As Integer, ByVal expectedFontColor As String) As Boolean
        Dim workCF As ConditionalFormatting = WorkDocument.GetConditionalFormatting(sheetIndex, address)
        Dim answerCF As ConditionalFormatting = AnswerDocument.GetConditionalFormatting(answerSheetIndex, address)

        Dim workX14cf As X14.ConditionalFormatting = WorkDocument.GetX14ConditionalFormatting(sheetIndex, address)
        Dim answerX14cf As X14.ConditionalFormatting = AnswerDocument.GetX14ConditionalFormatting(answerSheetIndex, address)

        If workCF Is Nothing AndAlso answerCF Is Nothing AndAlso workX14cf Is Nothing AndAlso answerX14cf Is Nothing Then
            Return True
        ElseIf workCF Is Nothing AndAlso Not answerCF Is Nothing Then
            Return False
        ElseIf Not workCF Is Nothing AndAlso answerCF Is Nothing Then
            Return False
        ElseIf workX14cf Is Nothing AndAlso Not answerX14cf Is Nothing Then
            Return False
        ElseIf Not workX14cf Is Nothing AndAlso answerX14cf Is Nothing Then
            Return False
        Else
            If Not workCF Is Nothing Then
                ' 実習問題データのルール一覧
                Dim workRules = From cfr In workCF.Elements(Of ConditionalFormattingRule)() Order By cfr.Priority.Value
                ' 解答データのルール一覧
                Dim answerRules = From cfr In answerCF.Elements(Of ConditionalFormattingRule)() Order By cfr.Priority.Value

                ' ルール数は一致していること
                If workRules.Count <> answerRules.Count Then
                    ' Rules are paired by position after sorting by priority, so the counts must
                    ' be equal before indexing. For example, rules with priorities 3 and 1 compare
                    ' the priority-1 rule first.
                    Return False
                End If

                For i As Integer = 0 To workRules.Count - 1 Step 1
                    Dim workRule As ConditionalFormattingRule = workRules(i)
                    Dim answerRule As ConditionalFormattingRule = answerRules(i)

                    ' ルールの種類(type)の一致チェック
                    If Not IsSameVal_OpenXmlSimpleType(workRule.Type, answerRule.Type) Then
                        Return False
                    End If

                    'パーセントチェック一致チェック
                    If Not IsSameVal_OpenXmlSimpleType(workRule.Percent, answerRule.Percent) Then
                        Return False
                    End If

                    'ランク上位区分（個）チェック一致チェック
                    If Not IsSameVal_OpenXmlSimpleType(workRule.Rank, answerRule.Rank) Then
                        Return False
                    End If
                    '条件を満たしたうえで設定するフォーマット一致チェック
                    If workRule.Type.Value = ConditionalFormatValues.Top10 Then
                        ' 下位チェック
                        If workRule.Bottom Is Nothing Xor answerRule.Bottom Is Nothing Then
                            ' A Bottom flag present in only one rule fails, and when both are
                            ' present their values must agree. An absent flag and an explicit
                            ' False therefore count as different.
                            Return False
                        End If
                        If Not workRule.Bottom Is Nothing AndAlso Not answerRule.Bottom Is Nothing Then
                            If workRule.Bottom.Value Xor answerRule.Bottom.Value Then
                                Return False
                            End If
                        End If
                        ' ランク(上位・下位)の（個）チェック
                        If workRule.Rank Is Nothing Xor answerRule.Rank Is Nothing Then
                            Return False
                        End If
                        If Not workRule.Rank Is Nothing AndAlso Not answerRule.Rank Is Nothing Then
                            If Not IsSameVal_OpenXmlSimpleType(workRule.Rank, answerRule.Rank) Then
                                Return False
                            End If
                        End If
                        ' Formats are fetched through each rule's own FormatId, used as an index
                        ' into that document's differential formats.
                        If Not answerRule.FormatId Is Nothing Then
                            Dim workDFmt = WorkDocument.GetDifferentialFormat(CInt(workRule.FormatId.Value))
                            Dim answerDFmt = AnswerDocument.GetDifferentialFormat(CInt(answerRule.FormatId.Value))

                            Dim workFont As Font = workDFmt.Font
                            Dim answerFont = answerDFmt.Font
                            ' ルールのフォントの太字設定の一致チェック
                            If Not IsSameCellFontBold(workFont, answerFont) Then
                                Return False
                            End If
                            ' ルールのフォントの斜体設定の一致チェック
                            If Not IsSameCellFontItalic(workFont, answerFont) Then
                                Return False
                            End If
                            ' ルールのフォントの下線設定の一致チェック
                            If Not IsSameCellFontUnderLine(workFont, answerFont) Then
                                Return False
                            End If
                            ' ルールのフォントサイズの設定の一致チェック
                            If Not IsSameCellFontSize(workFont, answerFont) Then
                                Return False
                            End If
                            ' ルールのフォントの色のチェック
                            ' MEMO:フォントの色設定がテーマ色によるものである場合があります
                            If Not IsSameCellFontColor(workFont, answerFont) Then
                                ' When the font colours differ, the work font's RGB may still
                                ' equal expectedFontColor, which covers an answer colour given by
                                ' theme. A missing colour at any level yields Nothing and fails.
                                If Not expectedFontColor.Equals(workFont?.Color?.Rgb?.Value) Then
                                    Return False
                                End If
                            End If

                            Dim workFill As Fill = workDFmt.Fill
                            Dim answerFill As Fill = answerDFmt.Fill
                            ' フィルの一致チェック
                            If Not IsSameFill(workFill, answerFill) Then
                                Return False
                            End If

                        End If
                    Else
                        ' Any rule type other than Top10 fails the check, even when the type
                        ' matched the answer.
                        Return False
                    End If
                Next

            End If

            ' This is reached when all paired rules match, or when only x14 blocks exist in both
            ' documents.
            Return True
        End If
    End Function
End Class
