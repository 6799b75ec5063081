' Need the web app served (bash stubs/start queries): each test posts the page back as a browser does.
Public Class QueriesTests

    Private Const Url As String = "http://localhost:8080/WebForm1.aspx"

    ''' <summary>
    ''' Loads the page once to copy its __VIEWSTATE and __EVENTVALIDATION values, URL-escaped, onto
    ''' the given fields, then posts them back form-encoded; a hidden field not found adds an empty
    ''' value.
    ''' </summary>
    Private Shared Function PostBack(ByVal fields As String) As String
        Using client As New WebClient()
            Dim page As String = client.DownloadString(Url)
            For Each hidden As String In New String() {"__VIEWSTATE", "__EVENTVALIDATION"}
                fields &= "&" & hidden & "=" & Uri.EscapeDataString(Regex.Match(page, "id=""" & hidden & """ value=""([^""]*)""").Groups(1).Value)
            Next
            client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return client.UploadString(Url, fields)
        End Using
    End Function

    Private Shared Function Cells(ByVal page As String) As String()
        ' Returns the text of each plain <td> cell in document order, HTML-decoded; cells that
        ' hold markup, or td tags with attributes, do not match.
        Return Regex.Matches(page, "<td>([^<]*)</td>").Cast(Of Match)().Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    <Fact>
    Public Sub ViewAllProductsFillsTheGrid()
        Dim grid As String() = Cells(PostBack("ViewAllProducts=View"))
        ' The first five cells must be the column names, in this order.
        Assert.Equal(New String() {"CategoryName", "ProductName", "QuantityPerUnit", "UnitsInStock", "Discontinued"}, grid.Take(5))
        Assert.Contains("Chai", grid)
        Assert.Contains("Teatime Chocolate Biscuits", grid)
    End Sub

    <Fact>
    Public Sub CategoryButtonFillsTheGridWithTheCategoryOrSaysTheTextIsInvalid()
        ' Posting the button's name makes the page handle its click; category 3 must include
        ' Pavlova but not Chai.
        Dim grid As String() = Cells(PostBack("categoryButton=Show&SelectedCategory=3"))
        Assert.Contains("Pavlova", grid)
        Assert.DoesNotContain("Chai", grid)

        Dim page As String = PostBack("categoryButton=Show&SelectedCategory=abc")
        ' Non-numeric text comes back as an error message in the field's value, with no grid table
        ' on the page.
        Assert.Contains("value=""abc is invalid""", page)
        Assert.DoesNotContain("<table", page)
    End Sub

    <Fact>
    Public Sub SearchFillsTheGridWithTheMatches()
        Dim grid As String() = Cells(PostBack("Button2=Search&SearchBox=Chef"))
        Assert.Contains("Chef Anton's Cajun Seasoning", grid)
        Assert.Contains("Chef Anton's Gumbo Mix", grid)
        Assert.DoesNotContain("Chai", grid)
    End Sub

End Class
