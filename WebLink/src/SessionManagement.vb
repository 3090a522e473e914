' Handles the request side of a web session: reading the session key from the query string and
' ending a session. Logout_User deletes the session row and any temp tables listed in the ASP.NET
' session, clears and abandons that session, and redirects to the login page. The class's own
' openConnection supplies the fixed Jet database connection that logout uses.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Data

Public Class SessionManagement
    Private myDBmanager As DatabaseManager

    Public Sub New()
        myDBmanager = New DatabaseManager

    End Sub

    ''' <summary>
    ''' Sets theSessionID from a "sess" query parameter, leaving it unchanged when there is none.
    ''' Keys and values are HTML-encoded before use.
    ''' </summary>
    Public Sub getPageParameters(ByRef theServer As System.Web.HttpServerUtility, ByRef theRequest As System.Web.HttpRequest, ByRef theSessionID As String)

        Dim iParam As Integer
        Dim iValue As Integer
        Dim arrParamValue() As String
        Dim arrParam() As String
        Dim theCollection As System.Collections.Specialized.NameValueCollection
        Dim ParamString As String
        Dim ValueString As String

        ParamString = ""
        ValueString = ""

        theCollection = theRequest.QueryString
        arrParam = theCollection.AllKeys
        For iParam = 0 To arrParam.GetUpperBound(0)
            ParamString = theServer.HtmlEncode(arrParam(iParam)) & ""
            arrParamValue = theCollection.GetValues(iParam)
            ' Only the last value survives: "?sess=a&sess=b" gives values a and b, and the loop
            ' leaves b.
            For iValue = 0 To arrParamValue.GetUpperBound(0)
                ValueString = theServer.HtmlEncode(arrParamValue(iValue))
            Next
            ' Lower-casing makes "Sess" or "SESS" match too.
            Select Case ParamString.ToLower

                Case "sess"
                    theSessionID = ValueString
            End Select
        Next
    End Sub

    Public Sub Logout_User(ByRef theSession As System.Web.SessionState.HttpSessionState, ByRef theResponse As System.Web.HttpResponse)

        Dim thisConn As OleDbConnection = New OleDbConnection
        Dim thisCommand As OleDbCommand
        Dim sqlstr As String

        Try
            ' True here only when this call opened the connection, so an already open connection
            ' skips every delete.
            If openConnection(thisConn) = True Then
                thisCommand = New OleDbCommand("DELETE FROM tbl_WebSessions WHERE fPK = ?")
                ' Keyed by the key stored in the ASP.NET session under "SessionID".
                thisCommand.Parameters.AddWithValue("?", theSession("SessionID") & "")
                thisCommand.Connection = thisConn
                thisCommand.ExecuteNonQuery()

                ' Every listed temp table is dropped with a DROP TABLE statement of its own, since
                ' Jet's DROP TABLE takes a single table.
                If Not theSession("TempTableList") Is Nothing Then
                    For Each ThisTempTable As String In theSession("TempTableList")
                        ' Table names cannot be bound as parameters, so each name is joined into
                        ' the statement text. A failing drop jumps to the Catch and skips the rest
                        ' of the list.
                        sqlstr = "DROP TABLE " & ThisTempTable
                        Dim thistempcmd As New OleDbCommand(sqlstr)
                        thistempcmd.Connection = thisConn
                        thistempcmd.ExecuteNonQuery()
                    Next
                End If

            End If
        Catch ex As Exception
        Finally
            Try
                thisConn.Close()
            Catch ex As Exception
            End Try
        End Try

        ' Cleared even when the database work failed, since this runs after the Try block.
        theSession("SessionID") = ""
        theSession("UserPK") = ""
        theSession("UserName") = ""
        theSession.Abandon()

        'redirect them back to the login screen
        theResponse.Redirect(Utilities.buildNeutralRedirectPath(System.Web.HttpContext.Current.Request.Path, "mLogin.aspx", theSession("SessionID"), theSession("UseDefaultWebsite")))

    End Sub


    ''' <summary>
    ''' Returns True only when it opened the connection; an already open connection is left as is
    ''' and yields False.
    ''' </summary>
    Public Function openConnection(ByRef thisDBconn As OleDbConnection) As Boolean

        openConnection = False

        If thisDBconn.State <> ConnectionState.Open Then
            ' "Share Deny None" lets other connections and processes open the same database file
            ' at the same time.
            thisDBconn.ConnectionString = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=c:\ZoneDial\DB\ZoneDial.mdb;Mode=Share Deny None;"

            thisDBconn.Open()
            openConnection = True
        End If
    End Function

End Class
