' Passes when the NumberAsText registry entry exists and holds 0, without reading any workbook.
' Each value read and each exit is written to the log at Information level, so a failed check can
' be traced.
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_2_3
    Inherits AbstractSpreadsheetVerifier

    ''' <summary>
    ''' 解答として数値を表示
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "HasKey：" & ExcelRegistry(Of Integer).NumberAsText.Key, TraceEventType.Information)
        LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "hasName：" & ExcelRegistry(Of Integer).NumberAsText.Name, TraceEventType.Information)
        ' The info object is read once, and its HasKey, HasName and Value are logged before any
        ' test.
        Dim reg As RegistoryInfo(Of Integer) = ExcelRegistry(Of Integer).NumberAsText.GetRegistoryInfo
        LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "HasKey：" & reg.HasKey, TraceEventType.Information)
        LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "hasName：" & reg.HasName, TraceEventType.Information)
        LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "Value：" & reg.Value, TraceEventType.Information)
        If Not reg.HasKey Then
            LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "Return False HasKey", TraceEventType.Information)
            Return False
        End If
        ' Any value other than 0, such as 1, fails the check.
        If reg.Value <> 0 Then
            LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "Return False Value", TraceEventType.Information)
            Return False
        End If
        LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "Return True", TraceEventType.Information)
        Return True
    End Function
End Class
