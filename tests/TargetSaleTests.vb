' Drives the page that test.sh serves as a browser does, and arranges or checks its rows in MariaDB.
Public Class TargetSaleTests

    Const PageUrl As String = "http://127.0.0.1:8080/TargetSale.aspx"
    ''' <summary>
    ''' Taken once when the class loads and compared with the year the page shows by default.
    ''' </summary>
    Shared ReadOnly ThisYear As Integer = Now.Year
    ''' <summary>
    ''' The tests use the connection string from the first add element of the page's Web.config, so
    ''' they read and write the same database.
    ''' </summary>
    Shared ReadOnly ConnectionString As String = XDocument.Load(IO.Path.Combine(AppContext.BaseDirectory, "../../../../src/Web.config")).
        Descendants("add").First().Attribute("connectionString").Value

    ''' <summary>
    ''' Each test gets its own instance and so its own client, which keeps cookies between its
    ''' requests as a browser does.
    ''' </summary>
    ReadOnly Browser As New HttpClient()

    Shared Function Sql(strSQL As String, ParamArray values() As Object) As Object
        Using objCnn As New MySqlConnection(ConnectionString)
            objCnn.Open()
            Using objCmd As New MySqlCommand(strSQL, objCnn)
                For i = 0 To values.Length - 1
                    objCmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return objCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' A new branch with targets for January, February, ... of the year; returns its id.
    Shared Function AddBranch(year As Integer, ParamArray amounts() As Decimal) As Integer
        ' A GUID in the name keeps the row apart from others; LAST_INSERT_ID() in the same command
        ' returns the new id.
        Dim id = CInt(Sql("INSERT INTO ProductLevel (ProductLevelName) VALUES (@p0); SELECT LAST_INSERT_ID()", "Branch " & Guid.NewGuid().ToString("N")))
        For i = 0 To amounts.Length - 1
            ' Amount i goes to the first day of month i + 1, e.g. amounts 100, 200 give January
            ' 100 and February 200.
            Sql("INSERT INTO SaleTarget (ProductLevelID, ValidDate, Amount) VALUES (@p0, @p1, @p2)", id, New Date(year, i + 1, 1), amounts(i))
        Next
        Return id
    End Function

    ' The branch's targets for this year as "month=amount" pairs.
    Shared Function Targets(id As Integer) As String
        ' Gives, for example, 1=5.00,2=10.00; IFNULL turns no rows into an empty string.
        Return CStr(Sql("SELECT IFNULL(GROUP_CONCAT(MONTH(ValidDate), '=', Amount ORDER BY ValidDate), '') FROM SaleTarget WHERE ProductLevelID = @p0 AND YEAR(ValidDate) = @p1", id, ThisYear))
    End Function

    Function GetPage(Optional query As String = "") As String
        Return Browser.GetStringAsync(PageUrl & query).Result
    End Function

    Function OpenEdit(id As Integer) As String
        ' Loads the list first, as a browser does before following the Edit link.
        GetPage()
        Return GetPage("?Action=update&shopID=" & id)
    End Function

    ' Posts the page's form back with its hidden fields, its selected year and the given name/value pairs.
    Function Post(query As String, html As String, ParamArray fields() As String) As HttpResponseMessage
        Dim values As New Dictionary(Of String, String)
        ' Copies the hidden WebForms fields, such as the view state, whose names start with two
        ' underscores; the page needs them to handle the post as a postback.
        For Each m As Match In Regex.Matches(html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            values(m.Groups(1).Value) = m.Groups(2).Value
        Next
        values("ddlTargetYear") = SelectedYear(html)
        ' fields alternates name and value, so it must hold an even count.
        For i = 0 To fields.Length - 1 Step 2
            values(fields(i)) = fields(i + 1)
        Next
        Return Browser.PostAsync(PageUrl & query, New FormUrlEncodedContent(values)).Result
    End Function

    Shared Function SelectedYear(html As String) As String
        ' The first option marked selected, or an empty string when none is.
        Return Regex.Match(html, "selected=""selected"" value=""(\d+)""").Groups(1).Value
    End Function

    ' The text of each cell of the branch's row after the number: name, twelve months, total.
    Shared Function Cells(html As String, id As Integer) As String()
        ' The quote after the id keeps id 12 from matching shopID=123; Single fails unless exactly
        ' one row matches.
        Dim row = html.Split("<tr").Single(Function(r) r.Contains("shopID=" & id & """"))
        Return Regex.Matches(row, ">([^<>]*) </td>").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Shared Function Boxes(html As String) As String()
        Return Regex.Matches(html, "name=""txtTarget\d+""  value=""([^""]*)""").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Shared Function Months(ParamArray values() As String) As String()
        ' Pads to twelve months with 0.00, e.g. Months("50.00") gives 50.00 followed by eleven
        ' 0.00.
        Return values.Concat(Enumerable.Repeat("0.00", 12 - values.Length)).ToArray()
    End Function

    <Fact>
    Sub ListShowsEveryBranchWithThisYearsTargets()
        Dim withTargets = AddBranch(ThisYear, 100, 200)
        Dim withNone = AddBranch(ThisYear)
        ' Markup in the name checks that the page HTML-encodes it.
        Sql("UPDATE ProductLevel SET ProductLevelName = @p1 WHERE ProductLevelID = @p0", withNone, "<i>A & B</i>")
        Dim html = GetPage()
        Assert.Equal("&lt;i&gt;A &amp; B&lt;/i&gt;", Cells(html, withNone)(0))
        Assert.Equal(CStr(ThisYear), SelectedYear(html))
        Assert.Equal(Months("100.00", "200.00").Append("300.00"), Cells(html, withTargets).Skip(1))
        Assert.Equal(Months().Append("0.00"), Cells(html, withNone).Skip(1))
        Assert.Contains("<a href="" TargetSale.aspx?Action=update&shopID=" & withTargets & """ >Edit</a>", html)
    End Sub

    <Fact>
    Sub ChangingTheYearShowsThatYearAndKeepsIt()
        Dim id = AddBranch(ThisYear + 1, 50)
        ' __EVENTTARGET names the year list, so the post acts as a change of that list.
        Dim html = Post("", GetPage(), "__EVENTTARGET", "ddlTargetYear", "ddlTargetYear", CStr(ThisYear + 1)).Content.ReadAsStringAsync().Result
        Assert.Equal(CStr(ThisYear + 1), SelectedYear(html))
        Assert.Equal("50.00", Cells(html, id)(1))
        ' A later plain request still shows the chosen year, so the page keeps it between
        ' requests.
        Dim edit = GetPage("?Action=update&shopID=" & id)
        Assert.Equal(CStr(ThisYear + 1), SelectedYear(edit))
        Assert.Equal(Months("50.00"), Boxes(edit))
    End Sub

    <Fact>
    Sub EditShowsTheBranchAsTextBoxes()
        Dim id = AddBranch(ThisYear, 10, 20, 30)
        Dim html = OpenEdit(id)
        Assert.Equal(Months("10.00", "20.00", "30.00"), Boxes(html))
        Assert.Contains("name=""update""  value=""Save""", html)
        Assert.Contains("name=""cancel""  value=""Cancel""", html)
    End Sub

    <Fact>
    Sub SaveReplacesTheBranchsTargetsForTheYear()
        Dim id = AddBranch(ThisYear, 1, 2, 3)
        Dim fields As New List(Of String) From {"update", "Save"}
        For i = 1 To 12
            fields.AddRange({"txtTarget" & i, CStr(i * 100)})
        Next
        Dim response = Post("?Action=update&shopID=" & id, OpenEdit(id), fields.ToArray())
        ' The client follows the page's redirect, so the final address shows where Save leads.
        Assert.Equal(PageUrl, response.RequestMessage.RequestUri.ToString())
        ' Expects 1=100.00 through 12=1200.00, with the old 1, 2, 3 gone.
        Assert.Equal(String.Join(",", Enumerable.Range(1, 12).Select(Function(i) i & "=" & i * 100 & ".00")), Targets(id))
    End Sub

    <Fact>
    Sub SaveLeavesAMonthWhoseBoxHoldsNoNumberWithoutATarget()
        Dim id = AddBranch(ThisYear, 1, 2, 3)
        ' Only months 1 to 3 are posted; abc and the empty box, like the months not posted, end
        ' with no row.
        Post("?Action=update&shopID=" & id, OpenEdit(id), "update", "Save", "txtTarget1", "5", "txtTarget2", "abc", "txtTarget3", "")
        Assert.Equal("1=5.00", Targets(id))
    End Sub

    <Fact>
    Sub CancelChangesNothing()
        Dim id = AddBranch(ThisYear, 7)
        ' Cancel with a changed box must keep the stored 7.
        Dim response = Post("?Action=update&shopID=" & id, OpenEdit(id), "cancel", "Cancel", "txtTarget1", "999")
        Assert.Equal(PageUrl, response.RequestMessage.RequestUri.ToString())
        Assert.Equal("1=7.00", Targets(id))
    End Sub

End Class
