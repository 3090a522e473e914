Imports System.Data.OleDb
Imports System.IO
Partial Class PasswordReset
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared by the submit handler, which opens it for the reset queries, and by login(), which
    ''' closes and disposes it in its Finally block.
    ''' </summary>
    Private formDB_Connection As New OleDbConnection
    ''' <summary>
    ''' Set from the token's login field in ibtnSubmit_Click before login() runs, so login()
    ''' authenticates the same account whose password was just changed.
    ''' </summary>
    Dim thisLogin As String = ""
    Dim thistoken As String = ""
    Dim sSQL As String = ""

    ''' <summary>
    ''' A failed license check shows the licensing message and returns before the query string is
    ''' read, so Session("ThisToken") is never set and the submit handler then does nothing.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim iKey, iValue As Integer
        Dim sKeys(), sValues() As String
        Dim InputParams As System.Collections.Specialized.NameValueCollection
        Dim key As String = ""
        Dim thisValue As String = ""
        Dim sError As String = ""
        Dim sUser As String = ""
        Dim ZoneDial_Licensing As New Licensing_DLL.ZoneDial_Licensing
        Dim Message As String = ""
        Dim sReset As String = ""
        Dim LicenseType As String = Nothing
        Dim ReportsIncluded As Boolean = False

        ' Both entries are cleared on every load, so a failed license check leaves LicenseStatus
        ' empty and login() skips authentication entirely.
        Session("LicenseStatus") = ""
        Session("SessionID") = ""

        Dim isDemo As Boolean = False
        Dim warning As String = Nothing
        If (ZoneDial_Licensing.checkLicense(False, 4, Message, LicenseType, isDemo, warning, ReportsIncluded) = False) Then
            lblError.Text = Message
            lblError.Visible = True
            Exit Sub
        End If
        Session("LicenseStatus") = "OK"
        Session("CustomerName") = ZoneDial_Licensing.CustomerName
        Session("LicenseType") = LicenseType
        lblError.Visible = False

        InputParams = Request.QueryString
        sKeys = InputParams.AllKeys
        ' Each key and value is HTML-encoded before use, and for a key with several values only
        ' the last one survives in thisValue.
        For iKey = 0 To sKeys.GetUpperBound(0)
            key = Server.HtmlEncode(sKeys(iKey)) & ""
            sValues = InputParams.GetValues(iKey)
            For iValue = 0 To sValues.GetUpperBound(0)
                thisValue = Server.HtmlEncode(sValues(iValue))
            Next
            ' Matching is case-insensitive, and "token" and "rpwd" both feed sReset, so whichever
            ' appears later in the query string wins.
            Select Case key.ToLower
                Case "error"
                    sError = thisValue
                Case "user"
                    sUser = thisValue
                Case "token"
                    sReset = thisValue
                Case "rpwd"
                    sReset = thisValue
            End Select
        Next

        ' Parsing still runs on postbacks, but the error label and token lookup happen only on the
        ' first request, so the token saved then is what the button click reads.
        If Page.IsPostBack Then Exit Sub

        ' An empty SessionID tells login() that it must call auth_User rather than reuse an
        ' existing session.
        Session("SessionID") = ""

        If sError <> "" Then
            If sError.ToLower = "invalid" Then
                lblError.Visible = True
            Else
                lblError.Visible = False
            End If
        End If

        If sReset <> "" Then
            thistoken = ZoneDial_Licensing.getToken(sReset)
            ' Any token text containing "invalid" in any letter case is treated as a rejection,
            ' and the stale session token is removed so a later submit exits at once.
            If thistoken.ToLower.IndexOf("invalid") = -1 Then
                Session("ThisToken") = thistoken
            Else
                Session.Remove("ThisToken")
                lblError.Text = "Link is expired or invalid, please try again"
                lblError.Visible = True
            End If
        End If

    End Sub
    Private Sub login()
        Dim bSuccess As Boolean = False
        Try
            If Session("LicenseStatus") = "OK" Then
                If Session("SessionID") = "" Then
                    ' auth_User receives the session entries, thisLogin and the trimmed new
                    ' password; an empty return value means the credentials were rejected, and the
                    ' page stops with a message and no redirect.
                    Dim sCustomerID As String = auth_User(formDB_Connection, Session("UserName"), Session("TenantName"), Session("UserPK"), Session("SessionID"), Session("ActivityPK"), thisLogin, txtPassword.Text.Trim, Session("TenantPK"), Session("TenantAddressPK"), Session("UserIsAdministrator"), Session("IsSupervisoryTenant"), "")
                    If sCustomerID = "" Then
                        'login failed
                        lblError.Text = "Invalid login/password"
                        lblError.Visible = True
                        Exit Sub
                    End If
                End If

                ' The supervisory flag is used directly as a Boolean, so this only runs when
                ' auth_User or an earlier step has stored a value that converts to one.
                If Session("IsSupervisoryTenant") Then
                    Session("RootTenantPK") = Session("TenantPK")
                End If
                Session("OriginalLoginUserPK") = Session("UserPK")
                Session("WebURL") = ""
                Session("AccessPhoneNumber") = ""

                bSuccess = True
                ' Mobile landing is chosen only when MobileLicenseOK is present and true and the
                ' device is mobile or MobilePreferred is set; every other case goes to
                ' Landing_page.aspx with the session ID in the query string.
                If Session("MobileLicenseOK") IsNot Nothing Then
                    If Session("MobileLicenseOK") Then
                        If Request.Browser.IsMobileDevice Or Session("MobilePreferred") Then
                            ' Passing False leaves the response running, so the Finally block
                            ' below still executes after the redirect is queued.
                            Response.Redirect("mLanding_page.aspx?sess=" & Session("SessionID"), False)
                        Else
                            Response.Redirect("Landing_page.aspx?sess=" & Session("SessionID"), False)
                        End If
                    Else
                        Response.Redirect("Landing_page.aspx?sess=" & Session("SessionID"), False)
                    End If
                Else
                    Response.Redirect("Landing_page.aspx?sess=" & Session("SessionID"), False)
                End If
            End If
        Catch ex As Exception

            ' Exception details go to the session only when that debug file exists on the server;
            ' otherwise a fixed generic message with a blank stack trace is shown on the error
            ' page.
            If File.Exists("C:\ZoneDial\Debug_WEB.txt") Then
                Session("CurrentError") = ex.Message
                Session("StackTrace") = ex.StackTrace
            Else
                Session("CurrentError") = "Error processing page (#1001)"
                Session("StackTrace") = " "
            End If

            If Request.Browser.IsMobileDevice Or Session("MobilePreferred") Then
                Response.Redirect("mApplicationError.aspx", False)
            Else
                Response.Redirect("ApplicationError.aspx", False)
            End If
        Finally
            formDB_Connection.Close()
            formDB_Connection.Dispose()
            ' The page object is disposed only after a successful redirect, and the connection is
            ' closed and disposed on every path.
            If bSuccess Then
                MyBase.Dispose()
            End If
        End Try

    End Sub

    Protected Sub ibtnSubmit_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnSubmit.Click
        ' Runs only when Page_Load accepted a token on the initial request; otherwise the click is
        ' ignored silently.
        If Session("ThisToken") Is Nothing Then Exit Sub

        Dim bInvalid As Boolean = False
        Dim dtRecords As DataTable
        Dim ds As DataSet
        Dim adapter As OleDbDataAdapter

        lblError.Text = ""
        lblError.Visible = False

        Dim sParms() As String
        Dim sKV() As String
        thistoken = Session("ThisToken")
        ' Three or more ";"-separated parts are needed. Part 1 is "name:login" and part 2 is
        ' "name:seconds". For example, "a;L:bob;T:5000" yields login "bob" and seconds 5000. Fewer
        ' parts fall through with no message shown.
        sParms = thistoken.Split(";")
        If sParms.Length > 2 Then
            sKV = sParms(1).Split(":")
            Dim sData() As String
            sData = sParms(2).Split(":")
            If sKV Is Nothing Or sData Is Nothing Then
                bInvalid = True
            Else
                If sKV.Length < 2 Or sData.Length < 2 Then
                    bInvalid = True
                ElseIf Not IsNumeric(sData(1)) Then
                    bInvalid = True
                End If
                If Not bInvalid Then
                    thisLogin = sKV(1)

                    'does token match?

                    Dim RefDate As DateTime = New Date(1970, 1, 1)
                    ' Seconds elapsed since 1970-01-01 by the server's local clock. If
                    ' elapsedSeconds is 8000, the token's 5000 differs by 3000 and is accepted. A
                    ' value of 4000 differs by 4000 and is rejected. The check uses Math.Abs, so a
                    ' timestamp that far in the future is rejected as well.
                    Dim elapsedSeconds As Long = DateDiff(DateInterval.Second, RefDate, Now)
                    If Math.Abs(elapsedSeconds - CLng(sData(1))) > 3600 Then
                        bInvalid = True
                    Else
                        ' Length is measured on trimmed text, the match below compares both boxes
                        ' as typed, and the trimmed text is what gets stored.
                        If txtPassword.Text.Trim.Length < 4 Then
                            lblError.Text = "New password is too short, must be at least 4 characters"
                            lblError.Visible = True
                        ElseIf txtPassword.Text = txtPassword2.Text Then
                            openConnection(formDB_Connection)

                            Try
                                'check if previously sent

                                sSQL = "SELECT fSeconds FROM tbl_PasswordReset WHERE fUsed = " & CInt(True) & " AND fLogin = ? AND fSeconds = " & sData(1)
                                adapter = New OleDbDataAdapter(sSQL, formDB_Connection)
                                adapter.SelectCommand.Parameters.AddWithValue("@fLogin", thisLogin)
                                ds = New DataSet()
                                adapter.Fill(ds)
                                dtRecords = New DataTable
                                dtRecords = ds.Tables(0)
                                If dtRecords.Rows.Count > 0 Then
                                    bInvalid = True
                                Else
                                    ' The token row is marked used before the password changes, so
                                    ' a repeated submit of the same link hits the check above.
                                    sSQL = "UPDATE tbl_PasswordReset SET fUsed = " & "'" & CInt(True) & "'" & " WHERE fLogin = ?" & " AND fSeconds = " & sData(1)
                                    Dim command As New Data.OleDb.OleDbCommand(sSQL)
                                    command.Connection = formDB_Connection
                                    command.Parameters.AddWithValue("@fLogin", thisLogin)
                                    command.ExecuteNonQuery()
                                    sSQL = "UPDATE tbl_User SET fPassword = ? WHERE fLogin = ?"
                                    command = New Data.OleDb.OleDbCommand(sSQL)
                                    command.Connection = formDB_Connection
                                    command.Parameters.AddWithValue("@fPassword", txtPassword.Text.Trim)
                                    command.Parameters.AddWithValue("@fLogin", thisLogin)
                                    command.ExecuteNonQuery()

                                    ' login() signs the user in with the new password and
                                    ' redirects. It also closes and disposes the connection
                                    ' itself.
                                    login()

                                End If
                            Finally
                                ' After login(), which closes and disposes it itself, this does nothing.
                                formDB_Connection.Close()
                            End Try
                        Else
                            lblError.Text = "Passwords do not match"
                            lblError.Visible = True
                        End If

                    End If

                End If
            End If
        End If

        ' One message covers a malformed token, an expired timestamp and an already-used link.
        If bInvalid Then
            lblError.Text = "Invalid or expired password reset link, please try again"
            lblError.Visible = True
        End If
    End Sub

End Class
