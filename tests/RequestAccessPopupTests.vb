' The popup on the site that "./run test" starts, used as a browser does; its database file is PASSWORDS_DB.
Public Class RequestAccessPopupTests

    ''' <summary>
    ''' One client holds the cookie container, so the session cookie set by signin.aspx goes with
    ''' every later request. xUnit builds a new instance for each test, so each test starts with a
    ''' new session.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    ' Signs in as user 1 with these session values, which opens the popup.
    Private Function Open(query As String) As String
        ' The sign-in handler copies every query value into the session and redirects to the
        ' popup. The client follows the redirect, so the result is the popup's HTML.
        Return Client.GetStringAsync("signin.aspx?UserID=1&" & query).Result
    End Function

    ' Clicks Send Request with a reason and this recipient; it must land on the confirmation.
    Private Sub Send(page As String, sendTo As String)
        ' Collects the hidden fields whose names start with two underscores, such as the view
        ' state, so the server accepts the postback. The pattern expects the attributes in the
        ' order name, id, value.
        Dim fields = Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        fields("__EVENTTARGET") = "SubmitButton"
        fields("Reason") = "Audit"
        fields("SendRequestToComboBox") = sendTo
        Dim response = Client.PostAsync("requestaccesspopup.aspx", New FormUrlEncodedContent(fields)).Result
        ' Redirects are followed, so RequestUri here is the final page after the postback.
        Assert.Equal("/accessrequestsent.aspx", response.RequestMessage.RequestUri.AbsolutePath)
    End Sub

    ' The first row's values joined by "|", or "".
    Private Shared Function Sql(statement As String) As String
        Using db As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("PASSWORDS_DB")), command = db.CreateCommand()
            db.Open()
            command.CommandText = statement
            Dim reader = command.ExecuteReader()
            ' String.Join calls ToString on each value, so a NULL column (DBNull) shows as nothing
            ' between two bars.
            Return If(reader.Read(), String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(AddressOf reader.GetValue)), "")
        End Using
    End Function

    Private Shared Function Label(page As String, id As String) As String
        ' Gives "" when no span has this id, because a failed match yields an empty group.
        Return Regex.Match(page, "<span id=""" & id & """>([^<]*)</span>").Groups(1).Value
    End Function

    ' "value=text" for each entry of the send-to box: the first one first, the others in order.
    Private Shared Function Recipients(page As String) As String()
        Dim entries = Regex.Matches(page, "<option[^>]*value=""([^""]*)"">([^<]*)<").Select(Function(m) m.Groups(1).Value & "=" & m.Groups(2).Value)
        ' Only the entries after the first are sorted, so the test does not depend on the order
        ' the page lists administrators in.
        Return entries.Take(1).Concat(entries.Skip(1).Order()).ToArray()
    End Function

    <Fact>
    Public Sub OpensThePopupWithTheListsAdministratorsEachOnce()
        ' 11 by group, 12 by name, 13 both; 14 no administrator; 15 of another list.
        Sql("INSERT INTO UserAccounts VALUES (11, 'Al', 'Lee', ''), (12, 'Bo', 'Ray', ''), (13, 'Cy', 'Do', ''), (14, 'Di', 'Fu', ''), (15, 'Ed', 'Ng', '');
             INSERT INTO SecurityGroupsMembership VALUES (100, 11), (100, 13), (200, 14);
             INSERT INTO PasswordListsACL VALUES (1, 100, NULL, 'A'), (1, NULL, 12, 'A'), (1, NULL, 13, 'A'), (1, 200, NULL, 'M'), (2, NULL, 15, 'A')")
        ' User 13 is an administrator both through group 100 and by name, yet must appear once.
        ' User 14 holds only M through group 200, and user 15 administers list 2, so neither is
        ' offered.
        Dim page = Open("FirstName=Al&Surname=Lee&PasswordList=Servers&RA_PasswordListID=1&RA_PasswordID=5&RA_Title=Root&RA_Description=Main&RA_Permissions=V")
        ' With a nonzero password ID, the description shows in Description2 in parentheses, and
        ' Description1 stays empty.
        Assert.Equal({"Servers", "", "Root", "(Main)", "Al Lee"}, {"PasswordList", "Description1", "Title", "Description2", "UserName"}.Select(Function(id) Label(page, id)))
        Assert.Equal({"=All Password List Administrator(s)", "11=Al Lee (11)", "12=Bo Ray (12)", "13=Cy Do (13)"}, Recipients(page))
    End Sub

    <Fact>
    Public Sub StoresTheRequestForTheChosenAdministrator()
        Sql("INSERT INTO UserAccounts VALUES (21, 'Fe', 'Ku', ''); INSERT INTO PasswordListsACL VALUES (20, NULL, 21, 'A')")
        Send(Open("PasswordList=Web&RA_PasswordListID=20&RA_PasswordID=7&RA_Title=Admin&RA_Description=Portal&RA_Permissions=M"), "21")
        ' The final 1 is COUNT(*), proving exactly one row. The 1 before it is RequestedBy, the
        ' UserID that Open signs in with.
        Assert.Equal("20|Web|Portal|7|Admin|Audit|M|21|1|1", Sql("SELECT *, COUNT(*) FROM AccessRequests WHERE PasswordListID = 20"))
    End Sub

    <Fact>
    Public Sub RequestsTheWholeList()
        Dim page = Open("PasswordList=Web&RA_PasswordListID=30&RA_PasswordID=0&RA_Title=Old&RA_Description=Portal&RA_Permissions=A")
        ' Password ID 0 means the whole list, so Title reads "Not applicable" and the description
        ' moves to Description1.
        Assert.Equal({"(Portal)", "Not applicable", ""}, {"Description1", "Title", "Description2"}.Select(Function(id) Label(page, id)))
        ' An empty password ID is sent as password 0 with no title.
        Send(Open("RA_PasswordListID=31&RA_PasswordID=&RA_Description="), "")
        ' PasswordList and Permissions carry over from the first Open, because sign-in only
        ' overwrites the names it is given. The empty SendTo is the value of the
        ' all-administrators entry.
        Assert.Equal("31|Web||0||Audit|A||1", Sql("SELECT * FROM AccessRequests WHERE PasswordListID = 31"))
    End Sub

    <Fact>
    Public Sub OffersTheSecurityAdministratorsForAListWithoutAdministrators()
        ' List 40 has no ACL rows, so only the security administrators are offered.
        Assert.Equal({"=All Security Administrator(s)"}, Recipients(Open("RA_PasswordListID=40")))
    End Sub

    <Fact>
    Public Sub NamesTheAccessAskedFor()
        For Each code In {"V=View Access", "M=Modify Access", "A=Admin Access", "X=Unknown Access"}
            ' The first letter is the code, and the text after "=" is the label expected for it.
            Assert.Equal(code.Substring(2), Label(Open("RA_Permissions=" & code(0)), "Permissions"))
        Next
    End Sub

    <Fact>
    Public Sub EncodesTheSessionValuesItShows()
        ' Each value is URL-encoded markup, and the labels must come back HTML-encoded rather than
        ' as tags.
        Dim page = Open("FirstName=%3Cb%3E&Surname=%26&PasswordList=%3Ci%3E&RA_PasswordID=8&RA_Title=%3Cs%3E&RA_Description=%3Cu%3E")
        Assert.Equal({"&lt;i&gt;", "&lt;s&gt;", "(&lt;u&gt;)", "&lt;b&gt; &amp;"}, {"PasswordList", "Title", "Description2", "UserName"}.Select(Function(id) Label(page, id)))
        ' The encoded description kept in the session moves to Description1 once the password ID
        ' becomes 0.
        Assert.Equal("(&lt;u&gt;)", Label(Open("RA_PasswordID=0"), "Description1"))
    End Sub

    <Fact>
    Public Sub StoresNothingWithoutARequiredSessionValueButStillConfirms()
        Send(Open("RA_PasswordListID=70&RA_PasswordID=9&RA_Permissions=V"), "")
        ' This session lacks values such as PasswordList and Title, so no row is stored, yet Send
        ' has already checked that the confirmation page was reached.
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM AccessRequests WHERE PasswordListID = 70"))
    End Sub

    <Fact>
    Public Sub KeepsThePageUpAndWritesDebugInfoWhenTheQueryFails()
        ' Four levels up from the test output is the folder holding src, whose App_Data is where
        ' AddDebugInfoData writes. The earlier length limits the check to text added by this test.
        Dim log = Path.Combine(AppContext.BaseDirectory, "../../../../src/App_Data/DebugInfo.log")
        Dim before = If(File.Exists(log), File.ReadAllText(log).Length, 0)
        Dim page As String
        Sql("ALTER TABLE PasswordListsACL RENAME TO Aside")
        Try
            page = Open("PasswordList=Web&RA_PasswordListID=80")
        Finally
            ' Finally puts the table back even if the page request throws, so later tests see the
            ' normal schema.
            Sql("ALTER TABLE Aside RENAME TO PasswordListsACL")
        End Try
        Assert.Equal("Web", Label(page, "PasswordList"))
        Assert.Empty(Recipients(page))
        Assert.Contains("no such table: PasswordListsACL", File.ReadAllText(log).Substring(before))
    End Sub

    <Fact>
    Public Sub SendsAUserWhoIsNotSignedInToSignIn()
        Dim response = Client.GetAsync("requestaccesspopup.aspx").Result
        Assert.Equal(HttpStatusCode.Unauthorized, response.StatusCode)
        ' The popup redirects a session without UserID to sign-in, and the sign-in handler answers
        ' 401 because the query has no UserID. HttpUtility.UrlEncode writes the slash as a
        ' lower-case "%2f".
        Assert.Equal("/signin.aspx?ReturnUrl=%2frequestaccesspopup.aspx", response.RequestMessage.RequestUri.PathAndQuery)
    End Sub

End Class
