' Checks the print setup of sheet 売上記録. Its print options must match the answer workbook's. The
' work workbook must also hold Excel's built-in print-titles name whose text is exactly
' 売上記録!$3:$3, which repeats row 3 on every page.
Imports Zalrovan.Mos.Mos2019.Core
Public Class Verifier2_1_4
    Inherits AbstractSpreadsheetVerifier

    Const TargetSheetName As String = "売上記録"

    Const DefinedRowAddress As String = "売上記録!$3:$3"

    Const DefinedName As String = "_xlnm.Print_Titles"

    ''' <summary>
    ''' シートの印刷オプションと印刷タイトル（DefinedName)の「シートの行を繰り返す」の設定を含んでいればTrue
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim WorkSheetIndex = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim AnswerSheetIndex = AnswerDocument.GetSheetIndex(TargetSheetName)

        ''' 印刷オプション有：True 無：False
        If Not IsSamePrintOptions(WorkSheetIndex, AnswerSheetIndex, False) Then Return False

        ''' 解答の定義名を取得
        Dim workDefinedName = WorkDocument.GetDefinedNames(WorkSheetIndex).
                                        FirstOrDefault(
                                            Function(n)
                                                ' Both checks are ordinal and case-sensitive text
                                                ' matches. An equivalent reference written another
                                                ' way does not match, such as a quoted sheet name or
                                                ' a value that also lists repeated columns.
                                                Return n.Name.Value.Equals(DefinedName) AndAlso n.InnerText.Equals(DefinedRowAddress)
                                            End Function)

        '' 印刷タイトルの設定がされている行がない場合
        If workDefinedName Is Nothing Then
            Return False
        End If

        Return True

    End Function

End Class
