Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' Each method builds its SQL as concatenated text, doubling single quotes in string values and
''' writing dates and times as #-delimited literals in invariant culture ("d" gives MM/dd/yyyy, "t"
''' gives HH:mm). Errors are handled per method: some swallow them and return a default, while
''' others let them propagate to the caller.
''' </summary>
Public Class Database_SQL
    ''' <summary>
    ''' Used only in the hour-0 branch of validateSession. In every later hour, that method allows
    ''' 20 minutes of inactivity instead.
    ''' </summary>
    Const DEFAULT_SESSION_TIMEOUT_MINUTES As Integer = 5
    ''' <summary>
    ''' Shared licensing object. Main and getPendingRequests both call isLicenseValid on it.
    ''' </summary>
    Dim WAL As New Licensing_DLL.ZoneDial_Licensing
    ''' <summary>
    ''' Sets the boundary between pending and failed requests. A try count of 5 still counts as
    ''' pending, while 6 or more appears only in getFailedRequests.
    ''' </summary>
    Const MAX_RETRY_COUNT As Short = 5

    Public Declare Sub Sleep Lib "kernel32.dll" (ByVal dwDelay As Integer)

    ''' <summary>
    ''' Runs the license check for the override-request application. The Boolean result and all
    ''' ByRef outputs land in locals and are dropped when the sub returns.
    ''' </summary>
    Public Sub Main()

       Dim theAppName As String = ""
       Dim bIsMultiUserLicense As Boolean
       Dim sLicenseStatusDetail As String = ""
       Dim bIsNewVersion As Boolean = False
       WAL.isLicenseValid(Licensing_DLL.ZoneDial_Licensing.AppName.Web_Override_Request, _
                                       theAppName, bIsMultiUserLicense, _
                                       sLicenseStatusDetail, _
                                       bIsNewVersion)

    End Sub

    ''' <summary>
    ''' Opens connections and creates primary keys for the instance methods. getPendingRequests uses
    ''' its own DatabaseManager instead.
    ''' </summary>
    Dim myDBmanager As New DatabaseManager
    ''' <summary>
    ''' Passed to CreatePrimaryKey when submitRequest creates an override row.
    ''' </summary>
    Const TBL_EXECUTED_OVERRIDES As String = "01"
    ''' <summary>
    ''' Passed to CreatePrimaryKey when createUserSession creates an activity audit row.
    ''' </summary>
    Const TBL_ACTIVITY_AUDIT As String = "10"
    ''' <summary>
    ''' Overwritten by each submitRequest call, so after a call it holds the key of the override row
    ''' that call inserted.
    ''' </summary>
    Dim NewOverridePK As String
    Dim csv As New CommaSeparatedList
    Dim thisRequest As New DBL_OverrideRequest.RequestInfo
    Dim myORmanager As New DBL_OverrideRequest
    Dim newEndDateTime As DateTime
    ''' <summary>
    ''' The value the database filters use for true, matching the -1 convention for Boolean columns.
    ''' </summary>
    Const BOOL_DB_YES As Short = -1
    ''' <summary>
    ''' auth_User compares fDeleted and fIndirectLogin against this value, so only non-deleted,
    ''' direct-login users and tenants match.
    ''' </summary>
    Const BOOL_DB_NO As Short = 0
    ''' <summary>
    ''' getPendingRequests excludes rows whose fType equals this value; getActiveRequests admits
    ''' only fType 0 or 1.
    ''' </summary>
    Const CURTAIL_OVERRIDE As Short = 2
    ''' <summary>
    ''' Default lower bound for getHolidays when the caller omits startDate.
    ''' </summary>
    Const DEFAULT_START_DATE As Date = #1/1/2007#

    ''' <summary>
    ''' Returns True only when a tbl_WebSessions row matches both the session key and the user key
    ''' and its last activity is recent enough. Any exception leaves the result False, as do the
    ''' scheduled blackout minutes.
    ''' </summary>
    Public Function validateSession(ByVal theSessionID As String, ByVal theUserPK As String) As Boolean
        Dim thisConn As New OleDbConnection
        Dim ret As Boolean = False
        Try
            Dim dDateAdd As DateTime
            Dim thisDataAdapter As OleDbDataAdapter
            Dim thisDataset As DataSet
            Dim thisSQL As String
            Dim theSessionTimeout As DateTime
            Dim thisCurrentTime As DateTime
            Dim thisCurrentDate As DateTime
            Dim todayAsDate As DateTime

            thisCurrentTime = DateTime.Now
            thisCurrentDate = thisCurrentTime
            ' Between 01:30 and 01:32 inclusive on Monday, Wednesday or Friday, every session is
            ' reported invalid without a query. For example, a Wednesday at 01:31 returns False.
            If thisCurrentTime.Hour = 1 And (thisCurrentTime.Minute >= 30 And thisCurrentTime.Minute < 33) Then
                Select Case thisCurrentTime.DayOfWeek
                    Case DayOfWeek.Monday, DayOfWeek.Wednesday, DayOfWeek.Friday
                        'console app would be running; exit out
                        Return False
                End Select
            End If

            ' Holds the current moment moved back one day. Only the hour-0 branch uses it, to
            ' accept sessions last active late on the previous day.
            todayAsDate = DateAdd(DateInterval.Day, -1, thisCurrentDate)

            ' The clause ends with AND, so a condition must be appended below. Hour ranges 0 to
            ' 23, and the two cases cover every hour.
            thisSQL = "SELECT * FROM tbl_WebSessions WHERE fPK = '" & Replace(theSessionID, "'", "''") & "' AND rUser = '" & Replace(theUserPK, "'", "''") & "' AND "
            Select Case thisCurrentTime.Hour
                Case 0  'Check to see whether or not the last update was within the past 5 minutes
                        ' After 00:05, the cutoff stays within today. For example, at 00:12 the
                        ' cutoff is 00:07, and a row must show today's date with fLastActiveTime
                        ' at or after 00:07.
                        If thisCurrentTime.Minute > DEFAULT_SESSION_TIMEOUT_MINUTES Then
                            theSessionTimeout = DateAdd(DateInterval.Minute, -DEFAULT_SESSION_TIMEOUT_MINUTES, thisCurrentTime)
                            thisSQL = thisSQL & "   (fLastActiveDate = #" & thisCurrentTime.ToString("d", CultureInfo.InvariantCulture) & "# AND " _
                                                    & "     fLastActiveTime >= #" & theSessionTimeout.ToString("t", CultureInfo.InvariantCulture) & "#)"
                        Else
                            ' At 00:00 to 00:05, the five-minute window reaches back into
                            ' yesterday. For example, at 00:03 a row passes either with today's
                            ' date and any time since 00:00, or with yesterday's date and a time
                            ' at or after 23:58.
                            theSessionTimeout = New DateTime(thisCurrentDate.Year, thisCurrentDate.Month, thisCurrentDate.Day, 0, 0, 0)
                            dDateAdd = DateAdd(DateInterval.Minute, -DEFAULT_SESSION_TIMEOUT_MINUTES, thisCurrentTime)

                            thisSQL = thisSQL & "   ((fLastActiveDate = #" & thisCurrentTime.ToString("d", CultureInfo.InvariantCulture) & "# AND " _
                                                    & "     fLastActiveTime >= #" & theSessionTimeout.ToString("t", CultureInfo.InvariantCulture) & "#) OR" _
                                                    & " (fLastActiveDate = #" & todayAsDate.ToString("d", CultureInfo.InvariantCulture) & "# AND " _
                                                    & "     fLastActiveTime >= #" & dDateAdd.ToString("t", CultureInfo.InvariantCulture) & "#))"
                        End If

                Case Is > 0
                        ' From 01:00 on, the window is 20 minutes and the session must also have
                        ' been created today. For example, at 14:10 the cutoff is 13:50; date and
                        ' time are compared as separate columns against the cutoff's date and time
                        ' parts.
                        dDateAdd = DateAdd(DateInterval.Minute, -20, thisCurrentTime)
                        thisSQL = thisSQL & " (fLastActiveDate >= #" & dDateAdd.ToString("d", CultureInfo.InvariantCulture) & "# AND " _
                                    & " fLastActiveTime >= #" & dDateAdd.ToString("t", CultureInfo.InvariantCulture) & "#) AND ( fCreatedDate = #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#)"
            End Select
            ' Fill leaves an already-open connection open, so the Finally block below is what
            ' closes it.
            myDBmanager.openConnection(thisConn)
            thisDataAdapter = New OleDbDataAdapter(thisSQL, thisConn)
            thisDataset = New DataSet
            thisDataAdapter.Fill(thisDataset)
            ' One or more matching rows is enough; the row contents are not read.
            ret = thisDataset.Tables(0).Rows.Count > 0
        Catch ex As Exception


        Finally
            Try
                thisConn.Close()
                thisConn.Dispose()
            Catch ex As Exception

            End Try
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes only the time of day into fLastActiveTime. fLastActiveDate keeps whatever
    ''' createUserSession stored. The outcome of executeSQL is ignored, so a failed update is silent
    ''' here.
    ''' </summary>
    Public Sub updateActiveTime(ByVal theSessionID As String)
        Dim sSQL As String
        sSQL = "UPDATE tbl_WebSessions SET fLastActiveTime = #" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "# WHERE fPK = '" & Replace(theSessionID, "'", "''") & "'"
        executeSQL(sSQL)
    End Sub

    ''' <summary>
    ''' Concatenates the current time using the current culture's default date and time format.
    ''' </summary>
    Public Function helloWorld() As String
        Dim helloString As String = "Hello World at " & System.DateTime.Now
        Return helloString
    End Function

    ''' <summary>
    ''' Returns True when the fixed query yields rows. bGenerateError swaps in a different table
    ''' name for the same query, and any exception from opening or filling leaves the result False.
    ''' </summary>
    Public Function testTransaction(ByVal closeOutCleanly As Boolean, ByVal bGenerateError As Boolean) As Boolean
        Dim thisConn As New OleDbConnection
        Dim thisDataset As New DataSet
        Dim thisDataAdapter As OleDbDataAdapter
        Dim thisTable As New DataTable
        Dim thisSQL As String
        Dim testBool As Boolean = False


        Try
            If bGenerateError Then
                thisSQL = "SELECT * FROM tbl_XYZ WHERE rUser = '147B34831E8F4FA45850'"
            Else
                thisSQL = "SELECT * FROM tbl_User WHERE rUser = '147B34831E8F4FA45850'"
            End If

            myDBmanager.openConnection(thisConn)
            thisDataAdapter = New OleDbDataAdapter(thisSQL, thisConn)
            thisDataAdapter.Fill(thisDataset)
            ' A successful Fill of a SELECT always produces at least one table, so index 0 is
            ' present whenever this line is reached.
            thisTable = thisDataset.Tables(0)

            testBool = thisTable.Rows.Count > 0

        Catch ex As Exception

        Finally
            ' When closeOutCleanly is False, nothing is closed or disposed here. Each release step
            ' has its own Try so that one failure, such as a Nothing adapter after openConnection
            ' threw, does not skip the rest.
            If closeOutCleanly Then
                Try
                    thisTable.Dispose()
                    thisTable = Nothing
                Catch ex As Exception
                End Try

                Try
                    thisDataset.Dispose()
                    thisDataset = Nothing
                Catch ex As Exception
                End Try

                Try
                    thisDataAdapter.Dispose()
                    thisDataAdapter = Nothing
                Catch ex As Exception
                End Try

                Try
                    thisConn.Close()
                    thisConn.Dispose()
                    thisConn = Nothing
                Catch ex As Exception
                End Try
            End If
        End Try
        Return testBool
    End Function

    ''' <summary>
    ''' Runs one non-query statement on a fresh connection. It returns True only when
    ''' ExecuteNonQuery completes; any exception is swallowed and the result stays False.
    ''' </summary>
    Public Function executeSQL(ByVal thisSQL As String) As Boolean
        Dim thisConn As New OleDbConnection
        Try

            executeSQL = False

            Dim sqlCmd As New OleDbCommand(thisSQL)
            ' The command is bound to the connection before openConnection runs, so it sees the
            ' opened state on the same object.
            sqlCmd.Connection = thisConn

            myDBmanager.openConnection(thisConn)

            sqlCmd.ExecuteNonQuery()
            sqlCmd.Connection.Close()

            executeSQL = True
        Catch ex As Exception
        Finally
            ' Closing an already-closed OleDbConnection does nothing, so the earlier Close and
            ' this one can both run.
            thisConn.Close()
            thisConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Drops the named table, with the name inserted as given. It returns False on any error,
    ''' including a table that does not exist.
    ''' </summary>
    Public Function DropTable(ByVal sTableName As String) As Boolean
        Dim thisConn As New OleDbConnection
        Try
            DropTable = False

            Dim sqlCmd As New OleDbCommand("DROP TABLE " & sTableName)
            sqlCmd.Connection = thisConn

            myDBmanager.openConnection(thisConn)

            sqlCmd.ExecuteNonQuery()
            sqlCmd.Connection.Close()

            DropTable = True
        Catch ex As Exception
        Finally
            thisConn.Close()
            thisConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps DBNull to an empty string so that callers reading nullable text columns do not throw on
    ''' the conversion.
    ''' </summary>
    Public Function getDBValue_String(ByVal thisValue As Object) As String
        If IsDBNull(thisValue) Then
            getDBValue_String = ""
        Else
            getDBValue_String = CType(thisValue, String)
        End If
    End Function

    ''' <summary>
    ''' Reads from the per-user copy tmptbl_User_Info_&lt;theDBKey&gt;, which
    ''' createUserProfileTables creates when doProfileTable is True, so that call must come first.
    ''' It returns True only when a row is found; with no row or an error it returns False and
    ''' leaves outputs unset.
    ''' </summary>
    Public Function getUserInfo(ByVal theUserPK As String, ByVal theDBKey As String, _
                    ByRef sFirst As String, ByRef sLast As String, ByRef sEmail As String, _
                    ByRef sPhone As String, ByRef sLogin As String, ByRef sPassword As String, _
                    ByRef bAdmin As Boolean) As Boolean
        Dim thisConn As New OleDbConnection

        Try
            myDBmanager.openConnection(thisConn)


            Dim thisDataAdapter2 As New OleDbDataAdapter(" SELECT * FROM tmptbl_User_Info_" & theDBKey, thisConn)

            Dim thisDataset2 As New DataSet
            thisDataAdapter2.Fill(thisDataset2)

            Dim thisTable2 As New DataTable
            thisTable2 = thisDataset2.Tables(0)

            If thisTable2.Rows.Count > 0 Then
                sPassword = getDBValue_String(thisTable2.Rows(0).Item("fPassword"))
                sLogin = getDBValue_String(thisTable2.Rows(0).Item("fLogin"))
                sEmail = getDBValue_String(thisTable2.Rows(0).Item("fEmail"))
                sPhone = getDBValue_String(thisTable2.Rows(0).Item("fPhoneNumber"))
                sFirst = getDBValue_String(thisTable2.Rows(0).Item("fFirstName"))
                sLast = getDBValue_String(thisTable2.Rows(0).Item("fLastName"))
                ' Unlike the text columns, this cast has no DBNull guard. A null here throws into
                ' the Catch after the string outputs were already filled, and the function still
                ' returns False.
                bAdmin = CType(thisTable2.Rows(0).Item("fAccountAdministrator"), Boolean)
                getUserInfo = True
            End If
            ' Also closed in Finally; the repeat is harmless on a closed connection.
            thisConn.Close()
        Catch ex As Exception

        Finally
            Try
                thisConn.Close()
                thisConn.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Uses the caller's connection as given and never opens or closes it. For each flag set, the
    ''' old per-user table is dropped first, because SELECT INTO fails when the target exists;
    ''' failures in either step are swallowed. With key abc, the tables are tmptbl_User_Info_abc,
    ''' tmptbl_User_Info_2abc and tmptbl_User_Info_3abc.
    ''' </summary>
    Public Sub createUserProfileTables(ByVal doProfileTable As Boolean, ByVal doTenantZoneTable As Boolean, ByVal doUserZoneTable As Boolean, _
                            ByRef oDB_Connection As OleDbConnection, ByVal userIDKey As String, ByVal tenantPK As String, _
                            Optional ByVal theUserPK As String = "")

        'copy select user information to the temp table

        'Create user profile
        If doProfileTable Then

            Try
                Dim sqlCmd As New OleDbCommand("DROP TABLE tmptbl_User_Info_" & userIDKey)
                sqlCmd.Connection = oDB_Connection
                sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Try
                ' Copies the full tbl_User row for theUserPK. getUserInfo later reads it by column
                ' name.
                Dim sSQL As String = " SELECT * INTO tmptbl_User_Info_" & userIDKey & " FROM tbl_User WHERE fPK = '" & Replace(theUserPK, "'", "''") & "'"


                Dim sqlCmd As New OleDbCommand(sSQL)
                sqlCmd.Connection = oDB_Connection
                sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try
        End If

        If doTenantZoneTable Then
            Try
                Dim sqlCmd As New OleDbCommand("DROP TABLE tmptbl_User_Info_2" & userIDKey)
                sqlCmd.Connection = oDB_Connection
                sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Try
                ' Copies fPK, zone number and name of every zone linked to the tenant through
                ' rel_Tenants_to_Zones.
                Dim sSQL As String = " SELECT fPK, fZoneNumber, fName " _
                        & " INTO tmptbl_User_Info_2" & userIDKey & " FROM " _
                        & "(rel_Tenants_to_Zones " _
                        & " INNER JOIN tbl_Zone ON rel_Tenants_to_Zones.rZone = tbl_Zone.fPK) " _
                        & " WHERE rTenant = '" & Replace(tenantPK, "'", "''") & "'"

                Dim sqlCmd As New OleDbCommand(sSQL)
                sqlCmd.Connection = oDB_Connection
                sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try
        End If

        If doUserZoneTable Then
            Try
                Dim sqlCmd As New OleDbCommand("DROP TABLE tmptbl_User_Info_3" & userIDKey)
                sqlCmd.Connection = oDB_Connection
                sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Try
                ' Copies only the zone numbers linked to the user through rel_Users_to_Zones.
                Dim sSQL As String = " SELECT fZoneNumber " _
                                & " INTO tmptbl_User_Info_3" & userIDKey & " FROM " _
                                & "(rel_Users_to_Zones " _
                                & " INNER JOIN tbl_Zone ON rel_Users_to_Zones.rZone = tbl_Zone.fPK) " _
                                & " WHERE rUser = '" & Replace(theUserPK, "'", "''") & "'"

                Dim sqlCmd As New OleDbCommand(sSQL)
                sqlCmd.Connection = oDB_Connection
                sqlCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts a web login. It deletes every existing session of the user, so at most one remains,
    ''' then inserts a fresh session and an activity audit row that submitRequest later updates. It
    ''' returns the new session key, or an empty string if any step throws.
    ''' </summary>
    Public Function createUserSession(ByVal theUserPK As String, ByRef thisUserActivityPK As String) As String
        Dim thisConn As New OleDbConnection
        Dim thisConn2 As New OleDbConnection
        Dim thisSessionPK As String = myDBmanager.CreatePrimaryKey("23")
        Dim thisSQL As String
        Dim thisCreatedDate As Date = System.DateTime.Now

        createUserSession = ""
        Try
            ' The delete runs on its own connection before the insert. If a later step fails, the
            ' old sessions are already gone and no new one is returned.
            Dim sqlCmd2 As New OleDbCommand("DELETE FROM tbl_WebSessions WHERE rUser = '" & Replace(theUserPK, "'", "''") & "'")
            sqlCmd2.Connection = thisConn2
            myDBmanager.openConnection(thisConn2)
            sqlCmd2.ExecuteNonQuery()
            sqlCmd2.Connection.Close()


            ' Creation and last-active date and time are all set to now. Each Now call is
            ' separate, so a minute or midnight boundary between them can give slightly different
            ' values.
            thisSQL = "INSERT INTO tbl_WebSessions " _
                            & "(fPK,rUser, fCreatedDate, fCreatedTime,  fLastActiveDate, fLastActiveTime) " _
                            & "VALUES ('" & thisSessionPK & "', '" & Replace(theUserPK, "'", "''") & "', #" _
                            & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#, #" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) _
                            & "#, #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#, #" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#)"
            Dim sqlCmd As New OleDbCommand(thisSQL)

            sqlCmd.Connection = thisConn
            ' thisConn is closed after the session insert and reopened here for the audit insert.
            myDBmanager.openConnection(thisConn)
            sqlCmd.ExecuteNonQuery()
            sqlCmd.Connection.Close()
            sqlCmd.Dispose()

            ' Set before the audit insert runs, so the caller receives this key even if that
            ' insert then fails.
            thisUserActivityPK = myDBmanager.CreatePrimaryKey(Database_SQL.TBL_ACTIVITY_AUDIT)
            
            ' The placeholder audit row has an empty zone, call start and end both set to now,
            ' calling number 'web', and zero durations. submitRequest later fills in the zone, end
            ' time and requested start and duration.
            thisSQL = "INSERT INTO tbl_Activity_Audit " _
                        & "(fPK, rUser, rZone, " _
                        & "fCallStartTime, fCallStartDate, fCallEndTime, fCallEndDate, " _
                        & "fCallingNumber, " _
                        & "fStartTimeRequested, fStartDateRequested, " _
                        & "fDurationRequested, fDurationMinutes" _
                        & ")" _
                        & "VALUES ('" & thisUserActivityPK & "', '" & Replace(theUserPK, "'", "''") & "', '', " _
                        & "#" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#, #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#," _
                        & "#" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#, #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#, " _
                        & " 'web', " _
                        & "#" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#, #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#" _
                        & ", 0, 0)"

            Dim sqlCmd3 As New OleDbCommand(thisSQL)

            sqlCmd3.Connection = thisConn
            myDBmanager.openConnection(thisConn)
            sqlCmd3.ExecuteNonQuery()
            sqlCmd3.Connection.Close()
            sqlCmd3.Dispose()

            createUserSession = thisSessionPK
        Catch ex As Exception

        Finally
            Try
                thisConn.Close()
                thisConn.Dispose()
                thisConn2.Close()
                thisConn2.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Matches login and password against a user and tenant that are both not deleted, for users
    ''' who are not indirect-login. On a match, it fills the outputs and creates a session. It
    ''' returns the session key, or an empty string when nothing matched or session creation failed.
    ''' Fill errors are not caught here.
    ''' </summary>
    Public Function auth_User(ByRef thisConn As OleDbConnection, ByRef theUserName As String, ByRef theTenantName As String, _
                ByRef theUserPK As String, ByRef theSessionID As String, ByRef theActivityPK As String, _
                ByVal thisUserID As String, ByVal thisUserAccessCode As String, _
                Optional ByRef tenantPK As String = "", Optional ByRef TenantAddressPK As String = "", _
                Optional ByRef isAdministrator As Boolean = False) As String
        'Determine whether the UserID/Pwd combo is in DB.
        'Need to get the UserPK so we can then do stuff with it

        theUserName = ""
        theTenantName = ""
        Dim theSession As String = ""

        Dim thisSQL As String = _
                        "SELECT tbl_User.*, tbl_User.fPK as UserPK, tbl_Tenant.fName as TenantName, " _
                        & " tbl_Tenant.rBillingAddress as TenantAddressPK " _
                        & " FROM tbl_User INNER JOIN tbl_Tenant ON tbl_User.rTenant = tbl_Tenant.fPK " _
                        & " WHERE fLogin = '" & Replace(thisUserID, "'", "''") & "' AND fPassword = '" & Replace(thisUserAccessCode, "'", "''") & "' AND tbl_User.fDeleted = " & BOOL_DB_NO & " AND tbl_Tenant.fDeleted = " & BOOL_DB_NO _
                        & " AND fIndirectLogin = " & BOOL_DB_NO

        Dim thisDataAdapter2 As New OleDbDataAdapter(thisSQL, thisConn)
        Dim thisDataset2 As New DataSet

        thisDataAdapter2.Fill(thisDataset2)
        Dim thisTable2 As New DataTable
        thisTable2 = thisDataset2.Tables(0)

        If thisTable2.Rows.Count > 0 Then
            ' These casts have no DBNull guard, so a null name, tenant name, tenant key, address
            ' key or admin flag throws to the caller.
            theUserName = CType(thisTable2.Rows(0).Item("fFullName"), String)
            theTenantName = CType(thisTable2.Rows(0).Item("TenantName"), String)
            theUserPK = CType(thisTable2.Rows(0).Item("UserPK"), String)
            theSession = createUserSession(theUserPK, theActivityPK)
            ' theSessionID is left untouched when createUserSession fails, but the tenant and
            ' admin outputs below are still set.
            If theSession <> "" Then
                theSessionID = theSession
            End If
            tenantPK = CType(thisTable2.Rows(0).Item("rTenant"), String)
            TenantAddressPK = CType(thisTable2.Rows(0).Item("TenantAddressPK"), String)

            isAdministrator = CType(thisTable2.Rows(0).Item("fAccountAdministrator"), Boolean)
        End If
        Return theSession
    End Function

    ''' <summary>
    ''' Rebuilds the per-user table tt_Preschedule_web_&lt;thisUserKey&gt; with the user's upcoming
    ''' requests. If the license check fails, it returns False and touches nothing. The caller's
    ''' connection is closed after the drop and again at the end, and a failure during the rebuild
    ''' propagates.
    ''' </summary>
    Public Function getPendingRequests(ByRef thisConn As OleDbConnection, ByVal thisUserPK As String, ByVal thisUserKey As String) As Boolean
        Dim LicenceOK As Boolean
        Dim sAppName As String = ""
        Dim bIsMultiUserLicence As Boolean
        Dim sLicenceStatusDetail As String = ""
        Dim dclObj As New DatabaseManager
        Dim bSuccess As Boolean = False
        Dim thisPendSQL As String
        Dim bIsNewVirsion As Boolean = False

        LicenceOK = WAL.isLicenseValid(Licensing_DLL.ZoneDial_Licensing.AppName.Web_Override_Request, sAppName, bIsMultiUserLicence, sLicenceStatusDetail, bIsNewVirsion)
        If LicenceOK Then

            ' Dropping first lets the later SELECT INTO recreate the table. A missing table only
            ' raises an error that the Catch ignores.
            Dim sqlCmd2 As New OleDbCommand("DROP TABLE tt_Preschedule_web_" & thisUserKey)
            Try

                sqlCmd2.Connection = thisConn
                dclObj.openConnection(thisConn)
                sqlCmd2.ExecuteNonQuery()
            Catch ex As Exception

            Finally
                sqlCmd2.Connection.Close()
                sqlCmd2.Dispose()
            End Try

            thisPendSQL = "SELECT fEndTime, fEndDate, fOPCTagName, TZ.fName AS ZoneName, TZ.fZoneNumber, fDeviceAddress, " _
                                & " fInstanceNumber, fTimeDuration, fDurationMinutes, fObjectCode, fAttribute, fStartDate, fStartTime, " _
                                & " fCallConfirmedTime, fCallConfirmedDate, fExecuteTryCount, fType, TEO.fPK as RequestPK " _
                                & " INTO tt_Preschedule_web_" & thisUserKey & " FROM tbl_Executed_Overrides TEO INNER JOIN tbl_Zone TZ ON TEO.rZone = TZ.fPK " _
                                & " WHERE fExecuted = 0 AND (fCancelled IS NULL OR fCancelled = 0) AND " _
                                & " (fExecuteTryCount IS NULL OR fExecuteTryCount <= " & MAX_RETRY_COUNT & ") " _
                                & " AND ((fStartDate > #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#) OR " _
                                & "      (fEndDate >= #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "# " _
                                & "       AND fEndTime > #" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#)) " _
                                & "       AND fType <> " & CURTAIL_OVERRIDE & " " _
                                & "AND rRequestingUser = '" & Replace(thisUserPK, "'", "''") & "' "

            ' Keeps rows that are not executed, not cancelled, tried at most MAX_RETRY_COUNT
            ' times, not of type CURTAIL_OVERRIDE, and owned by the user. They must also either
            ' start on a later day, or start later today and not have ended before today. For
            ' example, at 10:00 a request starting today at 11:00 is kept and one that started
            ' today at 09:00 is not.
            thisPendSQL = "SELECT fEndTime, fEndDate, fOPCTagName, TZ.fName AS ZoneName, TZ.fZoneNumber, fDeviceAddress, " _
                                & " fInstanceNumber, fTimeDuration, fDurationMinutes, fObjectCode, fAttribute, fStartDate, fStartTime, " _
                                & " fCallConfirmedTime, fCallConfirmedDate, fExecuteTryCount, fType, TEO.fPK as RequestPK " _
                                & " INTO tt_Preschedule_web_" & thisUserKey & " FROM tbl_Executed_Overrides TEO INNER JOIN tbl_Zone TZ ON TEO.rZone = TZ.fPK " _
                                & " WHERE fExecuted = 0 AND (fCancelled IS NULL OR fCancelled = 0) AND " _
                                & " (fExecuteTryCount IS NULL OR fExecuteTryCount <= " & MAX_RETRY_COUNT & ") " _
                                & " AND ((fStartDate > #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#) OR " _
                                & "      (fEndDate >= #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "# " _
                                & "       AND fStartDate = #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "# " _
                                & "       AND fStartTime > #" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#)) " _
                                & "       AND fType <> " & CURTAIL_OVERRIDE & " " _
                                & "AND rRequestingUser = '" & Replace(thisUserPK, "'", "''") & "' "

            Dim sqlCmd As New OleDbCommand(thisPendSQL)
            sqlCmd.Connection = thisConn
            dclObj.openConnection(thisConn)
            sqlCmd.ExecuteNonQuery()
            sqlCmd.Connection.Close()
            sqlCmd.Dispose()

            bSuccess = True
        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' Rebuilds tt_History_web_&lt;thisUserKey&gt; with the user's executed, non-cancelled
    ''' requests. The connection must already be open, because this method never opens it. It
    ''' returns True whenever it returns at all, since a failed SELECT INTO propagates rather than
    ''' giving False.
    ''' </summary>
    Public Function getHistory(ByRef thisDB_Connection As OleDbConnection, ByVal thisUserPK As String, ByVal thisUserKey As String) As Boolean
        Dim bSuccess As Boolean = False


        Try
            Dim sqlCmd2 As New OleDbCommand("DROP TABLE tt_History_web_" & thisUserKey)
            sqlCmd2.Connection = thisDB_Connection
            sqlCmd2.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Dim thisPendSQL As String
        ' Unlike the pending query, there is no date or retry filter here: every executed,
        ' non-cancelled request of the user is copied.
        thisPendSQL = "SELECT fEndTime, fEndDate, fOPCTagName, TZ.fName AS ZoneName, TZ.fZoneNumber, fDeviceAddress, " _
                        & " fInstanceNumber, fTimeDuration, fDurationMinutes, fObjectCode, fAttribute," _
                        & " fSchedulerExecuteDate," _
                        & " fCurtailedDate, fCurtailedTime, " _
                        & " fSchedulerExecuteTime, fStartTime, fStartDate, TEO.fPK as RequestPK, " _
                        & " fCallConfirmedTime, fCallConfirmedDate, fExecuteTryCount, fType " _
                        & " INTO tt_History_web_" & thisUserKey & " FROM tbl_Executed_Overrides TEO INNER JOIN tbl_Zone TZ " _
                        & " ON TEO.rZone = TZ.fPK " _
                        & " WHERE fExecuted = 1 AND (fCancelled IS NULL OR fCancelled = 0) AND " _
                        & " rRequestingUser = '" & Replace(thisUserPK, "'", "''") & "' " _
                        & " ORDER BY fStartDate DESC, fStartTime DESC"

        Dim sqlCmd As New OleDbCommand(thisPendSQL)
        sqlCmd.Connection = thisDB_Connection
        sqlCmd.ExecuteNonQuery()
        bSuccess = True

        Return bSuccess
    End Function

    ''' <summary>
    ''' Rebuilds tt_Active_web_&lt;thisUserKey&gt; with requests that are running now. The caller
    ''' must pass an open connection, and errors after the drop propagate.
    ''' </summary>
    Public Function getActiveRequests(ByRef thisDB_Connection As OleDbConnection, ByVal thisUserPK As String, ByVal thisUserKey As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim thisPendSQL As String
        Dim dDate As String
        Dim sTime As String

        Try
            Dim sqlCmd3 As New OleDbCommand("DROP TABLE tt_Active_web_" & thisUserKey)
            sqlCmd3.Connection = thisDB_Connection
            sqlCmd3.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        ' Date and time are captured once, so every comparison in the query refers to the same
        ' instant.
        dDate = System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture)
        sTime = System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture)

        ' Keeps executed, non-curtailed requests of type 0 or 1 that either started today at or
        ' before now and end later, or started on an earlier day and end today after now. For
        ' example, at 10:00 a request started today at 09:00 and ending at 11:00 qualifies.
        thisPendSQL = "SELECT fEndTime, fEndDate, fOPCTagName, TZ.fName AS ZoneName, TZ.fZoneNumber, fDeviceAddress, " _
                        & " fInstanceNumber, fTimeDuration, fDurationMinutes, fObjectCode, fAttribute, fStartDate, fStartTime, " _
                        & " fCallConfirmedTime, fCallConfirmedDate, fExecuteTryCount, fType, TEO.fPK as RequestPK " _
                        & " INTO tt_Active_web_" & thisUserKey & " FROM tbl_Executed_Overrides TEO INNER JOIN tbl_Zone TZ ON TEO.rZone = TZ.fPK " _
                        & " WHERE fExecuted = 1 AND " _
                        & "  ( " _
                        & "  ( " _
                        & "   (fStartDate = #" & dDate & "#  AND fStartTime <= #" & sTime & "#) " _
                        & "     AND (" _
                        & "       fEndDate > #" & dDate & "#" _
                        & "         OR " _
                        & "       (fEndDate = #" & dDate & "# AND fEndTime > #" & sTime & "#)" _
                        & "     )" _
                        & "    ) " _
                        & "  OR " _
                        & "   (fStartDate < #" & dDate & "# AND fEndDate = #" & dDate & "# AND fEndTime > #" & sTime & "#) " _
                        & " )" _
                        & " AND (fCurtailed IS NULL OR fCurtailed = 0) " _
                        & " AND (fType = 0 OR fType = 1) " _
                        & " AND rRequestingUser = '" & Replace(thisUserPK, "'", "''") & "' "

        Dim sqlCmd As New OleDbCommand(thisPendSQL)
        sqlCmd.Connection = thisDB_Connection
        sqlCmd.ExecuteNonQuery()
        bSuccess = True

        Return bSuccess
    End Function

    ''' <summary>
    ''' Rebuilds tt_Failed_web_&lt;thisUserKey&gt; with requests that ran out of retries. The caller
    ''' must pass an open connection.
    ''' </summary>
    Public Function getFailedRequests(ByRef thisDB_Connection As OleDbConnection, ByVal thisUserPK As String, ByVal thisUserKey As String) As Boolean
        Dim bSuccess As Boolean = False
        Dim thisPendSQL As String
        Dim dDate As String
        Dim sTime As String

        Try
            Dim sqlCmd3 As New OleDbCommand("DROP TABLE tt_Failed_web_" & thisUserKey)
            sqlCmd3.Connection = thisDB_Connection
            sqlCmd3.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        dDate = System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture)
        sTime = System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture)
        ' Keeps unexecuted, non-cancelled requests with a try count above MAX_RETRY_COUNT, which
        ' is the opposite side of the retry test in getPendingRequests. A NULL count never
        ' compares greater, so untried requests stay out.
        thisPendSQL = "SELECT fEndTime, fEndDate, fOPCTagName, TZ.fName AS ZoneName, TZ.fZoneNumber, fDeviceAddress, " _
                        & " fInstanceNumber, fTimeDuration, fDurationMinutes, fObjectCode, fAttribute, fStartDate, fStartTime, " _
                        & " fCallConfirmedTime, fCallConfirmedDate, fExecuteTryCount, fType, TEO.fPK as RequestPK " _
                        & " INTO tt_Failed_web_" & thisUserKey & " FROM tbl_Executed_Overrides TEO INNER JOIN tbl_Zone TZ ON TEO.rZone = TZ.fPK " _
                        & " WHERE fExecuted = 0 AND (fCancelled IS NULL OR fCancelled = 0) " _
                        & " AND fExecuteTryCount > " & MAX_RETRY_COUNT & " " _
                        & "AND rRequestingUser = '" & Replace(thisUserPK, "'", "''") & "' "

        Dim sqlCmd As New OleDbCommand(thisPendSQL)
        sqlCmd.Connection = thisDB_Connection
        sqlCmd.ExecuteNonQuery()
        bSuccess = True

        Return bSuccess
    End Function

    ''' <summary>
    ''' Fills the caller's DataSet with the zones linked to the user, ordered by zone number. It
    ''' hands back the new adapter through MyCommand so the caller can reuse it. It returns True or
    ''' throws.
    ''' </summary>
    Public Function getZones(ByRef MyConnection As OleDbConnection, ByRef MyCommand As OleDbDataAdapter, _
                      ByRef MyDataset As DataSet, ByVal thisUserPK As String) As Boolean

        getZones = False
        Dim thisSQL As String = "SELECT tbl_Zone.fName as ZoneName, fZoneNumber, tbl_Zone.fPK as ZonePK, " _
                    & " tbl_Zone.fObjectCode as ObjectType " _
                    & " FROM (tbl_User INNER JOIN rel_Users_to_Zones ON tbl_User.fPK = rel_Users_to_Zones.rUser) " _
                    & " INNER JOIN tbl_Zone ON rel_Users_to_Zones.rZone = tbl_Zone.fPK" _
                    & " WHERE tbl_User.fPK = '" & Replace(thisUserPK, "'", "''") & "' ORDER BY fZoneNumber"

        MyCommand = New OleDbDataAdapter(thisSQL, MyConnection)
        MyCommand.Fill(MyDataset)
        getZones = True
    End Function

    ''' <summary>
    ''' Reports the remaining and elapsed minutes of one override and its zone label. With no
    ''' matching row, it returns False with remMinutes 1 and remHours 0 and leaves elapsedMinutes
    ''' and zoneDescription unset.
    ''' </summary>
    Public Function getRemainingTime(ByRef MyConnection As OleDbConnection, ByVal thisRequestPK As String, ByRef remMinutes As Integer, ByRef remHours As Integer, ByRef zoneDescription As String, ByRef elapsedMinutes As Integer) As Boolean
        getRemainingTime = False
        Dim thisDataset As New DataSet
        Dim sSQL As String
        Dim sZoneName As String = ""
        Dim sZonePK As String = ""
        Dim thisEndTime As DateTime
        Dim thisEndDate As DateTime
        Dim thisStartTime As DateTime
        Dim thisStartDate As DateTime
        remMinutes = 1
        remHours = 0

        sSQL = "SELECT fEndTime, fEndDate, rZone, fStartDate, fStartTime FROM tbl_Executed_Overrides WHERE fPK = '" & Replace(thisRequestPK, "'", "''") & "'"
        Dim thisDataAdapter As New OleDbDataAdapter(sSQL, MyConnection)
        thisDataAdapter.Fill(thisDataset)

        Dim thisTable As New DataTable
        thisTable = thisDataset.Tables(0)

        Dim dCurrentTime As DateTime = System.DateTime.Now
        Dim lDiff As Long
        Dim lzoneNumber As Long

        If thisTable.Rows.Count > 0 Then
            thisEndTime = CType(thisTable.Rows(0).Item("fEndTime"), DateTime)
            thisEndDate = CType(thisTable.Rows(0).Item("fEndDate"), DateTime)
            ' fEndDate and fEndTime are stored separately, so the date part of one is joined with
            ' the hour and minute of the other; seconds are dropped.
            thisEndDate = New DateTime(thisEndDate.Year, thisEndDate.Month, thisEndDate.Day, thisEndTime.Hour, thisEndTime.Minute, 0)
            lDiff = DateDiff(DateInterval.Minute, dCurrentTime, thisEndDate)

            thisStartTime = CType(thisTable.Rows(0).Item("fStartTime"), DateTime)
            thisStartDate = CType(thisTable.Rows(0).Item("fStartDate"), DateTime)
            thisStartDate = New DateTime(thisStartDate.Year, thisStartDate.Month, thisStartDate.Day, thisStartTime.Hour, thisStartTime.Minute, 0)
            elapsedMinutes = DateDiff(DateInterval.Minute, thisStartDate, dCurrentTime)

            ' If 145 minutes remain, remHours is 2 and remMinutes is 25. Up to 59 minutes,
            ' including negative values once the end has passed, all go into remMinutes with
            ' remHours 0.
            If lDiff > 59 Then
                remHours = Math.Floor(lDiff / 60)
                remMinutes = lDiff Mod 60
            Else
                remMinutes = lDiff
            End If

            ' Success also requires the zone row to exist, because getZoneData returns an empty
            ' string when it does not.
            zoneDescription = getZoneData(MyConnection, CType(thisTable.Rows(0).Item("rZone"), String), lzoneNumber, sZoneName, sZonePK)
            If zoneDescription <> "" Then
                getRemainingTime = True
            End If

        End If
        Return getRemainingTime
    End Function

    ''' <summary>
    ''' Looks up one zone by key and returns its label as number followed by name in parentheses.
    ''' For zone 12 named Lobby, the label is 12 (Lobby). The outputs are reset first, so a missing
    ''' zone gives 0, empty strings and an empty label.
    ''' </summary>
    Public Function getZoneData(ByRef MyConnection As OleDbConnection, ByVal thisPK As String, ByRef thisZoneNumber As Long, ByRef thisZoneName As String, ByRef thisZonePK As String) As String

        getZoneData = ""
        Dim thisDataset As New DataSet
        Dim sSQL As String
        thisZoneNumber = 0
        thisZoneName = ""
        thisZonePK = ""
        sSQL = "SELECT * FROM tbl_Zone WHERE fPK = '" & Replace(thisPK, "'", "''") & "'"
        Dim thisDataAdapter As New OleDbDataAdapter(sSQL, MyConnection)
        thisDataset = New DataSet
        thisDataAdapter.Fill(thisDataset)

        Dim thisTable As New DataTable
        thisTable = thisDataset.Tables(0)
        If thisTable.Rows.Count > 0 Then
            With thisTable.Rows(0)
                thisZoneNumber = CType(.Item("fZoneNumber"), Long)
                thisZoneName = CType(.Item("fName"), String)
                thisZonePK = CType(.Item("fPK"), String)
                getZoneData = .Item("fZoneNumber") & " (" & .Item("fName") & ")"
            End With

        End If
        Return getZoneData
    End Function

    ''' <summary>
    ''' Records one override request on the caller's already-open connection. It first completes the
    ''' activity audit row created by createUserSession, then inserts an unexecuted row into
    ''' tbl_Executed_Overrides. It returns True, or throws on any database error.
    ''' </summary>
    Public Function submitRequest(ByRef thisConn As OleDbConnection, ByVal thisStartDateTime As DateTime, _
                            ByVal thisStartTime As String, ByVal thisStartDate As String, ByVal thisZonePK As String, _
                            ByVal thisSessionID As String, ByVal thisRequestHours As Integer, _
                            ByVal thisRequestMinutes As Int16, ByVal thisActivityPK As String, _
                            ByVal thisUserPK As String, Optional ByVal thisType As Integer = 0) As Boolean
        Dim thisSQL As String
        Dim bSuccess As Boolean = False
        Dim thisEndTimeAsString As String
        Dim thisEndDateAsString As String
        ' The new key is kept in the NewOverridePK field as well as written into the inserted row.
        NewOverridePK = myDBmanager.CreatePrimaryKey(Database_SQL.TBL_EXECUTED_OVERRIDES)

        Dim dCurrentDateTime As String = "#" & System.DateTime.Now.ToString("T", CultureInfo.InvariantCulture) & "#"
        Dim dCurrentDate As String = "#" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#"
        ' The end is computed from thisStartDateTime, while the stored start comes from the
        ' thisStartTime and thisStartDate strings, so all three must describe the same moment. For
        ' example, a 23:00 start with 2 hours and 0 minutes ends at 01:00 on the next day.
        Dim dCompleteTime As DateTime = DateAdd(DateInterval.Hour, thisRequestHours, thisStartDateTime)
        dCompleteTime = DateAdd(DateInterval.Minute, thisRequestMinutes, dCompleteTime)

        Dim sqlCmd2 As New OleDbCommand("UPDATE tbl_Activity_Audit SET rZone = '" & Replace(thisZonePK, "'", "''") & "', " _
                                        & "fCallEndTime = #" & System.DateTime.Now.ToString("t", CultureInfo.InvariantCulture) & "#, fCallEndDate = #" & System.DateTime.Now.ToString("d", CultureInfo.InvariantCulture) & "#, " _
                                        & "fStartTimeRequested = ?, " _
                                        & "fStartDateRequested = ?, " _
                                        & "fDurationRequested = " & thisRequestHours & ", fDurationMinutes = " & thisRequestMinutes _
                                        & " WHERE fPK = ?")
        ' OLE DB binds ? markers by position, so parameters must be added in the order the markers
        ' appear: start time, start date, then the audit key.
        sqlCmd2.Parameters.AddWithValue("?", thisStartTime)
        sqlCmd2.Parameters.AddWithValue("?", thisStartDate)
        ' Concatenating with an empty string turns a Nothing key into an empty string before it is
        ' bound.
        sqlCmd2.Parameters.AddWithValue("?", thisActivityPK & "")
        sqlCmd2.Connection = thisConn
        sqlCmd2.ExecuteNonQuery()

        ' Format "T" keeps seconds, unlike the "t" used for session and audit times.
        thisEndTimeAsString = "#" & dCompleteTime.ToString("T", CultureInfo.InvariantCulture) & "#"
        thisEndDateAsString = "#" & dCompleteTime.ToString("d", CultureInfo.InvariantCulture) & "#"

        thisSQL = "INSERT INTO tbl_Executed_Overrides" _
                & "(fPK, rActivity, rZone, fStartTime, " _
                & " fStartDate, fEndTime, fEndDate, fTimeDuration, rRequestingUser, fExecuted, " _
                & " fDurationMinutes, " _
                & "fCallConfirmedDate, fCallConfirmedTime, fType) " _
                & "VALUES ('" & NewOverridePK & "', '" & Replace(thisActivityPK, "'", "''") & "', '" & Replace(thisZonePK, "'", "''") & "', ?," _
                & " ?, " _
                & thisEndTimeAsString & ", " _
                & thisEndDateAsString & ", " _
                & thisRequestHours & ", '" & Replace(thisUserPK, "'", "''") & "', " _
                & 0 & ", " & thisRequestMinutes & ", " _
                & dCurrentDate & ", " _
                & dCurrentDateTime & ", " & thisType & ")"

        Dim sqlCmd As New OleDbCommand(thisSQL)
        ' Binds the two ? markers in the VALUES list, in the same order as the fStartTime and
        ' fStartDate columns.
        sqlCmd.Parameters.AddWithValue("?", thisStartTime)
        sqlCmd.Parameters.AddWithValue("?", thisStartDate)
        sqlCmd.Connection = thisConn
        sqlCmd.ExecuteNonQuery()

        bSuccess = True
        Return bSuccess
    End Function

    ''' <summary>
    ''' Loads holiday dates in the inclusive range, sorted ascending, into listHolidays starting at
    ''' index 1, so index 0 is left at its existing or default value. With no matching rows, the
    ''' array is left as passed in. Query errors propagate.
    ''' </summary>
    Public Function getHolidays(ByRef thisConn As OleDbConnection, ByRef listHolidays() As DateTime, _
                        Optional ByVal startDate As DateTime = DEFAULT_START_DATE, Optional ByVal endDate As DateTime = #1/1/2057#) As Boolean
        Dim sSQL As String
        Dim thisDBReader As OleDbDataReader

        Dim iHoliday As Integer = 1 'start the list of holiday dates to 1
        getHolidays = False
        Try
            ' The drop's result is not used afterwards; any error it raises, such as a missing
            ' table, is ignored.
            Dim sqlCmd As New OleDbCommand("DROP TABLE tbl_Holidays_temp")
            sqlCmd.Connection = thisConn
            sqlCmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try

        sSQL = "SELECT * FROM tbl_Holidays " _
              & " WHERE fHoliday >= #" & startDate.ToString("d", CultureInfo.InvariantCulture) & "# AND fHoliday <= #" & endDate.ToString("d", CultureInfo.InvariantCulture) & "# " _
              & " ORDER BY fHoliday"

        Dim sqlCmd2 As New OleDbCommand(sSQL)
        sqlCmd2.Connection = thisConn
        thisDBReader = sqlCmd2.ExecuteReader

        While thisDBReader.Read

            ' The array grows by one element per row. Two holidays leave it with upper bound 2,
            ' with entries at indices 1 and 2.
            ReDim Preserve listHolidays(iHoliday)
            ' Reads column ordinal 1 of SELECT *, so this depends on the physical column order of
            ' tbl_Holidays.
            listHolidays(iHoliday) = thisDBReader.GetDateTime(1)
            iHoliday += 1
        End While
        thisDBReader.Close()


        getHolidays = True

    End Function

End Class
