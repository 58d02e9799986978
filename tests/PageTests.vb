Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

' Drives the page as a browser does, over HTTP against the page that run.sh serves, on the schema's sample data.
Public Class PageTests

    ''' <summary>
    ''' The PORT variable picks the server port, or 8080 when it is unset.
    ''' </summary>
    Private Shared ReadOnly Root As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/hosts/addhoststofolder.aspx"
    ''' <summary>
    ''' Redirects are not followed, so tests can read each Location header, and the one client keeps
    ''' cookies across requests, which carries the signed-in session.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
    Private Response As HttpResponseMessage
    Private Html As String

    Public Sub New()
        ' xUnit builds a new instance per test, so each test starts with no tree view records and
        ' no saved grid settings.
        Sql("DELETE FROM treeviewstate; DELETE FROM gridsettings")
    End Sub

    Private Shared Function Sql(command As String) As List(Of Integer)
        Dim values As New List(Of Integer)
        ' Reads the first column of each row as an Int32, so a selecting command must return one
        ' integer column; a DELETE returns no rows and gives an empty list.
        Using connection As New NpgsqlConnection("Host=127.0.0.1;Database=hosts;Username=hosts;Password=hosts"), query As New NpgsqlCommand(command, connection)
            connection.Open()
            Using reader = query.ExecuteReader()
                While reader.Read()
                    values.Add(reader.GetInt32(0))
                End While
            End Using
        End Using
        Return values
    End Function

    Private Sub Send(request As Task(Of HttpResponseMessage))
        ' .Result blocks until the request completes, which keeps each test's requests in order.
        Response = request.Result
        Html = Response.Content.ReadAsStringAsync().Result
    End Sub

    Private Sub Open(Optional folder As Integer = 100, Optional signIn As Boolean = True)
        ' The sign-in reply is a redirect; only the session cookie it leaves in the client
        ' matters.
        If signIn Then Send(Client.PostAsync(New Uri(New Uri(Root), "/signin.ashx?ReturnUrl=/"), New FormUrlEncodedContent({KeyValuePair.Create("UserName", "tester")})))
        ' Opens the page the way the navigation tree does, for folder host id folder, which is 100
        ' by default.
        Send(Client.GetAsync(Root & "?NavigatedFrom=HostsNavTree&HostID=" & folder))
    End Sub

    ' Posts the form back with its hidden fields and the given name, value pairs.
    Private Sub PostBack(ParamArray fields() As String)
        ' Collects every hidden input in the form ASP.NET writes it (name, then id, then value),
        ' HTML-decoding values such as __VIEWSTATE so the postback carries the page state.
        Dim form = Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        ' fields pair up as name and value, overwriting or adding form entries; an odd count
        ' throws on the missing last value.
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Send(Client.PostAsync(Root, New FormUrlEncodedContent(form)))
    End Sub

    Private Function Listed(pattern As String) As String()
        Return Regex.Matches(Html, pattern).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Function GridHosts() As String()
        ' Matches the word in the cell that follows a cell ending in a self-closed tag, which is
        ' the select check box.
        Return Listed("/></td><td>(\w+)</td>")
    End Function

    Private Function OperatingSystems() As String()
        ' The operating systems render as check boxes that all share the control's name.
        Return Listed("name=""OperatingSystems"" value=""([^""]+)""")
    End Function

    <Fact>
    Public Sub OpensForTheFolderAfterSignIn()
        Open(signIn:=False)
        ' Without a session user the page sends the browser to sign-in.
        Assert.StartsWith("/signin.ashx?ReturnUrl=", Response.Headers.Location.OriginalString)
        Open(101)
        Assert.Contains("<select id=""Sites"" name=""Sites"" disabled><option value="""">-- All Site Locations --</option><option value=""0"">Internal</option>", Html)
        Assert.Contains("<option value=""2"" selected>Branch Office</option>", Html)
        Assert.Contains("<option value=""3"">Network Device</option>", Html)
        Assert.Equal({"Cisco IOS", "Linux", "Windows 11", "Windows Server"}, OperatingSystems())
        Assert.Equal({"web02", "ws03"}, GridHosts())
    End Sub

    <Fact>
    Public Sub SearchListsTheMatchingHosts()
        Open()
        ' Picking host type 1 posts back through the combo box first, then the search runs with
        ' the other filters.
        PostBack("__EVENTTARGET", "HostTypes", "HostTypes", "1")
        PostBack("__EVENTTARGET", "SearchButton", "HostName", "1", "OperatingSystems", "Linux", "AdditionalFilters$0", "on")
        Assert.Equal({"app01", "db01", "web01"}, GridHosts())
    End Sub

    <Fact>
    Public Sub PagingKeepsTheSearchFilter()
        Open()
        PostBack("__EVENTTARGET", "HostTypes", "HostTypes", "1")
        PostBack("__EVENTTARGET", "SearchButton")
        ' Page$2 is GridView's pager argument for the second page; the host type 1 filter must
        ' still apply there.
        PostBack("__EVENTTARGET", "RadGrid1", "__EVENTARGUMENT", "Page$2")
        Assert.Equal({"sql01", "web01"}, GridHosts())
    End Sub

    <Fact>
    Public Sub HostTypeNarrowsTheOperatingSystems()
        Open()
        PostBack("__EVENTTARGET", "HostTypes", "HostTypes", "3")
        Assert.Equal({"Cisco IOS"}, OperatingSystems())
        PostBack("__EVENTTARGET", "HostTypes", "HostTypes", "4")
        ' Host type 4 makes the page redirect to the record-not-found page.
        Assert.Equal("/error/recordnotfound.aspx", Response.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub GridLayoutActionIsSavedForTheNextOpening()
        Open()
        ' Value 0 is the save entry of the grid actions list: after it the list shows its prompt
        ' again, the grid shows 10 rows, and the next Open must load that size back from
        ' gridsettings.
        PostBack("__EVENTTARGET", "GridActionsComboBox", "GridActionsComboBox", "0")
        Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.');", Html)
        Assert.Contains("<option value=""Grid Layout Actions..."" selected>", Html)
        Assert.Equal(10, GridHosts().Length)
        Open()
        Assert.Equal(10, GridHosts().Length)
    End Sub

    <Fact>
    Public Sub NotesReachTheToolTipSanitized()
        Open()
        Assert.Contains("class=""toolTip"">Main <i>database</i></span>", Html)
        Assert.DoesNotContain("alert(1)", Html)
    End Sub

    <Fact>
    Public Sub AddsTheSelectedHostsToTheFolder()
        Open()
        PostBack("__EVENTTARGET", "AddButton")
        Assert.Contains("alert(""You did not select any Host records."");", Html)
        ' Names of the grid's select check boxes in row order; checking the first and third adds
        ' host ids 1 and 3.
        Dim boxes = Listed("name=""(RadGrid1\$[^""]+)""")
        PostBack("__EVENTTARGET", "AddButton", boxes(0), "on", boxes(2), "on")
        Assert.Contains("HostAdded('100');", Html)
        Assert.Equal({1, 3}, Sql("SELECT hostid FROM treeviewstate WHERE folderhostid = 100 ORDER BY hostid"))
    End Sub

    <Fact>
    Public Sub ReturnGoesBackToTheFolder()
        Open(101)
        PostBack("__EVENTTARGET", "ReturnButton")
        Assert.Equal("/hosts/folder.aspx", Response.Headers.Location.OriginalString)
        ' A bare GET without a folder query string still shows folder 101's site, so the page
        ' keeps that folder for the same client between requests.
        Send(Client.GetAsync(Root))
        Assert.Contains("<option value=""2"" selected>Branch Office</option>", Html)
    End Sub

End Class
