Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The pages as the web host that tests/run.sh starts serves them (TEST_WEB_URL), over the
''' host's database (WEB_ZONEDIAL_DB). Seed.aspx, served beside them, stands for the larger
''' program's pages that put values into the session.
''' </summary>
Public Class PageTests
    ''' <summary>
    ''' The host's own database file is rebuilt here, so the served pages and the test read and
    ''' write the same rows.
    ''' </summary>
    Private ReadOnly db As New TestDatabase(Environment.GetEnvironmentVariable("WEB_ZONEDIAL_DB"))
    ''' <summary>
    ''' Each test instance gets a new Browser and so a new cookie container, which means every test
    ''' starts without a session.
    ''' </summary>
    Private ReadOnly web As New Browser

    Public Sub New()
        db.SeedSite()
    End Sub

    <Fact>
    Public Sub PasswordReset_ShowsTheLicenceRefusalAndResetsFromTheSessionToken()
        ' The token in the query string alone only gets the licence refusal; the reset below takes
        ' its token from the session.
        web.Open("PasswordReset.aspx?token=abc")
        Assert.Contains("No valid licence was found for this site.", web.Body)

        ' The reset row and the session token carry the same count of seconds since 1970, so login
        ' and time match.
        Dim lSeconds As Long = DateDiff(DateInterval.Second, New Date(1970, 1, 1), Now)
        db.Exec("INSERT INTO tbl_PasswordReset (fLogin, fSeconds) VALUES ('alice', @p0)", lSeconds)
        web.Open("Seed.aspx?ThisToken=" & Uri.EscapeDataString("x;login:alice;time:" & lSeconds))
        web.Open("PasswordReset.aspx")
        ' Each post sends the image button's .x and .y values, which is how ASP.NET recognises an
        ' ImageButton click.
        web.Post("PasswordReset.aspx", "txtPassword", "abc", "txtPassword2", "abc", "ibtnSubmit.x", "1", "ibtnSubmit.y", "1")
        Assert.Contains("New password is too short", web.Body)
        web.Post("PasswordReset.aspx", "txtPassword", "abcd", "txtPassword2", "abce", "ibtnSubmit.x", "1", "ibtnSubmit.y", "1")
        Assert.Contains("Passwords do not match", web.Body)
        web.Post("PasswordReset.aspx", "txtPassword", "new-pass", "txtPassword2", "new-pass", "ibtnSubmit.x", "1", "ibtnSubmit.y", "1")
        ' On success no error label is rendered, the password is stored as typed, and the reset
        ' row is marked used.
        Assert.DoesNotContain("lblError", web.Body)
        Assert.Equal("new-pass", db.Scalar("SELECT fPassword FROM tbl_User WHERE fLogin = 'alice'"))
        Assert.Equal(True, db.Scalar("SELECT fUsed FROM tbl_PasswordReset"))

        ' The reset row is already used, so a second post with the same session token is refused.
        web.Post("PasswordReset.aspx", "txtPassword", "other", "txtPassword2", "other", "ibtnSubmit.x", "1", "ibtnSubmit.y", "1")
        Assert.Contains("Invalid or expired password reset link", web.Body)
        ' A token whose time is 7200 seconds earlier than the stored row is refused as well, and
        ' the password stays as set.
        web.Open("Seed.aspx?ThisToken=" & Uri.EscapeDataString("x;login:alice;time:" & lSeconds - 7200))
        web.Open("PasswordReset.aspx")
        web.Post("PasswordReset.aspx", "txtPassword", "other", "txtPassword2", "other", "ibtnSubmit.x", "1", "ibtnSubmit.y", "1")
        Assert.Contains("Invalid or expired password reset link", web.Body)
        Assert.Equal("new-pass", db.Scalar("SELECT fPassword FROM tbl_User WHERE fLogin = 'alice'"))
    End Sub

    <Fact>
    Public Sub ShowTenantInvoices_NeedsAWebSessionThenShowsTheRangeAndItsButtonsWork()
        ' A bad session redirects to the login page; Browser records Location instead of following
        ' it.
        web.Open("ShowTenantInvoices.aspx?sess=NONE")
        Assert.Equal("/mLogin.aspx", web.Location)

        ' The session row is created through Database_SQL in the same database file, then Seed
        ' puts its ID and page settings into the ASP.NET session.
        Dim sSession As String = New Database_SQL().createUserSession("U1", "")
        Dim sPage As String = "ShowTenantInvoices.aspx?sess=" & sSession
        web.Open("Seed.aspx?UserPK=U1&SessionID=" & sSession & "&InvoiceBeginDate=2026-11-01&InvoiceEndDate=2026-11-30" & _
                 "&EngineeringUser=True&UserIsAdministrator=True&RunCustomDLL=True&WholeInvoiceString=INVOICE-TEXT" & _
                 "&InvoiceFolderPath=" & Uri.EscapeDataString(IO.Path.GetTempPath()))
        web.Open(sPage)
        Assert.Equal(2, Regex.Matches(web.Body, "Invoices for Nov 1, 2026 to Nov 30, 2026").Count)
        Assert.Contains("btnRunDLL", web.Body)

        ' The hide-header button toggles: the first post hides the header buttons and shows the
        ' plus image, the second brings them back with the minus image.
        web.Post(sPage, "ibtnHideHeader.x", "1", "ibtnHideHeader.y", "1")
        Assert.DoesNotContain("btnDone", web.Body)
        Assert.Contains("img/plus.jpg", web.Body)
        web.Post(sPage, "ibtnHideHeader.x", "1", "ibtnHideHeader.y", "1")
        Assert.Contains("btnRunDLL", web.Body)
        Assert.Contains("img/minus.jpg", web.Body)

        web.Post(sPage, "btnViewAll", "View all")
        Assert.Contains("window.open('TenantInvoices.html'", web.Body)
        web.Post(sPage, "btnDone", "Done")
        Assert.Equal("/Landing_Page.aspx?sess=" & sSession, web.Location)
        ' The page is reopened before each further post, so the hidden fields that Browser sends
        ' back are current.
        web.Open(sPage)
        web.Post(sPage, "ibtnMainMenu.x", "1", "ibtnMainMenu.y", "1")
        Assert.Equal("/Landing_page.aspx?sess=" & sSession, web.Location)

        web.Open(sPage)
        ' Run DLL writes WholeInvoiceString to the file named by CUSTOM_INVOICE_FILE, then
        ' redirects to the confirmation page.
        web.Post(sPage, "btnRunDLL", "Run DLL")
        Assert.EndsWith("Show_Confirmation.aspx?sess=" & sSession, web.Location)
        Assert.Equal("INVOICE-TEXT", IO.File.ReadAllText(Environment.GetEnvironmentVariable("CUSTOM_INVOICE_FILE")))

        ' Logout drops each of the session's temp tables.
        db.Exec("CREATE TABLE tmptbl_A (x); CREATE TABLE tmptbl_B (x)")
        ' Seed stores the repeated TempTableList values as one array of names.
        web.Open("Seed.aspx?TempTableList=tmptbl_A&TempTableList=tmptbl_B")
        web.Open(sPage)
        web.Post(sPage, "btnLogout", "Logout")
        Assert.Equal("/mLogin.aspx", web.Location)
        ' Logout removes the session row and drops both temp tables.
        Assert.Equal(0L, db.Scalar("SELECT COUNT(*) FROM tbl_WebSessions"))
        Assert.Equal(0L, db.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'tmptbl_%'"))
    End Sub

    <Fact>
    Public Sub ConfirmDelete_ShowsTheHolidayAndConfirmDeletesItsRow()
        db.Exec("INSERT INTO tbl_Holidays VALUES ('H1', '2026-12-25 00:00:00', 'Christmas'), ('H2', '2027-01-01 00:00:00', 'New Year')")
        Dim sSession As String = New Database_SQL().createUserSession("U1", "")
        Dim sPage As String = "mConfirm_Delete.aspx?sess=" & sSession
        web.Open("Seed.aspx?UserPK=U1&SessionID=" & sSession)
        web.Open(sPage)
        ' With no ConfirmType in the session, the page sends the user back to the engineering
        ' overview.
        Assert.EndsWith("mEngineering_Overview.aspx?sess=" & sSession, web.Location)

        ' EditHolidayIndex 1 selects the second holiday in ArrayHolidays, so the prompt names New
        ' Year.
        web.Open("Seed.aspx?ConfirmType=Holiday&EditHolidayIndex=1&Holiday=H1|2026-12-25|Christmas&Holiday=H2|2027-01-01|New%20Year")
        web.Open(sPage)
        Assert.Contains("Confirm deletion of holiday ""New Year"" on 1/1/2027.", web.Body)
        ' Cancel returns to the holiday editor without deleting.
        web.Post(sPage, "ibtnCancel.x", "1", "ibtnCancel.y", "1")
        Assert.EndsWith("mEdit_Holidays.aspx?sess=" & sSession, web.Location)
        Assert.Equal(2L, db.Scalar("SELECT COUNT(*) FROM tbl_Holidays"))

        web.Open(sPage)
        web.Post(sPage, "ibtnConfirm.x", "1", "ibtnConfirm.y", "1")
        Assert.EndsWith("mEdit_Holidays.aspx?sess=" & sSession, web.Location)
        ' Confirm deletes only H2's row.
        Assert.Equal("H1", db.Scalar("SELECT group_concat(fPK) FROM tbl_Holidays"))
    End Sub
End Class

''' <summary>
''' One visitor: keeps the session cookie, reports a redirect instead of following it, and posts
''' the last page's hidden fields back with a form.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' Shared by every request, so the session cookie from one response goes with the next.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer
    ''' <summary>
    ''' Location and Body come from the last response; Post reads hidden fields from Body, so a page
    ''' must be opened first.
    ''' </summary>
    Public Location As String
    Public Body As String

    Public Sub Open(ByVal sPath As String)
        Send(sPath, Nothing)
    End Sub

    Public Sub Post(ByVal sPath As String, ParamArray fields() As String)
        Dim sForm As New Text.StringBuilder
        ' Only hidden inputs written with type, name, id and value in this order are matched;
        ' values are HTML-decoded, then URL-escaped, while names are sent as they are.
        For Each m As Match In Regex.Matches(Body, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            sForm.Append(m.Groups(1).Value & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(m.Groups(2).Value)) & "&")
        Next
        ' fields must hold name and value pairs, taken two at a time.
        For i As Integer = 0 To fields.Length - 1 Step 2
            sForm.Append(fields(i) & "=" & Uri.EscapeDataString(fields(i + 1)) & "&")
        Next
        Send(sPath, sForm.ToString)
    End Sub

    Private Sub Send(ByVal sPath As String, ByVal sForm As String)
        Dim request As HttpWebRequest = WebRequest.Create(Environment.GetEnvironmentVariable("TEST_WEB_URL") & sPath)
        request.CookieContainer = cookies
        ' Redirects are not followed, so tests can check Location.
        request.AllowAutoRedirect = False
        If sForm IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Using writer As New IO.StreamWriter(request.GetRequestStream)
                writer.Write(sForm)
            End Using
        End If
        ' GetResponse throws WebException for an error status, so a failing page ends the test at
        ' this call.
        Using response As HttpWebResponse = request.GetResponse, reader As New IO.StreamReader(response.GetResponseStream)
            Location = response.Headers("Location")
            Body = reader.ReadToEnd
        End Using
    End Sub
End Class
