' Confirms and performs deletion of one holiday that an earlier page put in session. Page_Load
' checks the session, then on first load fills the name and date boxes from the session holiday
' array at EditHolidayIndex. The confirm button runs Submit_Click, which deletes that holiday's
' row by its fPK and returns to mEdit_Holidays.aspx. Cancel returns there without deleting.
Imports System.Data.OleDb


Partial Class mConfirm_Delete
    Inherits System.Web.UI.Page

    Private DB_Layer As New Database_SQL
    Private formDB_Connection As New System.Data.OleDb.OleDbConnection
    Private thisSessionID As String
    Private mySessionManager As New SessionManagement
    Private myDBmanager As New DatabaseManager
    Private aryHolidays() As Utilities.HolidayInfo
    Private thisHoliday As Utilities.HolidayInfo
    Private aryRates() As Utilities.Billing_Rate
    Private arySchedules() As String 'array of schedule information
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        mySessionManager.getPageParameters(Server, Request, thisSessionID)
        ' A session that fails validation logs the user out through SessionManagement; a valid one
        ' has its active time refreshed.
        If DB_Layer.validateSession(thisSessionID, Session("UserPK")) = False Then
            mySessionManager.Logout_User(Session, Response)
            Me.Dispose()
        Else
            DB_Layer.updateActiveTime(thisSessionID)    'update active time to avoid session timeouts
        End If
        If Page.IsPostBack = False Then
            lblError.Visible = False
            'are we coming in here to delete something? We have to look at what variables are populated in session in order to figure this out
            If Session.Item("EditRateIndex") Is Nothing And Session.Item("EditHolidayIndex") Is Nothing And Session.Item("EditScheduleIndex") Is Nothing Then
                'something went wrong if we are coming here with a blank edit variable in session. Until we can figure out why, throw this back to the index page and run away screaming
                Response.Redirect("mEngineering_Overview.aspx?sess=" & Session("SessionID"), False)
                ' Redirect with False does not end the response, so Exit Sub is what stops the
                ' rest of the load from running with no edit index.
                Exit Sub
            End If
            ' Only "Holiday" is handled; any other ConfirmType leaves the labels and text boxes at
            ' their defaults.
            Select Case Session("ConfirmType")
                Case "Holiday"
                    lblSecond.Text = "Date: "
                    ' The session holds the whole holiday array plus an index into it, so both
                    ' must still be present and consistent when this page loads.
                    txtName.Text = Session.Item("ArrayHolidays")(Session.Item("EditHolidayIndex")).sDescription
                    txtSecond.Text = Session.Item("ArrayHolidays")(Session.Item("EditHolidayIndex")).dDate
                    lblConfirm.Text = "Confirm deletion of holiday " & Chr(34) & txtName.Text & Chr(34) & " on " & txtSecond.Text & "."
                    lblConfirm.Visible = True
            End Select
        Else
            'this is a postback
        End If
    End Sub
    Protected Sub Submit_Click()
        Try
            Dim strSQL As String
            Select Case Session("ConfirmType")
                Case "Holiday"
                    lblSecond.Text = "Date: "
                    ' The text boxes are filled again because Submit_Click reads its values from
                    ' session, not from what the boxes posted back.
                    txtName.Text = Session.Item("ArrayHolidays")(Session.Item("EditHolidayIndex")).sDescription
                    txtSecond.Text = Session.Item("ArrayHolidays")(Session.Item("EditHolidayIndex")).dDate
                    Utilities.openConnection(formDB_Connection)
                    strSQL = "DELETE FROM tbl_Holidays WHERE fPK = ?"
                    Dim cdCommand As New System.Data.OleDb.OleDbCommand(strSQL)
                    cdCommand.Connection = formDB_Connection
                    ' The key is sent as an OleDb positional parameter rather than joined into the
                    ' SQL text; if CStr yields Nothing, an empty string is sent instead.
                    cdCommand.Parameters.AddWithValue("?", If(CStr(Session.Item("ArrayHolidays")(Session.Item("EditHolidayIndex")).fPK), ""))
                    cdCommand.ExecuteNonQuery()
                    Response.Redirect("mEdit_Holidays.aspx?sess=" & Session("SessionID"), False)
            End Select
        Catch ex As Exception
            ' The raw exception message and stack trace are kept only when this debug file exists
            ' on the server; otherwise a fixed numbered message is stored.
            If System.IO.File.Exists("C:\ZoneDial\Debug_WEB.txt") Then
                Session.Item("CurrentError") = ex.Message
                Session.Item("StackTrace") = ex.StackTrace
            Else
                Session.Item("CurrentError") = "Error processing page (#1090)"
                Session.Item("StackTrace") = " "
            End If
            Response.Redirect("mApplicationError.aspx", False)
        Finally
            ' This runs after success, error and both redirects, so the connection opened for the
            ' delete is always closed and disposed.
            formDB_Connection.Close()
            formDB_Connection.Dispose()
        End Try
    End Sub

    Protected Sub ibtnConfirm_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ibtnConfirm.Click
        Submit_Click()
    End Sub

    Protected Sub ibtnCancel_Click(sender As Object, e As System.Web.UI.ImageClickEventArgs) Handles ibtnCancel.Click
        Response.Redirect("mEdit_Holidays.aspx?sess=" & Session("SessionID"), False)
    End Sub
End Class
