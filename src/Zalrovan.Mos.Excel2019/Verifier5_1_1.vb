Imports DocumentFormat.OpenXml.Spreadsheet
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_1_1
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "申込状況"
    Private Const TargetAddress As String = "A4:I45"

    Private Const TargetPercentColumn As String = "8"


    Private Shared _expectedPercentFormats As List(Of String)
    Private Shared _expectedFormulaBaseList As List(Of String)

    ''' <summary>
    ''' 許容するパーセント表示形式
    ''' </summary>
    Private ReadOnly Property ExpectedPercentFormats As List(Of String)
        Get
            ' The backing fields are Shared, so each list is built on first read and then reused
            ' by every instance.
            If _expectedPercentFormats Is Nothing Then
                _expectedPercentFormats = New List(Of String)
                '小数点第1位までのパーセント
                _expectedPercentFormats.Add("0.0%")
            End If
            Return _expectedPercentFormats
        End Get
    End Property

    ''' <summary>
    ''' 申込率への設定を期待する計算式(参考解答の計算式を在り得る全てのパターンを網羅する必要はない。ある程度共通認識されそうなパターンを設定。)
    ''' </summary>
    Private ReadOnly Property ExpectedFormulaBaseList As List(Of String)
        Get
            If _expectedFormulaBaseList Is Nothing Then
                _expectedFormulaBaseList = New List(Of String)
                ' Only one structured-reference pattern is accepted, and it must match exactly.
                _expectedFormulaBaseList.Add("[@申込人数]/[@定員]")
            End If
            Return _expectedFormulaBaseList
        End Get
    End Property


    ''' <summary>
    ''' 検証処理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        If workSheetIndex < 0 Then
            Return False
        End If

        Dim workTable As Table = WorkDocument.GetTables(workSheetIndex).FirstOrDefault
        Dim answerTable As Table = AnswerDocument.GetTables(answerSheetIndex).FirstOrDefault

        ' The null-conditional makes workColumns Nothing when the sheet has no table, which the
        ' next check catches.
        Dim workColumns = workTable?.TableColumns.Elements(Of TableColumn)()
        Dim answerColumns = answerTable.TableColumns.Elements(Of TableColumn)()

        If workColumns Is Nothing Then
            Return False
        End If

        If workColumns.Count <> answerColumns.Count Then
            Return False
        End If

        '対象列名の存在確認
        Dim workColumn = workColumns.ElementAtOrDefault(TargetPercentColumn)
        Dim answerColumn = answerColumns.ElementAtOrDefault(TargetPercentColumn)


        If workColumn Is Nothing Then
            Return False
        End If

        'パーセント表示設定の判定
        Dim workStyleSheet As Stylesheet = WorkDocument.GetStyleSheet

        'ユーザー定義表示形式を設定している列の判定
        If workColumn.DataCellStyle Is Nothing OrElse Not workColumn.DataCellStyle.Value.Equals(answerColumn.DataCellStyle?.Value) Then

            'カスタム表示形式(微調整が入ると分かりいずらいので必ずカスタム形式指定とする)
            If workColumn.DataFormatId Is Nothing Then
                Return False
            End If
            Dim formatId As UInt32 = workColumn.DataFormatId

            '定義判定
            Dim formats = workStyleSheet.DifferentialFormats.Elements(Of DifferentialFormat)()
            ' DataFormatId is used as a zero-based index into the stylesheet's differential
            ' formats. For example, 2 selects the third DifferentialFormat, and its first
            ' NumberingFormat is checked.
            Dim nf = formats.ElementAtOrDefault(CInt(formatId)).Elements(Of NumberingFormat).FirstOrDefault

            'パーセント表示形式を定義していない場合はNG
            If nf Is Nothing Then
                Return False
            End If
            ' The format code must match exactly, so "0%" or "0.00%" fails.
            If Not ExpectedPercentFormats.Contains(nf.FormatCode.Value) Then
                Return False
            End If

        ElseIf workColumn.DataFormatId IsNot Nothing Then
            '表示形式を直接設定している列の判定(今回の課題のように表スタイルを設定した後に直接書式設定すると、書式設定が優先されず定義した表スタイルの色がそのまま表示されてしまう事象があったため同様に判定を行う）
            'カスタム表示形式(微調整が入ると分かりいずらいので必ずカスタム形式指定とする)
            Dim formatId As UInt32 = workColumn.DataFormatId

            '定義判定
            Dim formats = workStyleSheet.DifferentialFormats.Elements(Of DifferentialFormat)()
            Dim nf = formats.ElementAtOrDefault(CInt(formatId)).Elements(Of NumberingFormat).FirstOrDefault

            '表示形式の定義をしていない場合はNG
            If nf Is Nothing Then
                Return False
            End If

            '小数点第1位までのパーセント表示の設定を定義していない場合はNG
            If Not ExpectedPercentFormats.Contains(nf.FormatCode.Value) Then
                Return False
            End If

        End If

        For i = 4 To 45

            ' The list is rebuilt for each row; String.Format with no arguments returns each
            ' pattern unchanged because it has no placeholders.
            Dim expectedList As New List(Of String)
            For Each expectedFormulaBase As String In ExpectedFormulaBaseList
                expectedList.Add(String.Format(expectedFormulaBase))
            Next

            ' Rows 4 to 44 are compared with the expected formula list. Row 45 instead uses the
            ' overload that takes SheetIndexType.Target, and its string value is checked again
            ' after the loop.
            If i < 45 Then
                'I4:I44の計算式を取得し、すべての計算式を比較
                If Not IsSameFormulaA1(workSheetIndex, i, SpreadsheetDocument.GetColumnNumberFromLetter("I"), answerSheetIndex, expectedList) Then
                    Return False
                End If
            Else
                '[I45]セルの判定

                '表内でなくなるため、"I45="1""のようになり方によっては再個別の計算式設定の確認をするとうまく検出できない場合がある
                'サンプル修正を行えば検出されそうだが、強制解答等の対応で問題が膨らんだ形になり、パフォーマンスも落ちるため抑制➜個別チェックする

                'I45セルの判定
                If Not IsSameFormulaA1(workSheetIndex, i, SpreadsheetDocument.GetColumnNumberFromLetter("I"), Nothing, SheetIndexType.Target) Then
                    Return False
                End If

            End If

            expectedList.Clear()
        Next

        '[I45]セルの判定
        If Not IsSameString(workSheetIndex, 45, SpreadsheetDocument.GetColumnNumberFromLetter("I"), SheetIndexType.Target) Then
            Return False
        End If

        'J44
        If Not IsSameFormulaA1(workSheetIndex, 44, SpreadsheetDocument.GetColumnNumberFromLetter("J"), Nothing, SheetIndexType.Target) Then
            Return False

        End If

        'H44
        If Not IsSameFormulaA1(workSheetIndex, 44, SpreadsheetDocument.GetColumnNumberFromLetter("H"), Nothing, SheetIndexType.Target) Then
            Return False
        End If

        Return True
    End Function
End Class
