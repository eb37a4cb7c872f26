' Checks a registry setting read through ExcelRegistry's VBAWarnings entry, passing only when the
' key exists and holds the integer 2.
Imports Zalrovan.Mos.Mos2019.Core

''' <summary>
''' エキスパート問題 2.6.4 検証クラス
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_6_4
    Inherits AbstractSpreadsheetVerifier

    ' OK例、NG例
    Protected Overrides Function VerifyInner() As Boolean
        ' コントロール パネル([ファイル]タブ→[その他]→[オプション]→[トラスト センター]→[トラスト センターの設定]→[マクロの設定])にて「すべてのマクロを有効にする」にチェックがついていたとき
        ' 「このフォルダー以下にあるトラストされているドキュメントを信頼する」
        Dim reg As RegistoryInfo(Of Integer) = ExcelRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()
        ' An absent key fails before its value is read.
        If reg.HasKey = False Then
            Return False
        End If

        If reg.Value <> 2 Then
            Return False
        End If

        Return True

    End Function

End Class
