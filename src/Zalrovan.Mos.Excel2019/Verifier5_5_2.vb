' Checks the data ranges of the first chart on the target sheet that holds a 3-D bar chart. Its
' first category formula and first values formula must each equal the answer chart's or appear in
' an accepted list. The lists sit in Shared fields, so they are filled once on first read and used
' by every instance.
Imports DocumentFormat.OpenXml.Drawing.Charts
Imports Zalrovan.Mos.Mos2019.Core

Public Class Verifier5_5_2

    Inherits AbstractSpreadsheetVerifier

    Private Const TargetSheetName As String = "店舗別集計グラフ"

    Private Shared _expectedCatFormulaList As List(Of String)
    ''' <summary>
    ''' The accepted category formula is a union of two ranges in column A that leaves out row 8. A
    ''' work formula matching neither this nor the answer fails.
    ''' </summary>
    Private ReadOnly Property ExpectedCatFormulaList As List(Of String)
        Get
            If _expectedCatFormulaList Is Nothing Then
                _expectedCatFormulaList = New List(Of String)
                _expectedCatFormulaList.Add("(来客数集計!$A$4:$A$7,来客数集計!$A$9:$A$11)")
            End If

            Return _expectedCatFormulaList
        End Get
    End Property

    Private Shared _expectedValFormulaList As List(Of String)
    ''' <summary>
    ''' Same union as the category list, but over column C.
    ''' </summary>
    Private ReadOnly Property ExpectedValFormulaList As List(Of String)
        Get
            If _expectedValFormulaList Is Nothing Then
                _expectedValFormulaList = New List(Of String)
                _expectedValFormulaList.Add("(来客数集計!$C$4:$C$7,来客数集計!$C$9:$C$11)")
            End If

            Return _expectedValFormulaList
        End Get
    End Property

    Public Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        Dim workSheetIndex As Integer = WorkDocument.GetSheetIndex(TargetSheetName)
        Dim answerSheetIndex As Integer = AnswerDocument.GetSheetIndex(TargetSheetName)

        ' Charts without any Bar3DChart descendant are skipped, so a chart of another type is
        ' never compared.
        Dim workChart = WorkDocument.GetCharts(workSheetIndex).FirstOrDefault(Function(c) c.Descendants(Of Bar3DChart)().FirstOrDefault() IsNot Nothing)
        Dim answerChart = AnswerDocument.GetCharts(answerSheetIndex).FirstOrDefault(Function(c) c.Descendants(Of Bar3DChart)().FirstOrDefault() IsNot Nothing)

        If workChart Is Nothing Then Return False
        If workChart.Descendants(Of Bar3DChart)().FirstOrDefault() Is Nothing Then Return False

        If Not IsSameGraphFormula(workChart, answerChart) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Only the first CategoryAxisData and the first Values in each chart are read, so further
    ''' series are not checked.
    ''' </summary>
    Private Function IsSameGraphFormula(workChart As DocumentFormat.OpenXml.Drawing.Charts.Chart, answerChart As DocumentFormat.OpenXml.Drawing.Charts.Chart) As Boolean
        Dim workCategoryAxisData = workChart.Descendants(Of CategoryAxisData)().FirstOrDefault()
        Dim answerCategoryAxisData = answerChart.Descendants(Of CategoryAxisData)().FirstOrDefault()
        ' A missing category element, or a numeric rather than string reference, leaves Nothing
        ' and fails below.
        Dim workCategoryFormula As String = workCategoryAxisData?.StringReference?.Formula?.Text
        Dim answerCategoryFormula As String = answerCategoryAxisData.StringReference.Formula.Text
        If workCategoryFormula Is Nothing Then Return False
        ' The ordinal comparison means the same range written differently only passes through the
        ' accepted list.
        If workCategoryFormula.Equals(answerCategoryFormula) Then
            'Nothing to do
        Else
            If Not ExpectedCatFormulaList.Contains(workCategoryFormula) Then Return False
        End If

        Dim workValues = workChart.Descendants(Of Values)().FirstOrDefault()
        Dim answerValues = answerChart.Descendants(Of Values)().FirstOrDefault()
        ' The values must come from a NumberReference; any other source leaves Nothing and fails.
        Dim workValueFormula As String = workValues?.NumberReference?.Formula?.Text
        Dim answerValueFormula As String = answerValues.NumberReference.Formula.Text
        If workValueFormula Is Nothing Then Return False
        If workValueFormula.Equals(answerValueFormula) Then
            'Nothing to do
        Else
            If Not ExpectedValFormulaList.Contains(workValueFormula) Then Return False
        End If
        Return True
    End Function

End Class
