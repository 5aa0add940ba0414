' The sites build and answer: every small page serves its form, the API answers an unknown function in its own words.
<Collection("sites")>
Public Class BuildTests
    ''' <summary>
    ''' This is the running-sites fixture shared by the "sites" collection, and Fetch returns the
    ''' HTTP status as Item1 and the body as Item2.
    ''' </summary>
    Private ReadOnly co As TestCompany

    Public Sub New(co As TestCompany)
        Me.co = co
    End Sub

    <Theory>
    <InlineData("CustomerMatrix", "form1")>
    <InlineData("GLBankRec", "form1")>
    <InlineData("GenerateStatistics", "form1")>
    <InlineData("ProductSearch", "form1")>
    <InlineData("ProductSpecifications", "form1")>
    <InlineData("ProductStocktake", "form1")>
    <InlineData("ProductStocktakeUpdate", "form1")>
    <InlineData("ProductSubGroups", "form1")>
    <InlineData("ProductTrans", "form1")>
    <InlineData("ProductViewAlternates", "form1")>
    <InlineData("ReportEdit", "form1")>
    <InlineData("ReportEmpty", "form1")>
    <InlineData("ReportSearch", "frmProductReports")>
    <InlineData("ReviewPricing", "form1")>
    <InlineData("productstockconnect", "form1")>
    Public Sub PageAnswersWithItsForm(page As String, form As String)
        Dim r = co.Fetch("/peachonline/" & page & ".aspx")
        Assert.Equal(200, r.Item1)
        ' The pattern lets other attributes come before the id, so "<form method=""post""
        ' id=""form1""" still matches.
        Assert.Matches("<form [^>]*id=""" & form & """", r.Item2)
    End Sub

    <Fact>
    Public Sub ApiAnswersUnknownFunction()
        ' The page reads fields by position, so "a" carries the function name and "b" the company
        ' key.
        Dim r = co.Fetch("/peachapi/PeachAPI.aspx", "a=nosuchfunction&b=" & TestCompany.Key)
        Assert.Equal(200, r.Item1)
        Assert.StartsWith("!Function Not Found... ", r.Item2)
    End Sub
End Class
