' Compares the column B text of rows 5–10, 14–16 and 20–22 on the target sheet with the answer
' workbook. It then passes only if one of the custom lists in WorkOfficeManager.LastStatus equals
' ExpectedList item for item and in order. ExpectedList holds 37 names, and it is Public Shared,
' so other code can read it.
Imports System.Collections.Generic

Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier4_6_2
    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "西日本報告"

    '20191129 シート名修正 MOSEX19-1001
    '20191209 指摘対応 MOSEX19-1002
    '20200106 新仕様へ再度更新
    Public Shared ExpectedList As List(Of String) = New List(Of String) _
        (New String() {"恵比寿店", "新宿西口店", "新宿東口店", "青山店", "代官山店", "多摩川店", "武蔵小金井店", "大宮店", "浦和店", "武蔵小杉店", "港北店", "戸塚店", "横須賀店", "津田沼店", "野田店", "札幌店", "小樽店", "青森店", "仙台店", "長岡店", "松本店", "岐阜店", "沼津店", "静岡店", "栄店", "京都山科店", "千里店", "豊中店", "三宮店", "尼崎店", "伊丹店", "倉敷店", "東広島店", "松山店", "博多店", "長崎店", "那覇店"})

    Protected Overrides Function VerifyInner() As Boolean
        ' The result starts as False, so having no custom lists, or none that match, fails even
        ' when every cell matches.
        Dim result As Boolean = False

        Dim workIndex As Integer = WorkDocument.GetSheetIndex(Verifier4_6_2.TargetSheetName)
        Dim answerIndex As Integer = AnswerDocument.GetSheetIndex(Verifier4_6_2.TargetSheetName)
        Dim rowIndex As Integer

        If (workIndex < 0) Then
            Return False
        End If

        ' Rows 11–13 and 17–19 lie between the checked blocks and are not compared.
        For rowIndex = 5 To 10
            If Not IsSameString(workIndex, answerIndex, rowIndex, "B", AbstractSpreadsheetVerifier.SheetIndexType.Index) Then
                Return False
            End If
        Next

        For rowIndex = 14 To 16
            If Not IsSameString(workIndex, answerIndex, rowIndex, "B", AbstractSpreadsheetVerifier.SheetIndexType.Index) Then
                Return False
            End If
        Next

        For rowIndex = 20 To 22
            If Not IsSameString(workIndex, answerIndex, rowIndex, "B", AbstractSpreadsheetVerifier.SheetIndexType.Index) Then
                Return False
            End If
        Next
        For Each customList As List(Of String) In WorkOfficeManager.LastStatus.CustomList
            ' Items are compared in order with default string equality, so a list with the same
            ' names in a different order does not match. The first matching list ends the search.
            If ExpectedList.SequenceEqual(customList) AndAlso customList.Count = ExpectedList.Count Then
                result = True
                Exit For
            End If
        Next

        Return result
    End Function

End Class
