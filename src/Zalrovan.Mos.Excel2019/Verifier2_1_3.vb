' Decides the print-command task from the user-level Excel.officeUI quick access toolbar file, not
' from the workbook. VerifyInner loads that XML and scans its mso:control elements. It passes only
' when PrintPreviewAndPrint is marked visible and no FilePrintMenu is. VerifyInnerMistake returns
' True only when the work workbook has no QuickAccessToolbarCustomizationsPart.
Imports System.IO
Imports Zalrovan.Mos.Mos2019.Core
Imports System.Xml
Public Class Verifier2_1_3
    Inherits AbstractSpreadsheetVerifier

    'ExcelOptionsで「クイックアクセスツールバーに追加」を行ったコマンドのidQが格納されている
    Const IdQPrintPreviewAndPrint As String = "mso:PrintPreviewAndPrint"
    Const idQFilePrintMenu As String = "mso:FilePrintMenu"

    ''' <summary>
    '''  クイックアクセスツールバーのカスタマイズ用officeUIファイル有り無しをチェックする（EXCELアプリの制御）　課題：Excel2.1.3　PrintPreviewAndPrintアイコン常に表示しない（印刷ｸﾘｯｸで印刷メニュー＋印刷プレビュー表示）
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' The file sits under the user's Office UI directory, so the result follows this machine's
        ' Excel state; a missing file fails.
        Dim ReadFileInfo = New FileInfo(Path.Combine(FileUtility.GetOfficeUiSettingsDirectory.FullName, "Excel.officeUI"))
        If Not ReadFileInfo.Exists Then
            Return False
        End If

        Dim xd As New XmlDocument()
        ' Clearing XmlResolver stops Load from fetching external DTDs or entities the file might
        ' reference.
        xd.XmlResolver = Nothing
        xd.Load(ReadFileInfo.FullName)

        Dim root As XmlElement = xd.DocumentElement
        If root Is Nothing Then
            Return False
        End If

        ' Starts False, so a file without a PrintPreviewAndPrint control fails; if that control
        ' repeats, the last one decides. The visible attribute must be exactly "true".
        Dim IsPrintPreviewAndPrintVisible As Boolean = False
        For Each e As XmlElement In root.GetElementsByTagName("mso:control")
            Dim IdQAttribute As String = e.GetAttribute("idQ") 'コマンドの識別子
            Select Case IdQAttribute
                Case IdQPrintPreviewAndPrint
                    IsPrintPreviewAndPrintVisible = "true".Equals(e.GetAttribute("visible"))
                Case idQFilePrintMenu
                    ' This returns at once wherever it appears, so it overrides a visible
                    ' PrintPreviewAndPrint before or after it.
                    If "true".Equals(e.GetAttribute("visible")) Then Return False '印刷メニュー　常に表示する場合検出
                Case Else
            End Select
        Next
        Return IsPrintPreviewAndPrintVisible
    End Function

    ''' <summary>
    ''' <para>  クイックアクセスツールバーのカスタマイズのみ（EXCELアプリの制御）を考慮</para>
    ''' </summary>
    Protected Overrides Function VerifyInnerMistake() As Boolean
        ' QuickAccessToolbarCustomizationsPartの有無でクイックアクセスツールバーのカスタマイズのみを検出
        ' 設定パス：C:\Users\ユーザー名\AppData\Roaming\Microsoft\Office\Excel.officeUI
        Dim VerifyQuickAccessToolbarCustomizationsPart = WorkDocument.Document.QuickAccessToolbarCustomizationsPart
        If VerifyQuickAccessToolbarCustomizationsPart IsNot Nothing Then
            Return False
        End If
        Return True
    End Function
End Class
