' Checks a login against the user and tenant tables and, on a match, opens a web session and an
' activity audit entry for that user. auth_User runs the lookup, copies the matched row's user and
' tenant fields into its ByRef arguments, and hands the user key to createUserSession.
' createUserSession deletes the user's earlier session rows, inserts a new session row, then
' inserts an audit row, and returns the new session key. Both functions report failure by
' returning an empty string rather than throwing.
Imports System
Imports System.Convert
Imports System.Security.Cryptography
Imports System.Web


Module Security

    ''' <summary>
    ''' Returns the new session key, or an empty string when no row matches or any step throws. The
    ''' ByRef outputs are written only on a match, except theUserName and theTenantName, which are
    ''' reset to empty first. Callers should test the return value, because tenant and role outputs
    ''' are still filled when the session step fails.
    ''' </summary>
    Public Function auth_User(ByRef thisConn As OleDb.OleDbConnection, _
                               ByRef theUserName As String, _
                               ByRef theTenantName As String, _
                               ByRef theUserPK As String, _
                               ByRef theSessionID As String, _
                               ByRef theActivityPK As String, _
                               ByVal thisUserID As String, _
                               ByVal thisUserAccessCode As String, _
                               ByRef tenantPK As String, _
                               ByRef TenantAddressPK As String, _
                               ByRef isAdministrator As Boolean, _
                               ByRef isSupervisoryTenant As Boolean, _
                               Optional ByVal DESPassword As String = "") As String

        Try

            theUserName = ""
            theTenantName = ""
            auth_User = ""

            Utilities.openConnection(thisConn)

            Dim sqlStr As String
            ' The password column may match either the access code or the optional second
            ' password. Deleted users, deleted tenants and indirect-login users are excluded by
            ' comparing their flags with the literal text of Boolean.FalseString.
            sqlStr = "SELECT tbl_User.*, tbl_User.fPK as UserPK, tbl_Tenant.fName as TenantName, " & _
                         " tbl_Tenant.rBillingAddress as TenantAddressPK, tbl_Tenant.fSupervisorTenant " & _
                         " FROM tbl_User INNER JOIN tbl_Tenant ON tbl_User.rTenant = tbl_Tenant.fPK " & _
                         " WHERE fLogin = ? AND (fPassword = ? OR fPassword = ?)" & _
                         " AND tbl_User.fDeleted = " & Boolean.FalseString & " AND tbl_Tenant.fDeleted = " & Boolean.FalseString & _
                         " AND tbl_User.fIndirectLogin = " & Boolean.FalseString

            Dim thisDA As New System.Data.OleDb.OleDbDataAdapter(sqlStr, thisConn)
            ' OleDb binds "?" markers by position, so these three must stay in login, access code,
            ' second password order. Appending "" turns a Nothing argument into an empty string.
            thisDA.SelectCommand.Parameters.AddWithValue("?", thisUserID & "")
            thisDA.SelectCommand.Parameters.AddWithValue("?", thisUserAccessCode & "")
            thisDA.SelectCommand.Parameters.AddWithValue("?", DESPassword & "")
            Dim thisDS As DataSet = New DataSet
            thisDA.Fill(thisDS)

            Dim thisDataTable As New DataTable
            thisDataTable = thisDS.Tables(0)

            ' If several rows match, only the first is used.
            If thisDataTable.Rows.Count > 0 Then
                theUserName = thisDataTable.Rows(0)("fFullName")
                theTenantName = thisDataTable.Rows(0)("TenantName")
                theUserPK = thisDataTable.Rows(0)("UserPK")
                ' theActivityPK is filled by createUserSession with the key of the audit row it
                ' writes.
                auth_User = createUserSession(theUserPK, theActivityPK)

                ' theSessionID keeps its incoming value when session creation returned empty.
                If auth_User <> "" Then
                    theSessionID = auth_User
                End If
                tenantPK = thisDataTable.Rows(0)("rTenant")
                TenantAddressPK = thisDataTable.Rows(0)("TenantAddressPK")
                isAdministrator = thisDataTable.Rows(0)("fAccountAdministrator")
                isSupervisoryTenant = thisDataTable.Rows(0)("fSupervisorTenant")
            End If
        Catch ex As Exception
            ' Any exception lands here and yields an empty result, including a DBNull column
            ' failing the implicit conversion when the outputs are assigned.
            auth_User = ""
        Finally
            Try
                ' Closing is wrapped separately so a failure here cannot replace the result.
                thisConn.Close()
            Catch ex As Exception

            End Try
        End Try

    End Function
    'Alternate Auth_User -- accepts a User PK and trusts the authentication information instead of checking the user ID and password
    Public Function createUserSession(ByVal theUserPK As String, ByRef thisUserActivityPK As String) As String


        ' The delete runs on the second connection; both inserts share the first, reopening it
        ' after each close.
        Dim getSessionConn As New System.Data.OleDb.OleDbConnection
        Dim getSessionConn2 As New System.Data.OleDb.OleDbConnection
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim sqlStr As String
        ' Generated outside the Try, so a failure here reaches the caller instead of returning
        ' empty.
        Dim tempSessionID As String = Utilities.CreatePrimaryKey(_TBL_WEB_SESSIONS)

        ' Stays empty unless both inserts finish, so an empty result means no usable session.
        createUserSession = ""

        Try
            'delete any old sessions for user
            cmd = New System.Data.OleDb.OleDbCommand("DELETE FROM tbl_WebSessions WHERE rUser = ?")
            ' Deleting first makes a login replace the user's earlier sessions rather than add to
            ' them.
            cmd.Parameters.AddWithValue("?", theUserPK & "")
            cmd.Connection = getSessionConn2
            Utilities.openConnection(getSessionConn2)
            cmd.ExecuteNonQuery()
            cmd.Connection.Close()

            ' Jet reads #...# literals month first, so they take the invariant culture's short date
            ' ("d") and short time ("t") formats. Created and last-active are set to the same moment.
            sqlStr = "INSERT INTO tbl_WebSessions (fPK,rUser, fCreatedDate, fCreatedTime, " & _
                                                 " fLastActiveDate, fLastActiveTime) " & _
                                                " VALUES (?, " & _
                                                " ?, " & _
                                                 "#" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#, " & _
                                                " #" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#, " & _
                                                 "#" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#, " & _
                                                " #" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#)"
            cmd = New System.Data.OleDb.OleDbCommand(sqlStr)
            ' Positional parameters: session key first, then user key, matching the two leading
            ' markers.
            cmd.Parameters.AddWithValue("?", tempSessionID & "")
            cmd.Parameters.AddWithValue("?", theUserPK & "")

            cmd.Connection = getSessionConn
            Utilities.openConnection(getSessionConn)
            cmd.ExecuteNonQuery()
            cmd.Connection.Close()
            cmd.Dispose()
            ' Set before the insert, so the ByRef output holds this key even if the audit insert
            ' then fails.
            thisUserActivityPK = Utilities.CreatePrimaryKey(_TBL_ACTIVITY_AUDIT)
            'create Activity record
            Dim strSQL2 As String = "INSERT INTO tbl_Activity_Audit (fPK, rUser, rZone, fCallStartTime, " _
                                        & "fCallStartDate, fCallEndTime, fCallEndDate, fCallingNumber, " _
                                        & "fStartTimeRequested, fStartDateRequested, " _
                                        & "fDurationRequested, fDurationMinutes)" _
                                        & "VALUES (?" _
                                        & ", ?" _
                                       & ", '" _
                                        & "', #" & Date.Now.ToString("t", CultureInfo.InvariantCulture) _
                                        & "#, #" & Date.Now.ToString("d", CultureInfo.InvariantCulture) _
                                        & "#,#" & Date.Now.ToString("t", CultureInfo.InvariantCulture) _
                                        & "#, #" & Date.Now.ToString("d", CultureInfo.InvariantCulture) _
                                        & "#,  'web" _
                                        & "', #" & Date.Now.ToString("t", CultureInfo.InvariantCulture) _
                                        & "#, #" & Date.Now.ToString("d", CultureInfo.InvariantCulture) _
                                        & "#, " & 0 & ", " & 0 & ")"
            ' The audit row records an empty zone, the calling number "web", call start, call end
            ' and requested start all at the current moment, and zero requested and actual
            ' duration.
            Dim cmd3 As New System.Data.OleDb.OleDbCommand(strSQL2)
            cmd3.Parameters.AddWithValue("?", thisUserActivityPK & "")
            cmd3.Parameters.AddWithValue("?", theUserPK & "")
            cmd3.Connection = getSessionConn
            Utilities.openConnection(getSessionConn)
            cmd3.ExecuteNonQuery()
            cmd3.Connection.Close()
            cmd3.Dispose()


            ' Reached only after all three statements succeed.
            createUserSession = tempSessionID
        Catch ex As Exception

        Finally
            ' Closing an already closed connection does nothing, so this cleanup holds whichever
            ' step failed.
            Try
                getSessionConn.Close()
                getSessionConn.Dispose()
                getSessionConn2.Close()
                getSessionConn2.Dispose()
            Catch ex As Exception

            End Try

        End Try
    End Function
End Module
