Imports System.Web
Imports System.Web.UI.WebControls

''' <summary>
''' Tests the data-layer code against a freshly seeded database, through an OleDb connection of the
''' type that code takes; TestDatabase sets ZONEDIAL_DB, so code that opens its own connection
''' reaches the same file.
''' </summary>
Public Class WebLinkDataTests
    Private ReadOnly db As New TestDatabase
    Private ReadOnly conn As Object

    Public Sub New()
        db.SeedSite()
        ' The connection type is looked up in the assembly holding LinkedUsers, so the object has
        ' the type that Security and Utilities take.
        conn = TestDatabase.OpenConnection(GetType(LinkedUsers))
    End Sub

    ''' <summary>
    ''' Wraps auth_User and throws away the outputs no test checks; the result is the new session
    ''' key, or an empty string when no session is opened.
    ''' </summary>
    Private Function Login(ByVal sLogin As String, ByVal sPassword As String, ByRef sUserPK As String, ByRef bSupervisor As Boolean) As String
        Dim sName As String = "", sTenant As String = "", sSession As String = "", sActivity As String = ""
        Dim sTenantPK As String = "", sAddressPK As String = "", bAdmin As Boolean
        Return Security.auth_User(conn, sName, sTenant, sUserPK, sSession, sActivity, sLogin, sPassword, sTenantPK, sAddressPK, bAdmin, bSupervisor)
    End Function

    <Fact>
    Public Sub SecurityAuthUser_OpensASessionForAnActiveDirectLoginOnly()
        Dim sUserPK As String = "", bSupervisor As Boolean = True
        Dim sSession As String = Login("alice", "secret", sUserPK, bSupervisor)
        Assert.Equal("U1", sUserPK)
        ' bSupervisor was preset to True, so False shows the call resets it for this tenant.
        Assert.False(bSupervisor)
        Assert.Equal("U1", db.Scalar("SELECT rUser FROM tbl_WebSessions WHERE fPK = @p0", sSession))
        ' A successful login writes one audit row for the user.
        Assert.Equal(1L, db.Scalar("SELECT COUNT(*) FROM tbl_Activity_Audit WHERE rUser = 'U1'"))
        ' A new login ends the user's earlier session.
        Dim sSecond As String = Login("alice", "secret", sUserPK, bSupervisor)
        ' Only the second session's row remains.
        Assert.Equal(sSecond, db.Scalar("SELECT fPK FROM tbl_WebSessions"))
        ' Jet reads the session's date literals month first, whatever the server's culture.
        TestDatabase.DayFirst(Sub() sSession = Login("alice", "secret", sUserPK, bSupervisor))
        ' The stored created date must still read as today after the login ran under day-first
        ' culture.
        Assert.Equal(Date.Today, CDate(db.Scalar("SELECT fCreatedDate FROM tbl_WebSessions WHERE fPK = @p0", sSession)))

        ' An empty password gives no session rather than an exception.
        Assert.Equal("", Login("alice", "", sUserPK, bSupervisor))
        ' A failure inside the login, here a missing full name, is no session either.
        db.Exec("UPDATE tbl_User SET fFullName = NULL")
        Assert.Equal("", Login("alice", "secret", sUserPK, bSupervisor))
        db.Exec("UPDATE tbl_User SET fDeleted = -1")
        ' fDeleted -1 is VB True, and a deleted user gets no session.
        Assert.Equal("", Login("alice", "secret", sUserPK, bSupervisor))
    End Sub

    <Fact>
    Public Sub NewUser_CreatesTheRowAndAnIndirectUserLogsInByItsKeyOnly()
        Dim sPK As String = ""
        ' sPK holds the new user's key once Create has run.
        Dim bob As New User(sPK, "Bob", "Jones", "bob", "pw12", "555-0100", "bob@example.com", True, False, Nothing, False, "T1")
        Assert.True(bob.Create())
        Dim row As DataRow = db.Rows("SELECT * FROM tbl_User WHERE fPK = @p0", sPK).Rows(0)
        ' The full name is first and last name joined by a space.
        Assert.Equal({"Bob Jones", "bob", "pw12", "555-0100", "bob@example.com", "T1"}, _
                     {row("fFullName"), row("fLogin"), row("fPassword"), row("fPhoneNumber"), row("fEmail"), row("rTenant")})
        Assert.Equal(New Object() {True, False}, {row("fAccountAdministrator"), row("fIndirectLogin")})

        Dim sIndirectPK As String = ""
        ' A root user PK makes an indirect user: login and password become its key without the
        ' first two characters, and it is not an account administrator though True was passed.
        Dim ivy As New User(sIndirectPK, "Ivy", "Lee", "ivy", "pw", "", "", True, False, Nothing, True, "T1", "U1")
        Assert.True(ivy.Create())
        row = db.Rows("SELECT * FROM tbl_User WHERE fPK = @p0", sIndirectPK).Rows(0)
        Assert.Equal({sIndirectPK.Substring(2), sIndirectPK.Substring(2), "U1"}, {row("fLogin"), row("fPassword"), row("rRootUser")})
        Assert.Equal(New Object() {False, True}, {row("fAccountAdministrator"), row("fIndirectLogin")})
        ' Even with those credentials auth_User opens no session for an indirect login.
        Assert.Equal("", Login(sIndirectPK.Substring(2), sIndirectPK.Substring(2), "", False))

        ' The same key twice breaks the table's primary key.
        Assert.False(ivy.Create())
        ' The failure comes back as CurrentError text, not as an exception.
        Assert.Equal("Error processing request (#3401)", ivy.CurrentError)
    End Sub

    <Fact>
    Public Sub OverrideRequest_ReadsTheRequestAndItsState()
        ' Times sit on the 12/30/1899 base; CUT is executed and curtailed and runs 3 h 30 min from
        ' 07:00.
        db.Exec("INSERT INTO tbl_Executed_Overrides (fPK, rZone, fStartDate, fStartTime, fEndDate, fEndTime, fTimeDuration, fDurationMinutes, fExecuted, fCurtailed) " & _
                "VALUES ('CUT', 'Z1', '2026-03-02 00:00:00', '1899-12-30 07:00:00', '2026-03-02 00:00:00', '1899-12-30 10:30:00', 3, 30, 1, 1), " & _
                "('GONE', 'Z2', '2026-03-02 00:00:00', '1899-12-30 07:00:00', '2026-03-02 00:00:00', '1899-12-30 08:00:00', 1, 0, 1, 0)")
        ' GONE is executed but not curtailed, and with the cancelled flag its state must read as
        ' cancelled.
        db.Exec("UPDATE tbl_Executed_Overrides SET fCancelled = -1 WHERE fPK = 'GONE'")
        Dim requests As New OverrideRequest
        Dim info As OverrideRequest.RequestInfo
        Assert.True(requests.getRequest("CUT", info))
        Assert.Equal(OverrideRequest.REQUEST_CURTAILED, info.RequestState)
        ' Zone name, number and PK come from the zone's row, the number as a string.
        Assert.Equal({"Lobby", "3", "Z1"}, {info.ZoneName, info.ZoneNum, info.ZonePK})
        Assert.Equal({3S, 30S}, {info.iHours, info.iMinutes})
        Assert.Equal(New TimeSpan(7, 0, 0), info.StartTime.TimeOfDay)
        Assert.True(requests.getRequest("GONE", info))
        Assert.Equal(OverrideRequest.REQUEST_CANCELED, info.RequestState)
        ' An unknown PK returns False.
        Assert.False(requests.getRequest("NONE", info))
    End Sub

    <Fact>
    Public Sub HelpCard_ShowsUserTenantAccessScheduleAndZones()
        ' The stored URL has spaces around it, and the ByRef URL comes back trimmed.
        db.Exec("INSERT INTO tbl_Configuration (fPK, fAccessPhoneNumber, fWebURL) VALUES ('CF', '5551234567', ' http://site.example/zd ')")
        db.Exec("INSERT INTO tbl_Schedule_Segments VALUES ('S1', 0, 0, @p0)", Utilities.UNOCC_STATE)
        For iDay As Integer = 0 To 4
            ' Segment hours count from the start of the week, with hour 0 on Monday, as the card's
            ' day list shows; iDay 2 gives hours 56 and 66, Wednesday 08:00 to 18:00.
            db.Exec("INSERT INTO tbl_Schedule_Segments VALUES ('S1', @p0, 0, @p1), ('S1', @p2, 0, @p3)", _
                    iDay * 24 + 8, Utilities.OCC_STATE, iDay * 24 + 18, Utilities.UNOCC_STATE)
        Next
        Dim card As New Print_User_Card_Header
        Dim sURL As String = "", sPhone As String = ""
        Dim sCard As String = card.showUserCard("U1", sURL, sPhone, "Web and phone", "Afterhours", True)
        Assert.Equal("http://site.example/zd", sURL)
        Assert.Contains("Help card for Alice Smith, Acme", sCard)
        Assert.Contains("(555) 123-4567", sCard)
        Assert.Contains("<b> http://site.example/zd</b>", sCard)
        Assert.Contains("Login:</td><td><b> alice</b>", sCard)
        Assert.Contains("Monday, Tuesday, Wednesday, Thursday, Friday", sCard)
        ' Zones are listed in number order as number and name, and the card closes the HTML
        ' document.
        Assert.EndsWith("<li>3 - Lobby</li><li>7 - Office</li></ul></body></html>", sCard)

        Dim sWeekly As String = ""
        card.getOccSchedDisplayString("S1", sWeekly)
        Assert.Contains("Monday", sWeekly)
        ' A schedule whose occupied periods run past midnight, one of them over two days.
        db.Exec("INSERT INTO tbl_Schedule VALUES ('S2', 'Nights')")
        ' Hour 22, Monday 22:00, runs to 26, Tuesday 02:00; hour 116, Friday 20:00, runs to 147,
        ' Sunday 03:00, across two midnights.
        For Each iHour As Integer In {0, 22, 26, 116, 147}
            db.Exec("INSERT INTO tbl_Schedule_Segments VALUES ('S2', @p0, 0, @p1)", iHour, _
                    If(iHour = 22 Or iHour = 116, Utilities.OCC_STATE, Utilities.UNOCC_STATE))
        Next
        card.getOccSchedDisplayString("S2", sWeekly)
        Assert.Contains("<li>12 Midnight to 2:00 AM (on) Tuesday</li>", sWeekly)
        Assert.Contains("<li>12 Midnight to 3:00 AM (on) Sunday</li>", sWeekly)
        ' An unknown user gives an empty card.
        Assert.Equal("", New Print_User_Card_Header().showUserCard("NONE", sURL, sPhone, "web", "", False))

        ' With no configured address, a page at the site root gives the site's own.
        db.Exec("UPDATE tbl_Configuration SET fWebURL = NULL")
        ' With no configured URL, a request at the site root yields scheme, host and port with a
        ' trailing slash.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://127.0.0.1:8181/Card.aspx", ""), New HttpResponse(Nothing))
        Try
            sURL = ""
            card.showUserCard("U1", sURL, sPhone, "web", "", True)
        Finally
            ' The fake context is cleared in Finally, so a failed assertion can't leave it for
            ' later tests on this thread.
            HttpContext.Current = Nothing
        End Try
        Assert.Equal("http://127.0.0.1:8181/", sURL)
    End Sub

    <Fact>
    Public Sub ReadConfigurationTable_PutsTheSiteSettingsIntoTheSession()
        db.Exec("INSERT INTO tbl_Configuration (fPK, rMasterTenant, rManagementCompanyAddress, fMINRequestMinutes, fDouble1, fShowMatterNumber) " & _
                "VALUES ('CF', 'T1', 'A1', 30, 800, -1)")
        Dim session As SessionState.HttpSessionState = NewSession()
        Dim sMaster As String = Nothing
        Utilities.readConfigurationTable(conn, session, False, sMaster)
        Assert.Equal("T1", sMaster)
        ' Only the minimum of 30 minutes comes from this row; the other limits come out as 8 and 0
        ' without columns for them here.
        Assert.Equal(New Object() {8, 0, 0, 30}, {session("RequestMaxHours"), session("RequestMinHours"), session("RequestMaxMinutes"), session("RequestMinMinutes")})
        ' fDouble1 becomes InvoiceBaseWidth as a Double, and the row count and summary text come
        ' out with no columns given for them.
        Assert.Equal(New Object() {800.0, 15}, {session("InvoiceBaseWidth"), session("InvoiceRowsPerPage")})
        Assert.True(CBool(session("CustomInvoiceSizing")))
        Assert.True(CBool(session("ShowMatterNumber")))
        Assert.Equal("Afterhours Building Services", session("InvoiceSummaryText"))
        Dim address As Utilities2.ManagementCompany_Address = session("InvoiceReturnAddress")
        ' The ZIP joins code and extension with a hyphen, and the country comes as its
        ' three-letter code.
        Assert.Equal({"12 Main St", "Suite 4", "Albany", "NY", "12207-1234", "USA"}, _
                     {address.Street, address.Street2, address.City, address.State, address.Zip, address.CountryCode3})

        db.Exec("DROP TABLE tbl_Configuration")
        ' With the table gone the master tenant comes back empty, and the error text goes into the
        ' session instead of being thrown.
        Utilities.readConfigurationTable(conn, session, False, sMaster)
        Assert.Equal("", sMaster)
        Assert.Equal("Error processing page (#1023)", session("CurrentError"))
    End Sub

    ''' <summary>
    ''' A session as the host hands one to a page, made without an HttpContext: starting one would
    ''' put the web configuration in place of the test's own, and with it the mail settings.
    ''' </summary>
    Private Shared Function NewSession() As SessionState.HttpSessionState
        ' HttpSessionState has no public constructor, so reflection wraps an in-process container
        ' with a 20-minute timeout and cookie mode.
        Dim container As New SessionState.HttpSessionStateContainer("s1", New SessionState.SessionStateItemCollection, New HttpStaticObjectsCollection, _
                                                                    20, True, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False)
        Return Activator.CreateInstance(GetType(SessionState.HttpSessionState), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, _
                                        Nothing, {container}, Nothing)
    End Function

    <Fact>
    Public Sub Pickers_ListSchedulesRatesZonesAndStates()
        db.Exec("INSERT INTO tbl_Schedule VALUES ('S2', 'Alpha'); INSERT INTO tbl_Tenant (fPK, fName, rSchedule) VALUES ('T3', 'Zeta', 'S1')")
        Dim drop As New DropDownList
        Dim sSchedules() As String = Nothing
        Dim iMatch As Integer = 5
        ' Schedules are sorted by name, so Alpha comes first and S1's index is 1.
        Utilities.fillSchedulesCombo(drop, sSchedules, iMatch, "S1", True, conn)
        Assert.Equal({"Alpha", "Office hours"}, {drop.Items(0).Text, drop.Items(1).Text})
        Assert.Equal({"S2", "S1"}, sSchedules)
        Assert.Equal(1, iMatch)
        ' OMIT_ITEM_BEING_DELETED leaves out the matching schedule, so no index matches and iMatch
        ' is -1.
        Utilities.fillSchedulesCombo(drop, sSchedules, iMatch, "S1", Utilities.OMIT_ITEM_BEING_DELETED, conn)
        Assert.Equal(-1, iMatch)
        Assert.Equal("Alpha", Assert.Single(drop.Items.Cast(Of ListItem)).Text)

        Dim rates() As Utilities.Billing_Rate = Nothing
        Utilities.fillRatesCombo(drop, rates, iMatch, "R1", True, conn)
        ' Rates are sorted by name and show name, amount and control type.
        Assert.Equal({"Lights = $4 $/hour for Lights", "Standard = $12.5 $/hour for HVAC"}, {drop.Items(0).Text, drop.Items(1).Text})
        Assert.Equal({"R2", "HVAC"}, {rates(0).fPK, rates(1).Type})
        Assert.Equal(1, iMatch)

        Dim zoneRates() As Utilities.ZoneRate = Nothing
        Utilities.fillZoneRatesCombo(drop, zoneRates, conn, "Z2", iMatch)
        ' Zone rates are sorted by zone number, and each shows number, name, hourly rate and
        ' control type.
        Assert.Equal({"#3, Lobby = $12.50 per hour (HVAC)", "#7, Office = $4 per hour (Lights)"}, {drop.Items(0).Text, drop.Items(1).Text})
        Assert.Equal({"R1", "C2"}, {zoneRates(0).RatePK, zoneRates(1).ControlTypePK})
        Assert.Equal(1, iMatch)

        Utilities.fillStatePicker(conn, drop, iMatch, "SP1")
        ' The picker starts with a blank item, so SP1 is selected at item 1 while iMatch, its
        ' index among the states, is 0; an unknown PK gives -1 and selects the blank.
        Assert.Equal({"", "NY (USA)"}, {drop.Items(0).Text, drop.Items(1).Text})
        Assert.Equal({0, 1}, {iMatch, drop.SelectedIndex})
        Utilities.fillStatePicker(conn, drop, iMatch, "SP9")
        Assert.Equal({-1, 0}, {iMatch, drop.SelectedIndex})
    End Sub

    <Fact>
    Public Sub Lookups_FindTenantsAddressesZonesHolidaysAndSupervisors()
        db.Exec("INSERT INTO tbl_Tenant (fPK, fName, rSchedule) VALUES ('T3', 'Zeta', 'S1'); INSERT INTO tbl_Holidays VALUES ('H1', '2026-12-25 00:00:00', 'Christmas')")
        ' Tenant names are joined with "; ", and a schedule no tenant uses gives SELECT_NONE.
        Assert.Equal("Acme; Zeta", Utilities.getTenantsUsingSchedule("S1"))
        Assert.Equal(Utilities.SELECT_NONE, Utilities.getTenantsUsingSchedule("S9"))
        Assert.Equal("A1", Utilities.getTenantAddressPK(conn, "T1"))
        Assert.Equal("", Utilities.getTenantAddressPK(conn, "T9"))

        Dim lNumber As Long, sName As String = "", sPK As String = ""
        ' With True the result is number and name, with False the name alone, and the ByRef number
        ' and PK are filled in.
        Assert.Equal("3 (Lobby)", Utilities.getZoneData(conn, "Z1", lNumber, sName, sPK, True))
        Assert.Equal("Office", Utilities.getZoneData(conn, "Z2", lNumber, sName, sPK, False))
        Assert.Equal({7L, "Z2"}, {lNumber, sPK})
        Assert.Equal("", Utilities.getZoneData(conn, "Z9", lNumber, sName, sPK, True))

        ' The holiday is found under day-first culture too, so the date reaches the query
        ' unaffected by culture.
        TestDatabase.DayFirst(Sub() Assert.True(Utilities.isHoliday(conn, #12/25/2026#)))
        Assert.False(Utilities.isHoliday(conn, #12/26/2026#))
        Assert.False(Utilities.TenantIsSupervisor(conn, "T1"))
        db.Exec("UPDATE tbl_Tenant SET fSupervisorTenant = -1 WHERE fPK = 'T1'")
        Assert.True(Utilities.TenantIsSupervisor(conn, "T1"))
        ' A tenant PK of Nothing gives False.
        Assert.False(Utilities.TenantIsSupervisor(conn, Nothing))

        Dim address As Utilities2.Tenant_Address
        Dim helper As New Utilities2
        helper.getTenantAddress(conn, "A1", address)
        ' The street lines join with a comma, two spaces come before the ZIP+4, and the country is
        ' given in full; an unknown address gives "Unknown" as the street.
        Assert.Equal({"12 Main St, Suite 4", "Albany, NY  12207-1234", "United States"}, {address.Street, address.CityStateZip, address.Country})
        helper.getTenantAddress(conn, "A9", address)
        Assert.Equal("Unknown", address.Street)
    End Sub
End Class
