' Drives the running site (./site.sh test) over HTTP as a browser does; one client is one session
Public Class AuthAnvilTests

    Const Page As String = "/logins/forms/authanvil.aspx"
    ''' <summary>
    ''' Paths are relative to the test run's working folder and climb four levels to the repository.
    ''' </summary>
    Const DataFile As String = "../../../../src/App_Data/Data.xml"
    Const MailFolder As String = "../../../../src/App_Data/Mail"

    ''' <summary>
    ''' Redirects are not followed, so each Location header can be asserted directly.
    ''' </summary>
    Private client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://localhost:8080")}
    Private html As String

    ' A GET, or with fields a postback of the last page's form; returns where it redirects
    Private Function Send(Path As String, ParamArray Fields() As String) As String
        ' Collects the hidden ASP.NET fields, such as the view state, from the last page;
        ' appending an empty string turns a missing page into no matches.
        Dim form = Regex.Matches(html & "", "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        For i = 0 To Fields.Length - 1 Step 2
            form(Fields(i)) = Fields(i + 1)
        Next
        ' With no fields this is a GET; otherwise it posts the collected form with the given name
        ' and value pairs laid over it.
        Dim response = If(Fields.Length = 0, client.GetAsync(Path).Result, client.PostAsync(Path, New FormUrlEncodedContent(form)).Result)
        html = response.Content.ReadAsStringAsync().Result
        ' Returns Nothing when the response is not a redirect.
        Return response.Headers.Location?.ToString()
    End Function

    Private Function Status() As String
        Return Regex.Match(html, "id=""StatusLabel""[^>]*>([^<]*)").Groups(1).Value
    End Function

    Private Sub SignIn()
        Send("/logins/forms/login.aspx")
        ' The first GET supplies the view state; valid credentials must redirect to the token
        ' page, and the final GET loads its form for later postbacks.
        Assert.Equal(Page, Send("/logins/forms/login.aspx", "UserName", "jsmith", "Password", "Passw0rd!", "LoginButton", "Login"))
        Send(Page)
    End Sub

    Private Function Logon(Passcode As String, Optional Username As String = "jsmith") As String
        ' Posting __EVENTTARGET as LogonButton makes the server raise that control's event.
        Return Send(Page, "Username", Username, "Passcode", Passcode, "__EVENTTARGET", "LogonButton")
    End Function

    ' Signs in with values of the data changed for this session only
    Private Sub SignIn(ParamArray Changes() As String)
        Dim saved = File.ReadAllText(DataFile)
        Dim data = XDocument.Parse(saved)
        For i = 0 To Changes.Length - 1 Step 2
            ' Changes the first attribute of that name on any child of the root, either Settings
            ' or a User.
            data.Root.Elements.Attributes(Changes(i)).First().Value = Changes(i + 1)
        Next
        data.Save(DataFile)
        Try
            SignIn()
        Finally
            ' Settings are copied into the session when it starts, so the change stays with this
            ' client even after the file is restored.
            File.WriteAllText(DataFile, saved)
        End Try
    End Sub

    <Fact>
    Public Sub OpenPage()
        Assert.Equal("/logins/forms/login.aspx", Send(Page))
        SignIn()
        Assert.Contains("<span id=""DialogTitleLabel"">AuthAnvil Login</span>", html)
        Assert.Contains("value=""jsmith"" name=""Username"" disabled=""disabled""", html)
    End Sub

    <Fact>
    Public Sub RightPasscode()
        Dim start = Now
        SignIn()
        ' A successful logon redirects to the site root, audits the success and stamps
        ' LastLoginDate no earlier than the test start.
        Assert.Equal("/", Logon("1234567890"))
        Dim data = XDocument.Load(DataFile)
        Assert.Equal("Login Attempt Succeeded", data.Root.<Audit>.Last().@Activity)
        Assert.True(Date.Parse(data.Root.<User>.@LastLoginDate) >= start)
    End Sub

    <Fact>
    Public Sub WrongPasscodes()
        ' With the username editable and set to jdoe, the default jsmith logon fails without
        ' redirecting.
        SignIn("AuthAnvilUsernameReadOnly", "False", "AuthAnvilUsername", "jdoe")
        Assert.Null(Logon("1234567890"))
        Dim mails = Directory.GetFiles(MailFolder).Length
        ' The second failure adds one mail file and ends the audit log with a failed attempt.
        Assert.Null(Logon("0000", "jdoe"))
        Assert.Equal("Status: Incorrect Username or Passcode", Status())
        Assert.Equal(mails + 1, Directory.GetFiles(MailFolder).Length)
        Assert.Equal("Failed Login Attempt", XDocument.Load(DataFile).Root.<Audit>.Last().@Activity)
        ' The third failure redirects to the lockout page, and from then on so does a plain
        ' request.
        Assert.Equal("/error/bruteforcelockout.aspx", Logon("0000", "jdoe"))
        Assert.Equal("/error/bruteforcelockout.aspx", Send(Page))
    End Sub

    <Fact>
    Public Sub BlankFieldsThenStatusReset()
        SignIn("AuthAnvilUsernameReadOnly", "False")
        Logon("1234567890", "")
        Assert.Equal("Status: Username cannot be blank.", Status())
        Logon("")
        ' The message outlasts five timer postbacks and is replaced by the sixth.
        For tick = 1 To 6
            Assert.Equal("Status: Passcode cannot be blank.", Status())
            Send(Page, "__EVENTTARGET", "Timer1")
        Next
        Assert.Equal("Status: Awaiting Login", Status())
    End Sub

    <Fact>
    Public Sub ServerUnreachable()
        ' Nothing listens on port 1, so the status shows the refused connection's message.
        SignIn("AuthAnvilURL", "https://localhost:1/TokenValidator.asmx")
        Logon("1234567890")
        Assert.Contains("Connection refused", Status())
    End Sub

End Class
