Imports System.ServiceModel
Imports System.Net
Imports System.Web
Imports Telerik.Web.UI
Imports System.Drawing

''' <summary>
''' Page for signing in with a username and an AuthAnvil passcode. The first GET checks the session
''' and routes the user, then fills the page from session values. A click validates the input and
''' calls the AuthAnvil SOAP service. Timer1 clears error messages after six ticks.
''' </summary>
Public Class logins_forms_authanvil
    Inherits System.Web.UI.Page

    Protected WithEvents litHead As System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock1 As RadCodeBlock
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As RadScriptManager
    ''' <summary>
    ''' Enabled whenever a status message is shown, so that Timer1_Tick can put the label back to
    ''' its idle text.
    ''' </summary>
    Protected WithEvents Timer1 As System.Web.UI.Timer
    Protected WithEvents RadAjaxManager1 As RadAjaxManager
    Protected WithEvents DialogTitleLabel As System.Web.UI.WebControls.Label
    Protected WithEvents Logo As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents LoginLabel As System.Web.UI.WebControls.Label
    Protected WithEvents Username As System.Web.UI.WebControls.TextBox
    Protected WithEvents Passcode As System.Web.UI.WebControls.TextBox
    Protected WithEvents LogonButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents StatusLabel As System.Web.UI.WebControls.Label
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' All setup runs only on the first GET; postbacks keep control state through view state.
        If Not Page.IsPostBack Then

            Session.Timeout = 1440 ' Setting this session variable here because if it set in web.config, then switching between AD/No AD causes problems
            Dim css As String = Environment.NewLine & Passwordstate.Common.ReturnCSSStyling()

            If Session("BackgroundFileName") IsNot Nothing AndAlso Session("BackgroundFileName") <> "" Then
                Dim background As String = "<style type=""text/css"">body { background: url('/images/logos/" & Session("BackgroundFileName") & "') no-repeat center center fixed; -webkit-background-size: cover; -moz-background-size: cover; -o-background-size: cover; background-size: cover; }</style>"
                css += background
            End If

            litHead.Text = css


            ' In VB a missing session value equals "", so a session without a build number is also
            ' sent to the site root.
            If Session("BuildNo") = "" Then
                Response.Redirect("/")
            End If

            ' A missing value compares equal to False here, so the user must first pass the forms
            ' login page.
            If Session("InitialFormsAuthOkay") = False Then
                Response.Redirect("/logins/forms/login.aspx")
            End If


            Page.Title = HttpUtility.HtmlEncode(Session("PageTitle"))
            DialogTitleLabel.Text = HttpUtility.HtmlEncode(Session("DialogTitle"))


            ' When the file name is empty, the logo keeps whatever src the markup gives it.
            If Session("DialogLogoFileName").ToString <> "" Then
                Logo.Attributes("src") = "/images/logos/" & Session("DialogLogoFileName").ToString()
            End If


            ' The page-routing check only runs when IPAddressValid is not "False".
            If Session("IPAddressValid") = "False" Then
            Else
                CheckCorrectAuthenticationPage()
            End If

            ' Lockout is checked before the form is shown. For example, with BruteForceAttempts 3
            ' and LoginFailureCount 3, the user goes straight to the lockout page.
            If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
            End If

            LoginLabel.Text = "Please enter your Username and Passcode below (Passcode = PIN + One Time Password)."

            ' Called before the auto-populate check below reads the AuthAnvil session values.
            Passwordstate.Authenticate.QueryAuthAnvilUsername()
            If Session("AuthAnvilUsernameAutoPop") = True Then
                If Session("AuthAnvilUsernameReadOnly") = "True" Then
                    Username.Enabled = False
                End If
                Username.Text = Session("AuthAnvilUsername").ToString()
            End If

            ' Focus goes to the first empty field, which is the passcode when the username was
            ' filled in.
            If Username.Text <> "" Then
                Passcode.Focus()
            Else
                Username.Focus()
            End If

        End If

    End Sub


    ''' <summary>
    ''' Sends the user to the login page that matches the configured option code and keeps the
    ''' current query string. Option "12" stays on this page, and so does any code not listed.
    ''' Redirect with True ends the response at once.
    ''' </summary>
    Public Sub CheckCorrectAuthenticationPage()

        Select Case CStr(Session("AuthenticateUsingOption"))

            Case "5"
                HttpContext.Current.Response.Redirect("/logins/forms/google.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "6"
                HttpContext.Current.Response.Redirect("/logins/forms/securid.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "7"
                HttpContext.Current.Response.Redirect("/logins/forms/scramble.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "10"
                HttpContext.Current.Response.Redirect("/logins/forms/temppincode.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "12"
                Exit Select

            Case "14"
                HttpContext.Current.Response.Redirect("/logins/forms/duo.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "16"
                HttpContext.Current.Response.Redirect("/logins/forms/safenet.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "18"
                HttpContext.Current.Response.Redirect("/logins/otp.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "19"
                HttpContext.Current.Response.Redirect("/default.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "21"
                HttpContext.Current.Response.Redirect("/logins/radius.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

            Case "23"
                HttpContext.Current.Response.Redirect("/logins/yubikey.aspx?" & HttpContext.Current.Request.QueryString.ToString(), True)

        End Select

    End Sub

    Protected Sub LogonButton_Click(sender As Object, e As System.EventArgs) Handles LogonButton.Click

        ' The head is rebuilt with the base styling only, so the background rule added on first
        ' load is not part of it after a click.
        If Session("ADAnonymousEnabled") <> True Then
            Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = Environment.NewLine & Passwordstate.Common.ReturnCSSStyling()
        End If

        StatusLabel.Text = "Status: Awaiting Login"
        StatusLabel.ForeColor = Drawing.Color.FromArgb(119, 119, 119)

        ' The timer is stopped and the counter reset so that any new message stays up for six full
        ' ticks from this click.
        Timer1.Enabled = False
        Session("Counter") = 0

        If Username.Text = "" Then
            StatusLabel.Text = "Status: Username cannot be blank."
            StatusLabel.ForeColor = Drawing.Color.Red
            Timer1.Enabled = True
        ElseIf Passcode.Text = "" Then
            StatusLabel.Text = "Status: Passcode cannot be blank."
            StatusLabel.ForeColor = Drawing.Color.Red
            Timer1.Enabled = True
        Else
            AuthenticateAuthAnvil()
        End If

    End Sub

    Public Sub AuthenticateAuthAnvil()

        ' The URI is built outside the Try, so an error parsing the session URL is not caught
        ' below.
        Dim uri As New Uri(Session("AuthAnvilURL"))

        Try
            Dim binding As New BasicHttpBinding()
            ' Transport mode means the SOAP client needs an https address.
            binding.Security.Mode = BasicHttpSecurityMode.Transport

            Dim wreq As HttpWebRequest
            ' A plain GET checks that the service URL is reachable before the SOAP call.
            ' GetResponse throws on error status codes, so those end in the Catch with their
            ' message. The response is closed before the client is created.
            wreq = DirectCast(WebRequest.Create(uri), HttpWebRequest)
            Dim wresp As HttpWebResponse = DirectCast(wreq.GetResponse(), HttpWebResponse)

            If wresp.StatusCode = HttpStatusCode.OK Then
                wresp.Close()

                Dim client As New AuthAnvil.TokenValidatorSoapClient(binding, New EndpointAddress(uri))
                client.Endpoint.ListenUri = uri


                ' AndAlso short-circuits: if the typed username differs from
                ' Session("AuthAnvilUsername"), the service is never called and the failure branch
                ' runs.
                If Username.Text = Session("AuthAnvilUsername") AndAlso client.Authenticate(Username.Text, Passcode.Text, Session("AuthAnvilTokenType"), Session("AuthAnvilSiteID")) = True Then

                    Session("Authenticated") = "True"
                    Session("LoginFailureCount") = 0

                    ' After success, the AD details and system settings are loaded and the login
                    ' is audited with the client IP. Only then is the last login date updated and
                    ' the user redirected.
                    Passwordstate.Authenticate.QueryADAuthenticationDetails(Session("UserID"), False, True)
                    Passwordstate.SystemSetting.QuerySystemSettings()
                    Passwordstate.Audit.AddAuditing("Login Attempt Succeeded", "Successful 'AuthAnvil Authentication' login for UserID '" & Session("UserID") & "' from the IP Address '" & Passwordstate.Common.GetIPAddress() & "'.", 0, 0)
                    Passwordstate.User.UpdateLastLoginDate(Session("UserID"))

                    ' With no query string the user goes to the root. Otherwise the query string
                    ' is forwarded to default.aspx.
                    If Request.QueryString.ToString() = "" Then
                        Response.Redirect("/")
                    Else
                        Response.Redirect("/default.aspx?" & Request.QueryString.ToString())
                    End If


                Else

                    ' Clearing the flag makes sure a failed attempt leaves the session
                    ' unauthenticated.
                    Session("Authenticated") = ""
                    Session("HomePage_Records") = Nothing 'If we ever have to log in again via this form, flush this session variable to ensure we re-populate it correctly
                    StatusLabel.Text = "Status: Incorrect Username or Passcode"
                    StatusLabel.ForeColor = Drawing.Color.Red
                    Passwordstate.Authenticate.SendFailedLoginAttemptAlert(Session("UserID"), "AuthAnvil Authentication")

                    ' This method never increments the failure count itself. The count is read
                    ' again after the alert call, and the user is locked out once it reaches the
                    ' threshold.
                    If Session("LoginFailureCount") >= Session("BruteForceAttempts") Then
                        HttpContext.Current.Response.Redirect("/error/bruteforcelockout.aspx", True)
                    End If

                    Timer1.Enabled = True

                End If
            Else

                'This should never happen - but just in case
                StatusLabel.Text = "Status: AuthAnvil Server Unavailable"
                StatusLabel.ForeColor = Drawing.Color.Red
                Timer1.Enabled = True

            End If

        Catch ex As System.Exception

            ' Any exception's message is shown as the status text, and the timer is started to
            ' clear it.
            StatusLabel.Text = ex.Message
            StatusLabel.ForeColor = Drawing.Color.Red
            Timer1.Enabled = True

        End Try

    End Sub


    ''' <summary>
    ''' Each tick adds one to the session counter. Only an exact value of 6 resets the label, stops
    ''' the timer and sets the counter back to 0. For example, after a click sets 0, ticks bring it
    ''' to 1 through 6, and the reset happens on the sixth tick.
    ''' </summary>
    Protected Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        Session("Counter") = Session("Counter") + 1

        If Session("Counter") = 6 Then
            StatusLabel.Text = "Status: Awaiting Login"
            StatusLabel.ForeColor = Drawing.Color.FromArgb(119, 119, 119)
            Timer1.Enabled = False
            Session("Counter") = 0
            Passcode.Focus()
        End If

    End Sub

End Class
