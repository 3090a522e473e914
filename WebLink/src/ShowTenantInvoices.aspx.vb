' Shows the tenant invoices for a date range stored in session state, checking the session on
' every load and logging the user out if the check fails. ASP.NET runs Page_Load before any button
' handler, so every click is covered by the session check. The header buttons redirect to the
' landing page, log out, open the generated invoice page in a new window, or run the custom
' invoice module and go to the confirmation page. The run button and its label appear only for
' users who are both engineering users and administrators, and then only when the session flag for
' running the custom DLL is set.
Partial Class ShowTenantInvoices
    Inherits System.Web.UI.Page


    Dim thisSessionID As String
    Dim myDBmanager As New DatabaseManager
    Dim mySessionManager As New SessionManagement
    Dim DB_Layer As New Database_SQL
    Dim formDB_Connection As New OleDb.OleDbConnection

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Start of code segment that appears in all main section web forms. 
        mySessionManager.getPageParameters(Server, Request, thisSessionID)
        ' The session ID from the request must validate against the user key in session. If it
        ' does, the active time is refreshed to keep the session alive.
        If DB_Layer.validateSession(thisSessionID, Session("UserPK")) = False Then
            mySessionManager.Logout_User(Session, Response)
            Me.Dispose()
        Else
            DB_Layer.updateActiveTime(thisSessionID)
        End If
        'End of code segment that appears in all main section web forms.
        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If Not Page.IsPostBack Then
            ' Visibility is set only on the first load, and view state carries it across
            ' postbacks, so the hide/show toggle below is not overwritten on later requests.
            If Session("EngineeringUser") And Session("UserIsAdministrator") Then
                btnRunDLL.Visible = Session("RunCustomDLL")
                lblContext0.Visible = Session("RunCustomDLL")
            Else
                btnRunDLL.Visible = False
                lblContext0.Visible = False
            End If
        End If

        ' This runs on every request, so the title and label always match the current session
        ' dates, shown as abbreviated month, day and four-digit year.
        Page.Title = "Invoices for " & Format(Session("InvoiceBeginDate"), "MMM d, yyyy") & " to " & Format(Session("InvoiceEndDate"), "MMM d, yyyy")
        lblDateRange.Text = "Invoices for " & Format(Session("InvoiceBeginDate"), "MMM d, yyyy") & " to " & Format(Session("InvoiceEndDate"), "MMM d, yyyy")

    End Sub

    Private Sub btnDone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDone.Click
        Try
            Dim fullRedirectPath As String = ""
            ' The landing page path is built relative to the current request path and carries the
            ' session ID and the default-website setting.
            fullRedirectPath = Utilities.buildNeutralRedirectPath(System.Web.HttpContext.Current.Request.Path, "Landing_Page.aspx", Session("SessionID"), Session("UseDefaultWebsite"))
            ' Passing False lets the response keep running instead of ending it at once, so no
            ' thread-abort exception reaches the catch below.
            Response.Redirect(fullRedirectPath, False)
        Catch ex As Exception
            ' If the debug marker file exists, the real message and stack trace go into the
            ' session. Otherwise a generic message is stored and the trace is blanked.
            If System.IO.File.Exists("C:\IxvoLor\Debug_WEB.txt") Then
                Session("CurrentError") = ex.Message
                Session("StackTrace") = ex.StackTrace
            Else
                Session("CurrentError") = "Error processing page (#2050)"
                Session("StackTrace") = " "
            End If
        End Try
    End Sub

    Private Sub ibtnMainMenu_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnMainMenu.Click
        Response.Redirect("~/Landing_page.aspx?sess=" & Session("SessionID"), False)
    End Sub

    Private Sub btnLogout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogout.Click
        mySessionManager.Logout_User(Session, Response)
    End Sub

    Private Sub ibtnLogout_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnLogout.Click
        mySessionManager.Logout_User(Session, Response)
    End Sub

    Private Sub btnViewAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnViewAll.Click
        ' The new window opens only if the invoice folder exists. The script is written straight
        ' into the response and opens the invoice HTML page in a named window.
        If IO.Directory.Exists(Session("InvoiceFolderPath")) Then

            Response.Write("<script type='text/javascript'>window.open('TenantInvoices.html','Invoice','status=yes,scrollbars=yes',true);</script>")

        End If
    End Sub
    Protected Sub btnRunDLL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRunDLL.Click
        'The actual "Execute Customized Build" step is separate from the user display.
        'This step is included at this spot for debugging.

        Custom_Invoice.RunCustomizedModule(Session("WholeInvoiceString"))
        ' After the module runs on the whole invoice text from the session, the user goes to the
        ' confirmation page with the session ID.
        Response.Redirect("Show_Confirmation.aspx?sess=" & Session("SessionID"), False)

    End Sub

    Protected Sub ibtnHideHeader_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibtnHideHeader.Click
        ' The toggle's own image holds its state. Minus means the header is shown, so a click
        ' hides every header control and switches the image to plus.
        If ibtnHideHeader.ImageUrl = "~/img/minus.jpg" Then
            btnDone.Visible = False
            ibtnMainMenu.Visible = False
            btnLogout.Visible = False
            ibtnLogout.Visible = False
            lblContext.Visible = False
            btnViewAll.Visible = False
            btnRunDLL.Visible = False
            lblContext0.Visible = False

            ibtnHideHeader.ImageUrl = "~/img/plus.jpg"
        Else
            btnDone.Visible = True
            ibtnMainMenu.Visible = True
            btnLogout.Visible = True
            ibtnLogout.Visible = True
            lblContext.Visible = True
            btnViewAll.Visible = True

            ' Showing the header again repeats the first-load role and flag check, so restoring it
            ' never reveals the run button to other users.
            If Session("EngineeringUser") And Session("UserIsAdministrator") Then
                btnRunDLL.Visible = Session("RunCustomDLL")
                lblContext0.Visible = Session("RunCustomDLL")
            Else
                btnRunDLL.Visible = False
                lblContext0.Visible = False
            End If


            ibtnHideHeader.ImageUrl = "~/img/minus.jpg"
        End If
    End Sub

End Class
