''' <summary>
''' Drives Database_SQL and DBL_OverrideRequest against a seeded test database, checking both their
''' return values and the rows they leave behind. xUnit builds a new instance for each test, so the
''' constructor seeds the site again for every test. Tests then add their own override, holiday and
''' audit rows through Exec or SeedOverride. Most tests open a connection with
''' TestDatabase.OpenConnection, pass it to the layer methods and close it before reading results
''' through db.Scalar or db.Rows. Several calls run inside TestDatabase.DayFirst, so dates must be
''' stored and parsed correctly under a day-first culture.
''' </summary>
Public Class DatabaseLayerTests
    Private ReadOnly db As New TestDatabase
    Private ReadOnly layer As New Database_SQL
    ''' <summary>
    ''' Captured once per instance, so the rows a test seeds and the dates it asserts refer to the
    ''' same day.
    ''' </summary>
    Private ReadOnly today As Date = Date.Today

    Public Sub New()
        db.SeedSite()
    End Sub

    ''' <summary>
    ''' Every seeded override uses zone Z1, user U1, a duration of 2 with 15 minutes, and type 0.
    ''' Start and end are each split into a date column and a time column. The three flags are
    ''' Object so a test can pass Nothing as well as 0, 1 or -1.
    ''' </summary>
    Private Sub SeedOverride(ByVal sPK As String, ByVal startAt As Date, ByVal endAt As Date, ByVal executed As Object, _
                             Optional ByVal cancelled As Object = Nothing, Optional ByVal curtailed As Object = Nothing, _
                             Optional ByVal tries As Integer = 0)
        db.Exec("INSERT INTO tbl_Executed_Overrides (fPK, rZone, rRequestingUser, fStartDate, fStartTime, fEndDate, fEndTime, " & _
                "fTimeDuration, fDurationMinutes, fType, fExecuted, fCancelled, fCurtailed, fExecuteTryCount) " & _
                "VALUES (@p0, 'Z1', 'U1', @p1, @p2, @p3, @p4, 2, 15, 0, @p5, @p6, @p7, @p8)", _
                sPK, TestDatabase.StoredDate(startAt.Date), TestDatabase.StoredTime(startAt), TestDatabase.StoredDate(endAt.Date), _
                TestDatabase.StoredTime(endAt), executed, cancelled, curtailed, tries)
    End Sub

    <Fact>
    Public Sub AuthUser_OpensAWebSessionForAnActiveDirectLoginOnly()
        Dim conn As Object = TestDatabase.OpenConnection(GetType(Database_SQL))
        Dim sName As String = "", sTenant As String = "", sUserPK As String = "", sSession As String = "", sActivity As String = ""
        Dim sTenantPK As String = "", sAddressPK As String = "", bAdmin As Boolean

        ' Under a day-first culture too, the session's dates are stored and read back month first.
        Dim sResult As String = ""
        ' On success auth_User returns the new 20-character session key and also hands it back
        ' through the session argument. The name, tenant, user, tenant key, address key and admin
        ' flag are returned the same way.
        TestDatabase.DayFirst(Sub() sResult = layer.auth_User(conn, sName, sTenant, sUserPK, sSession, sActivity, "alice", "secret", sTenantPK, sAddressPK, bAdmin))
        Assert.Equal(20, sResult.Length)
        Assert.Equal(sResult, sSession)
        Assert.Equal({"Alice Smith", "Acme", "U1", "T1", "A1"}, {sName, sTenant, sUserPK, sTenantPK, sAddressPK})
        Assert.True(bAdmin)
        Assert.Equal("U1", db.Scalar("SELECT rUser FROM tbl_WebSessions WHERE fPK = @p0", sSession))
        Assert.Equal("web", db.Scalar("SELECT fCallingNumber FROM tbl_Activity_Audit WHERE fPK = @p0 AND rUser = 'U1'", sActivity))
        ' The session validates only for the user who owns it, here read back under a day-first
        ' culture.
        TestDatabase.DayFirst(Sub() Assert.True(layer.validateSession(sSession, "U1")))
        Assert.False(layer.validateSession(sSession, "U2"))
        ' The last-active time is forced to 1899-12-30, Jet's zero date. This lets the next
        ' assertion prove that updateActiveTime wrote a new time.
        db.Exec("UPDATE tbl_WebSessions SET fLastActiveTime = '1899-12-30 00:00:00'")
        layer.updateActiveTime(sSession)
        Assert.NotEqual(New Date(1899, 12, 30), db.Scalar("SELECT fLastActiveTime FROM tbl_WebSessions"))

        ' Each of these three failing logins returns an empty string: a wrong password, a user
        ' flagged for indirect login (-1 is Jet's True), and a deleted tenant.
        Assert.Equal("", layer.auth_User(conn, sName, sTenant, sUserPK, sSession, sActivity, "alice", "wrong"))
        db.Exec("UPDATE tbl_User SET fIndirectLogin = -1")
        Assert.Equal("", layer.auth_User(conn, sName, sTenant, sUserPK, sSession, sActivity, "alice", "secret"))
        ' The indirect flag is reset first so that only the tenant's deletion causes the last
        ' refusal.
        db.Exec("UPDATE tbl_User SET fIndirectLogin = 0; UPDATE tbl_Tenant SET fDeleted = -1")
        Assert.Equal("", layer.auth_User(conn, sName, sTenant, sUserPK, sSession, sActivity, "alice", "secret"))
        conn.Close()
    End Sub

    <Fact>
    Public Sub SubmitRequest_StoresTheOverrideWithJetDates()
        ' The login's audit row, which has no session value.
        db.Exec("INSERT INTO tbl_Activity_Audit (fPK, rUser) VALUES ('AC1', 'U1')")
        Dim conn As Object = TestDatabase.OpenConnection(GetType(Database_SQL))
        Dim startAt As New Date(2026, 12, 24, 22, 0, 0)
        ' A 22:00 start on 24 December plus 2 hours 30 minutes ends at 00:30, which is why
        ' fEndDate is 25 December. The date text is given month first even though the culture is
        ' day-first.
        TestDatabase.DayFirst(Sub() Assert.True(layer.submitRequest(conn, startAt, "10:00 PM", "12/24/2026", "Z1", "SES1", 2, 30, "AC1", "U1")))
        conn.Close()

        Dim row As DataRow = db.Rows("SELECT * FROM tbl_Executed_Overrides").Rows(0)
        ' Time columns come back on Jet's zero date 1899-12-30, and date columns at midnight.
        Assert.Equal(New Date(1899, 12, 30, 22, 0, 0), CDate(row("fStartTime")))
        Assert.Equal(startAt.Date, CDate(row("fStartDate")))
        Assert.Equal(New Date(1899, 12, 30, 0, 30, 0), CDate(row("fEndTime")))
        Assert.Equal(New Date(2026, 12, 25), CDate(row("fEndDate")))
        Assert.Equal({"Z1", "U1", "AC1"}, {row("rZone"), row("rRequestingUser"), row("rActivity")})
        Assert.Equal(0, row("fExecuted"))
        ' The login's audit row is updated with the requested start time.
        Assert.Equal(New Date(1899, 12, 30, 22, 0, 0), CDate(db.Scalar("SELECT fStartTimeRequested FROM tbl_Activity_Audit WHERE fPK = 'AC1'")))
    End Sub

    <Fact>
    Public Sub RequestLists_FillTheUsersTemporaryTables()
        ' Five overrides cover a finished run, an active one, a curtailed one, a failed one with
        ' six tries and a cancelled one. Three of them reach the history table.
        SeedOverride("DONE", today.AddDays(-3), today.AddDays(-3).AddHours(2), 1)
        SeedOverride("ACTIVE", today, today.AddDays(1), 1)
        SeedOverride("CUT", today, today.AddDays(1), 1, curtailed:=1)
        SeedOverride("FAILED", today.AddDays(-1), today.AddDays(-1).AddHours(1), 0, tries:=6)
        SeedOverride("GONE", today.AddDays(-2), today.AddDays(-2).AddHours(1), 1, cancelled:=-1)
        Dim conn As Object = TestDatabase.OpenConnection(GetType(Database_SQL))

        Assert.True(layer.getHistory(conn, "U1", "K1"))
        TestDatabase.DayFirst(Sub() Assert.True(layer.getActiveRequests(conn, "U1", "K1")))
        Assert.True(layer.getFailedRequests(conn, "U1", "K1"))
        ' With nothing pending, getPendingRequests returns False and creates no tt_Preschedule
        ' table, as the sqlite_master count below confirms.
        Assert.False(layer.getPendingRequests(conn, "U1", "K1"))
        conn.Close()

        Assert.Equal(3L, db.Scalar("SELECT COUNT(*) FROM tt_History_web_K1"))
        Assert.Equal("ACTIVE", db.Scalar("SELECT RequestPK FROM tt_Active_web_K1"))
        Assert.Equal("FAILED", db.Scalar("SELECT RequestPK FROM tt_Failed_web_K1"))
        Assert.Equal(0L, db.Scalar("SELECT COUNT(*) FROM sqlite_master WHERE name = 'tt_Preschedule_web_K1'"))
        ' The active row's start date, written under a day-first culture, must still read back as
        ' today.
        Assert.Equal(today, CDate(db.Scalar("SELECT fStartDate FROM tt_Active_web_K1")))
    End Sub

    <Fact>
    Public Sub ZoneLookups_ReadZonesRemainingTimeAndHolidays()
        ' The active override started 30 minutes ago and ends in 150. Seconds pass while the test
        ' runs, so the ranges below allow 149–150 minutes remaining and 29–30 elapsed.
        Dim endAt As Date = Date.Now.AddMinutes(150)
        SeedOverride("ACTIVE", Date.Now.AddMinutes(-30), endAt, 1)
        db.Exec("INSERT INTO tbl_Holidays VALUES ('H1', '2026-12-25 00:00:00', 'Christmas'), ('H2', '2026-01-01 00:00:00', 'New Year'), ('H3', '2030-01-01 00:00:00', 'Later')")
        Dim conn As Object = TestDatabase.OpenConnection(GetType(Database_SQL))

        Dim lNumber As Long, sName As String = "", sPK As String = ""
        ' getZoneData formats a zone as "number (name)" and returns an empty string for an unknown
        ' zone.
        Assert.Equal("3 (Lobby)", layer.getZoneData(conn, "Z1", lNumber, sName, sPK))
        Assert.Equal("", layer.getZoneData(conn, "NONE", lNumber, sName, sPK))

        Dim adapter As Object = Nothing
        Dim ds As New DataSet
        Assert.True(layer.getZones(conn, adapter, ds, "U1"))
        ' getZones fills the adapter's DataSet with the user's zones, Lobby before Office.
        Assert.Equal({"Lobby", "Office"}, {ds.Tables(0).Rows(0)("ZoneName"), ds.Tables(0).Rows(1)("ZoneName")})

        Dim iMinutes, iHours, iElapsed As Integer
        Dim sZone As String = ""
        Assert.True(layer.getRemainingTime(conn, "ACTIVE", iMinutes, iHours, sZone, iElapsed))
        Assert.Equal("3 (Lobby)", sZone)
        Assert.InRange(iHours * 60 + iMinutes, 149, 150)
        Assert.InRange(iElapsed, 29, 30)
        Assert.False(layer.getRemainingTime(conn, "NONE", iMinutes, iHours, sZone, iElapsed))

        Dim holidays() As Date = Nothing
        TestDatabase.DayFirst(Sub() Assert.True(layer.getHolidays(conn, holidays, #1/1/2026#, #12/31/2026#)))
        ' Element 0 holds Date.MinValue, followed by the two 2026 holidays in date order. The 2030
        ' holiday lies outside the requested range and is left out.
        Assert.Equal({Date.MinValue, #1/1/2026#, #12/25/2026#}, holidays)
        conn.Close()
    End Sub

    <Fact>
    Public Sub UserProfileTables_CopyTheUserAndZonesForGetUserInfo()
        Dim conn As Object = TestDatabase.OpenConnection(GetType(Database_SQL))
        ' The key K2 is appended to the names of the temporary tables: the _2 table gets two rows
        ' and the _3 table has zones up to number 7.
        layer.createUserProfileTables(True, True, True, conn, "K2", "T1", "U1")
        conn.Close()
        Assert.Equal(2L, db.Scalar("SELECT COUNT(*) FROM tmptbl_User_Info_2K2"))
        Assert.Equal(7L, db.Scalar("SELECT MAX(fZoneNumber) FROM tmptbl_User_Info_3K2"))

        Dim sFirst As String = "", sLast As String = "", sEmail As String = "", sPhone As String = "", sLogin As String = "", sPassword As String = ""
        Dim bAdmin As Boolean
        ' getUserInfo reads the copied user through key K2 and returns False for a key with no
        ' tables.
        Assert.True(layer.getUserInfo("U1", "K2", sFirst, sLast, sEmail, sPhone, sLogin, sPassword, bAdmin))
        Assert.Equal({"Alice", "Smith", "alice", "secret", ""}, {sFirst, sLast, sLogin, sPassword, sPhone})
        Assert.True(bAdmin)
        Assert.False(layer.getUserInfo("U1", "NONE", sFirst, sLast, sEmail, sPhone, sLogin, sPassword, bAdmin))

        ' Dropping succeeds once; the second drop of the same table returns False because the
        ' table is gone.
        Assert.True(layer.DropTable("tmptbl_User_Info_K2"))
        Assert.False(layer.DropTable("tmptbl_User_Info_K2"))
        Assert.True(layer.executeSQL("UPDATE tbl_User SET fEmail = 'a@example.com'"))
        Assert.False(layer.executeSQL("UPDATE tbl_Nothing SET fEmail = ''"))
        Assert.Equal("a@example.com", db.Scalar("SELECT fEmail FROM tbl_User"))
        ' The remaining calls only check that testTransaction returns False, that helloWorld's
        ' text starts with the expected prefix, and that Main runs without throwing.
        Assert.False(layer.testTransaction(True, True))
        Assert.StartsWith("Hello World at ", layer.helloWorld())
        layer.Main()
    End Sub

    <Fact>
    Public Sub GetRequest_ReadsTheStateFromTheFlags()
        SeedOverride("EXEC", today, today.AddHours(2), 1)
        ' Flags map to states as follows: executed alone gives 1, executed and curtailed gives 2,
        ' cancelled (-1) gives -1, and a NULL executed flag gives 0.
        SeedOverride("CUT", today, today.AddHours(2), 1, 0, 1)
        SeedOverride("GONE", today, today.AddHours(2), 1, -1)
        SeedOverride("NEW", today, today.AddHours(2), Nothing)
        Dim manager As New DBL_OverrideRequest
        Dim info As DBL_OverrideRequest.RequestInfo

        Dim states As New List(Of Integer)
        For Each sPK As String In {"EXEC", "CUT", "GONE", "NEW"}
            Assert.True(manager.getRequest(sPK, info))
            states.Add(info.RequestState)
        Next
        Assert.Equal({1, 2, -1, 0}, states.ToArray)
        ' After the loop, info holds the NEW request. Its zone Z1 reads back as Lobby number 3,
        ' and iMinutes matches the seeded 15 minutes.
        Assert.Equal({"Lobby", "3"}, {info.ZoneName, info.ZoneNum})
        Assert.Equal(15S, info.iMinutes)
        Assert.False(manager.getRequest("NONE", info))
    End Sub
End Class
