' Builds an HTML help card for one user: a heading with the user's and tenant's names, a table of
' phone access, web access and login, the normal weekly schedule, and the user's zones.
' showUserCard is the entry point. It may call getWebURL to load the access phone number and web
' address from the configuration table, then queries the user's zones and passes them to
' generateCardHeader. generateCardHeader calls getScheduleTimes, which needs fillScheduleGrid to
' paint the shared ScheduleGridCells day-by-hour grid first. getOccSchedDisplayString builds the
' same kind of list from minute-precise times kept in g_thisUserCard through setStartTimes and
' setEndTimes. Each database step opens its own connection through myDBm and disposes its objects
' in a Finally block, and exceptions are swallowed, so a failure shows up as an empty or default
' string rather than an error.
Imports System.Web

Public Class Print_User_Card_Header

    Private Const DO_NOT_FILL_GRID As Boolean = False
    ''' <summary>
    ''' Set by getWebURL to a formatted number, a placeholder or "n/a". generateCardHeader shows the
    ''' phone row only when the value is neither "n/a" nor blank, so the row stays hidden when
    ''' getWebURL has not run on this instance.
    ''' </summary>
    Friend Access_PhoneNumber As String = ""
    ''' <summary>
    ''' Holds the address that getWebURL read or built. It keeps this default only when the
    ''' configuration query returns no row or fails.
    ''' </summary>
    Friend WebURL As String = "http://"
    ''' <summary>
    ''' Index 0 is blank so that day numbers 1 to 7 (Monday to Sunday) and 8 (holidays) index the
    ''' array directly, matching the day worked out from fStartHour.
    ''' </summary>
    Dim DaysOfWeek() As String = {"", _
                                    WKDY_MONDAY, _
                                    WKDY_TUESDAY, _
                                    WKDY_WEDNESDAY, _
                                    WKDY_THURSDAY, _
                                    WKDY_FRIDAY, _
                                    WKDY_SATURDAY, _
                                    WKDY_SUNDAY, _
                                    WKDY_HOLIDAY}
    ''' <summary>
    ''' Index 0 is blank so that grid column c, which covers hour c - 1, gets label c: column 1 is
    ''' "12 a" and column 13 is "12 p".
    ''' </summary>
    Dim HoursOfDay() As String = {"", _
                                    "12 a", "1 a", "2 a", "3 a", _
                                    "4 a", "5 a", "6 a", "7 a", _
                                    "8 a", "9 a", "10 a", "11 a", _
                                    "12 p", "1 p", "2 p", "3 p", _
                                    "4 p", "5 p", "6 p", "7 p", _
                                    "8 p", "9 p", "10 p", "11 p", "12 p"}

    Const WKDY_MONDAY As String = "Monday"
    Const WKDY_TUESDAY As String = "Tuesday"
    Const WKDY_WEDNESDAY As String = "Wednesday"
    Const WKDY_THURSDAY As String = "Thursday"
    Const WKDY_FRIDAY As String = "Friday"
    Const WKDY_SATURDAY As String = "Saturday"
    Const WKDY_SUNDAY As String = "Sunday"
    Const WKDY_HOLIDAY As String = "Holidays"

    ''' <summary>
    ''' Card HTML built up across showUserCard and generateCardHeader. showUserCard clears it first,
    ''' so a second call on the same instance does not append to the previous card.
    ''' </summary>
    Dim sCardString As String = ""
    ''' <summary>
    ''' Grid cell markers. "$$" marks hours whose segment state is UNOCC_PK, two spaces mark any
    ''' other state, and "pp" marks a start hour whose segment begins part way through that hour.
    ''' </summary>
    Public Const BILLABLE_SYMBOL As String = "$$"
    Public const NON_BILLABLE_SYMBOL As String = "  "
    Public const PARTIAL_HOUR_BILLABLE As String = "pp"
    ''' <summary>
    ''' Compared with rScheduleState. getOccSchedDisplayString counts only OCCUPIED_PK as service
    ''' time, while fillScheduleGrid tests only for UNOCC_PK.
    ''' </summary>
    Public const OCCUPIED_PK As String = "220F3B7965544F388BCD"
    Public const UNOCC_PK As String = "2290897FF2B94B8795EB"
    ''' <summary>
    ''' Shared by getOccSchedDisplayString, setStartTimes and setEndTimes. Its arrays are sized only
    ''' inside getOccSchedDisplayString, so the two setters need that method to have run first.
    ''' </summary>
    Private g_thisUserCard As UserCard_Info_Double

    ''' <summary>
    ''' Time ranges for days 1 to 8, with up to six start/end pairs per day; -1 marks an empty slot.
    ''' Each time is the hour plus minutes / 1000, so 8:30 is stored as 8.030.
    ''' </summary>
    Private Structure UserCard_Info_Double
        Public startTime1() As Double
        Public endTime1() As Double
        Public startTime2() As Double
        Public endTime2() As Double
        Public startTime3() As Double
        Public endTime3() As Double
        Public startTime4() As Double
        Public endTime4() As Double
        Public startTime5() As Double
        Public endTime5() As Double
        Public startTime6() As Double
        Public endTime6() As Double
        Public numSchedules As Integer
        Public sDays() As String
        Public sDescription() As String
    End Structure

    ''' <summary>
    ''' Same layout as UserCard_Info_Double, but it holds grid column numbers (hour + 1) instead of
    ''' fractional hours. getScheduleTimes uses a local copy of it.
    ''' </summary>
    Private Structure UserCard_Info
        Public startTime1() As Integer
        Public endTime1() As Integer
        Public startTime2() As Integer
        Public endTime2() As Integer
        Public startTime3() As Integer
        Public endTime3() As Integer
        Public startTime4() As Integer
        Public endTime4() As Integer
        Public startTime5() As Integer
        Public endTime5() As Integer
        Public startTime6() As Integer
        Public endTime6() As Integer
        Public numSchedules As Integer
        Public sDays() As String
        Public sDescription() As String
    End Structure

    ''' <summary>
    ''' Column c of the grid covers hour c - 1: column 1 is midnight to 1 am, 13 is noon to 1 pm,
    ''' and 24 is 11 pm to midnight.
    ''' </summary>
    Public Const COL_12AM As Short = 1     'for the ScheduleEasy Control
    Public Const COL_12_NOON As Short = 13
    Public Const COL_11PM As Short = 24

    ''' <summary>
    ''' Declared bounds of 8 and 24 give indices 0 to 8 and 0 to 24. Only rows 1 to 8 (days, with 8
    ''' for holidays) and columns 1 to 24 are used. fillScheduleGrid writes the grid and
    ''' getScheduleTimes reads it, and its contents persist between calls on the same instance.
    ''' </summary>
    Dim ScheduleGridCells(8, 24) As String
    Dim myDBm As New DatabaseManager

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Returns the whole card HTML, or an empty string if any step in the Try throws, including the
    ''' header reading Rows(0) when the user has no zone rows. sWebURL is filled in only when it is
    ''' passed empty. sPhoneNumber goes on to getWebURL ByVal, so the caller's variable is not
    ''' changed here.
    ''' </summary>
    Public Function showUserCard(ByVal thisUserPK As String, _
                    ByRef sWebURL As String, _
                    ByRef sPhoneNumber As String, _
                    ByVal sTheLicenseType As String, _
                    ByVal sServicesDescription As String, _
                    ByVal bShowZoneNumbers As Boolean) As String

        Dim sTheCard As String = ""
        Dim thisTenantPK As String = Nothing
        sCardString = ""
        Dim sFullCardString As String = ""

        ' Loading the URL also sets Access_PhoneNumber, which generateCardHeader reads. When a URL
        ' is supplied, the phone row depends on whatever that field already holds.
        If sWebURL = "" Then
            getWebURL(sWebURL, sPhoneNumber, sTheLicenseType)
        End If

        'get all zones for this user
        Dim sUser_n_Zones As String = "SELECT * FROM " & _
                    "(tbl_User INNER JOIN rel_Users_to_Zones ON tbl_User.fPK = rel_Users_to_Zones.rUser) " & _
                    "INNER JOIN tbl_Zone ON rel_Users_to_Zones.rZone = tbl_Zone.fPK " & _
                    "WHERE tbl_User.fPK = ?"
        

        'show the zone numbers if they want them...
        If bShowZoneNumbers Then
            ' With zone numbers shown, zones sort by number and then by name; otherwise they sort
            ' by name first, matching the two list item formats below.
            sUser_n_Zones = sUser_n_Zones & " ORDER BY tbl_Zone.fZoneNumber, tbl_Zone.fName"
        Else
            sUser_n_Zones = sUser_n_Zones & " ORDER BY tbl_Zone.fName, tbl_Zone.fZoneNumber"
        End If
       
        Dim dbConn_u_n_z As New System.Data.OleDb.OleDbConnection
        myDBm.openConnection(dbConn_u_n_z)

        Dim dbAdapter_UnZ As System.Data.OleDb.OleDbDataAdapter = Nothing
        Dim dbDataSet_UnZ As DataSet = Nothing
        Dim UnZTable As DataTable = Nothing

        Try
            dbAdapter_UnZ = New System.Data.OleDb.OleDbDataAdapter(sUser_n_Zones, dbConn_u_n_z)
            ' The user key is bound as a positional OleDb parameter, and a Nothing key is sent as
            ' an empty string.
            dbAdapter_UnZ.SelectCommand.Parameters.AddWithValue("?", If(thisUserPK, ""))
            dbDataSet_UnZ = New DataSet
            dbAdapter_UnZ.Fill(dbDataSet_UnZ)
            UnZTable = New DataTable
            UnZTable = dbDataSet_UnZ.Tables(0)

            Dim posIndicator As Integer = 0
            ' generateCardHeader gets Nothing as the tenant name and takes the real name from
            ' getScheduleTimes inside it. It ends by opening the <UL> that the zone items below
            ' fill.
            generateCardHeader(sCardString, UnZTable, thisTenantPK, sServicesDescription, sWebURL)

            'Now, generate the list of zones...
            If UnZTable.Rows.Count > 0 Then

                For i As Integer = 0 To UnZTable.Rows.Count - 1

                    If bShowZoneNumbers Then
                        ' Example: zone number 3 named Lobby gives "<li>3 - Lobby</li>" here and
                        ' "<li>Lobby (#3)</li>" in the other branch. Both values are HTML-encoded.
                        sCardString &= "<li>" & HttpUtility.HtmlEncode(Convert.ToString(UnZTable.Rows(i)("fZoneNumber"))) & " - " & HttpUtility.HtmlEncode(Convert.ToString(UnZTable.Rows(i)("fName"))) & "</li>"
                    Else
                        sCardString &= "<li>" & HttpUtility.HtmlEncode(Convert.ToString(UnZTable.Rows(i)("fName"))) & " (#" & HttpUtility.HtmlEncode(Convert.ToString(UnZTable.Rows(i)("fZoneNumber"))) & ")</li>"
                    End If

                Next

                ' Closes the <UL> opened by generateCardHeader and then the document.
                sCardString &= "</ul>" & "</body></html>"

            Else
            End If

            ' sTheCard is set only after the whole card is built, so a failure part way through
            ' returns an empty string rather than a partial card.
            sTheCard = sCardString

        Catch exp As Exception

        Finally

            ' Each object is disposed in its own Try, so a null object left by an earlier failure,
            ' or an error while disposing, does not stop the rest of the cleanup. The connection
            ' is closed last.
            Try
                'cleanup db objects
                UnZTable.Dispose()
                UnZTable = Nothing
            Catch ex As Exception
            End Try
            Try
                dbDataSet_UnZ.Dispose()
                dbDataSet_UnZ = Nothing
            Catch ex As Exception
            End Try
            Try
                dbAdapter_UnZ.Dispose()
                dbAdapter_UnZ = Nothing
            Catch ex As Exception
            End Try
            Try
                dbConn_u_n_z.Close()
                dbConn_u_n_z.Dispose()
                dbConn_u_n_z = Nothing
            Catch ex As Exception
            End Try
        End Try
        Return sTheCard
    End Function

    ''' <summary>
    ''' Appends the opening HTML of the card to thisCard: the heading, the access table, the weekly
    ''' schedule and an opening &lt;UL&gt; for the zones. It reads rTenant, fFullName and fLogin
    ''' from the first row of thisTable. When the tenant has schedule rows, the tenant name printed
    ''' comes from getScheduleTimes rather than from the argument.
    ''' </summary>
    Public Sub generateCardHeader(ByRef thisCard As String, ByRef thisTable As DataTable, ByVal sTenantName As String, ByVal sServicesDescription As String, ByVal strWebURL As String)

        Dim sWeeklySchedule As String = ""

        ' bIncludeTenant is True, so the tenant query is used and sTenantName is replaced with the
        ' tenant's name, while the grid argument is left untouched. The schedule HTML that comes
        ' back is inserted below.
        getScheduleTimes(CStr(thisTable.Rows(0)("rTenant")), sWeeklySchedule, sTenantName, True, ScheduleGridCells)

        thisCard &= "<html><body><h3>Help card for " & HttpUtility.HtmlEncode(Convert.ToString(thisTable.Rows(0)("fFullName"))) & ", " & HttpUtility.HtmlEncode(sTenantName) & "</h3>" & "<br />"

        ' The negative top margin pulls the table up toward the heading and its trailing line
        ' break.
        thisCard &= "<table style='margin: -65px 0px 0px 0px'>"

        ' getWebURL sets "n/a" when the license has no phone access, which hides this row; a blank
        ' value hides it too.
        If Access_PhoneNumber <> "n/a" And Access_PhoneNumber.Trim <> "" Then
            thisCard &= "<tr>" & "<td width=125>Phone Access:</td>" & "<td><b> " & HttpUtility.HtmlEncode(Access_PhoneNumber) & "</b></td></tr><BR>"
        End If
        thisCard &= "<tr>" & "<td width=125>Web Access:</td>" & "<td><b> " & HttpUtility.HtmlEncode(strWebURL) & "</b></td></tr><BR>"
        thisCard &= "<tr>" & "<td width=125>Login:</td><td><b> " & HttpUtility.HtmlEncode(Convert.ToString(thisTable.Rows(0)("fLogin"))) & "</b></td></tr><BR>"
        thisCard &= "</table><BR>"

        thisCard &= "<b>" & "NORMAL WEEKLY SCHEDULE: " & "</b><BR>"

        ' sWeeklySchedule is already HTML (a <UL> list), so it is inserted without encoding.
        thisCard &= sWeeklySchedule & "<BR>"

        thisCard &= "<b>" & "USER ZONE(S): " & "</b><BR><UL>"
    End Sub

    ''' <summary>
    ''' Builds the weekly schedule list for schedule sFindPK to the minute, reading the segments
    ''' directly instead of going through the hourly grid. It fills g_thisUserCard with the occupied
    ''' periods of each day, merges days whose periods are identical, and writes the HTML list into
    ''' sWeeklySchedule. With no segment rows, sWeeklySchedule keeps the value the caller passed in,
    ''' unless that value is "&lt;UL&gt;&lt;/UL&gt;".
    ''' </summary>
    Public Sub getOccSchedDisplayString(ByVal sFindPK As String, ByRef sWeeklySchedule As String) 'use this version so i dont have to fill out all the arrays for the PC version
        Dim sSQL As String
        Dim iDay As Integer
        Dim dStartHour As Double

        Dim dbConf As New System.Data.OleDb.OleDbConnection
        Dim dbAdapter As System.Data.OleDb.OleDbDataAdapter = Nothing
        Dim dbDataSet As DataSet = Nothing
        Dim dbTable As DataTable = Nothing

        Dim DoOnce As Boolean = True

        Try
            'first start by getting the general information for this caller
            Dim sBaseSQL As String = "SELECT tbl_Schedule.fPK as SchedulePK, " & _
            "fStartHour, fStartMinute, rScheduleState "

            Dim sJoin As String = "FROM tbl_Schedule INNER JOIN tbl_Schedule_Segments " & _
            "ON tbl_Schedule_Segments.rSchedule = tbl_Schedule.fPK "

            Dim sConstraint As String = "WHERE tbl_Schedule.fPK = ? "
            ' Rows must arrive in week order, by start hour and then minute, so that the state
            ' tracking below sees each segment right after the one before it.
            Dim sOrderBy As String = " ORDER BY fStartHour, fStartMinute"

            sSQL = sBaseSQL & " " & sJoin & " " & sConstraint & " " & sOrderBy

            myDBm.openConnection(dbConf)
            dbAdapter = New System.Data.OleDb.OleDbDataAdapter(sSQL, dbConf)
            dbAdapter.SelectCommand.Parameters.AddWithValue("?", If(sFindPK, ""))
            dbDataSet = New DataSet
            dbAdapter.Fill(dbDataSet)
            dbTable = New DataTable
            dbTable = dbDataSet.Tables(0)
            If dbTable.Rows.Count > 0 Then
                Dim thisSchedulePK As String

                thisSchedulePK = dbTable.Rows(0)("SchedulePK")
                'fill in the schedule grid cell array based on this schedule
                Dim iHour As Integer


                Dim tempState As String = ""
                Dim iStartDay As Short = 1
                Dim iDays As Integer
                Dim i As Integer

                ' Arrays sized 8 give indices 0 to 8; index 0 is unused. Days 1 to 8 are reset to
                ' -1, the empty-slot marker that setStartTimes, setEndTimes and buildTimeStringNew
                ' test for.
                ReDim g_thisUserCard.sDays(8)
                ReDim g_thisUserCard.sDescription(8)
                ReDim g_thisUserCard.endTime1(8)
                ReDim g_thisUserCard.startTime1(8)
                ReDim g_thisUserCard.endTime2(8)
                ReDim g_thisUserCard.startTime2(8)
                ReDim g_thisUserCard.endTime3(8)
                ReDim g_thisUserCard.startTime3(8)
                ReDim g_thisUserCard.endTime4(8)
                ReDim g_thisUserCard.startTime4(8)
                ReDim g_thisUserCard.endTime5(8)
                ReDim g_thisUserCard.startTime5(8)
                ReDim g_thisUserCard.endTime6(8)
                ReDim g_thisUserCard.startTime6(8)

                For iDays = 1 To 8
                    g_thisUserCard.sDays(iDays) = ""
                    g_thisUserCard.sDescription(iDays) = ""
                    g_thisUserCard.numSchedules = 8
                    g_thisUserCard.startTime1(iDays) = -1
                    g_thisUserCard.startTime2(iDays) = -1
                    g_thisUserCard.startTime3(iDays) = -1
                    g_thisUserCard.endTime1(iDays) = -1
                    g_thisUserCard.endTime2(iDays) = -1
                    g_thisUserCard.endTime3(iDays) = -1
                    g_thisUserCard.startTime4(iDays) = -1
                    g_thisUserCard.startTime5(iDays) = -1
                    g_thisUserCard.startTime6(iDays) = -1
                    g_thisUserCard.endTime4(iDays) = -1
                    g_thisUserCard.endTime5(iDays) = -1
                    g_thisUserCard.endTime6(iDays) = -1
                Next

                If dbTable.Rows.Count = 0 Then Return

                Dim dRow As DataRow
                ' iStartDay holds the previous row's day and tempState its state. Starting at day
                ' 1 with no state means the first row always counts as a change.
                iStartDay = 1
                tempState = ""

                'this will loop through the records in the schedule segments table and change the start and end times of the appropriate states
                'for the appropriate days of the week
                For i = 0 To dbTable.Rows.Count - 1
                    dRow = dbTable.Rows(i)

                    ' fStartHour counts hours from the start of the week. Example: fStartHour 57
                    ' and fStartMinute 30 give iHour 9, iDay (57 - 9) / 24 + 1 = 3 (Wednesday) and
                    ' dStartHour 9.030. Any value of 168 or more gives day 8, the holidays.
                    iHour = dRow("fStartHour") Mod 24
                    iDay = (dRow("fStartHour") - iHour) / 24 + 1
                    dStartHour = iHour + CDbl(dRow("fStartMinute") / 1000.0)


                    'If the schedule starts with occupied time on a day other than Monday then the
                    'following problem is created. When I add the schedule segments on day 1
                    'they are cumulative and the first row of the schedule is taken to be an OCC state.
                    'This leaves Sunday and all the holidays unaccounted for. This code checks for that
                    If iDay <> iStartDay Then
                        ' When the next row falls on the holiday day and an occupied period is
                        ' still open, it is closed at 24 on its own day, and each remaining
                        ' weekday through Sunday is filled as a full day. The holiday itself is
                        ' not opened at 0.
                        If iDay = 8 Then
                            'end of schedule and hol is less than a full day
                            If tempState = OCCUPIED_PK Then
                                setEndTimes(iStartDay, 24)

                                For ix As Integer = iStartDay + 1 To 7
                                    setStartTimes(ix, 0)
                                    setEndTimes(ix, 24)
                                Next

                            End If
                            ' Clearing tempState the first time the holiday day is reached makes
                            ' the first holiday row a fresh start. An occupied holiday row then
                            ' opens a period, and an unoccupied one closes nothing.
                            If DoOnce = True Then
                                tempState = ""
                                DoOnce = False
                            End If
                        Else
                            ' Example: occupied from Monday 22:00 and the next row is Wednesday
                            ' 6:00 unoccupied. Monday gets an end of 24, Wednesday gets a start of
                            ' 0 (closed at 6 below), and Tuesday gets 0 to 24.
                            If tempState = OCCUPIED_PK Then
                                setEndTimes(iStartDay, 24)

                                ' The row's own day gets an opening start at 0 when the row is
                                ' after midnight.
                                If dStartHour > 0 Then
                                    setStartTimes(iDay, 0)
                                End If

                                'for partial schedules, this code will fill in days that are not Mon-Sun
                                For ix As Integer = iStartDay + 1 To iDay - 1
                                    setStartTimes(ix, 0)
                                    setEndTimes(ix, 24)
                                Next

                            End If
                        End If
                    End If

                    'the StartTimes are easy, just add them in the next available available array row
                    If dRow("rScheduleState") <> tempState Then
                        ' Only changes of state matter, so consecutive rows with the same state
                        ' extend one period. An occupied row opens a period at its own time, and
                        ' an unoccupied row after occupied time closes one.
                        If dRow("rScheduleState") = OCCUPIED_PK Then
                            setStartTimes(iDay, dStartHour)
                        Else
                            'the EndTimes are a bit more tricky. If a schedule is partial
                            'the endtime may have to be applied to the next occurring row
                            If tempState = OCCUPIED_PK Then
                                ' A change on a later day closes the period that was opened at 0
                                ' on the row's day above, when the row is after midnight; the
                                ' previous day was already closed at 24.
                                If iDay = iStartDay Or dStartHour > 0 Then
                                    setEndTimes(iDay, dStartHour)
                                End If
                            Else

                            End If
                        End If
                    End If
                    ' Recorded after the checks above so that the next row is compared with this
                    ' row's day and state.
                    iStartDay = iDay
                    tempState = dRow("rScheduleState")
                Next

                ' After the last row, an occupied period is still open. On the holiday day it is
                ' closed at 24. Otherwise the days after it through Sunday are filled, and the
                ' last day's own end stays -1, which buildTimeStringNew prints as 12 Midnight.
                If tempState = OCCUPIED_PK Then
                    If iStartDay = 8 Then
                        setEndTimes(iStartDay, 24)
                    Else

                        'partial or full weeker schedule, set the end time of
                        'every subsequent day past the partial day to midnight
                        For ix As Integer = iStartDay + 1 To 7
                            setStartTimes(ix, 0)
                            setEndTimes(ix, 24)
                        Next
                    End If
                End If
                'end of major loop that builds the daily array that will be read by
                'the Scheduling Assistant


                'once the time array has been populated, this next code will consolidate
                'the rows for each day of the week into a single description
                Dim bDayDone(8) As Boolean
                Dim sTimes As String = ""
                Dim iNumWeeklyScheds As Integer = 0

                ' Each day that is not yet merged leads a group. Its six slots are turned into
                ' text, and any later weekday with exactly the same twelve values, -1 empty slots
                ' included, is added to its day names and marked done.
                For iDays = 1 To 8
                    If Not bDayDone(iDays) Then
                        sTimes = ""

                        buildTimeStringNew(sTimes, g_thisUserCard.startTime1(iDays), g_thisUserCard.endTime1(iDays))
                        buildTimeStringNew(sTimes, g_thisUserCard.startTime2(iDays), g_thisUserCard.endTime2(iDays))
                        buildTimeStringNew(sTimes, g_thisUserCard.startTime3(iDays), g_thisUserCard.endTime3(iDays))
                        buildTimeStringNew(sTimes, g_thisUserCard.startTime4(iDays), g_thisUserCard.endTime4(iDays))
                        buildTimeStringNew(sTimes, g_thisUserCard.startTime5(iDays), g_thisUserCard.endTime5(iDays))
                        buildTimeStringNew(sTimes, g_thisUserCard.startTime6(iDays), g_thisUserCard.endTime6(iDays))
                        bDayDone(iDays) = True
                        g_thisUserCard.sDays(iDays) = DaysOfWeek(iDays)
                        ' Collapses the doubled spaces left in the assembled times.
                        g_thisUserCard.sDescription(iDays) = sTimes.Replace("  ", " ")
                        iNumWeeklyScheds = iNumWeeklyScheds + 1

                        ' Starting at iNumWeeklyScheds + 1 instead of iDays + 1 still adds only
                        ' later days, because every day up to iDays is already marked done by
                        ' then. The loop stops at 7, so holidays are never merged with a weekday,
                        ' and a merged day keeps an empty sDays.
                        For i = iNumWeeklyScheds + 1 To 7
                            If Not bDayDone(i) Then

                                If g_thisUserCard.startTime1(iDays) = g_thisUserCard.startTime1(i) And _
                                    g_thisUserCard.endTime1(iDays) = g_thisUserCard.endTime1(i) Then
                                    If g_thisUserCard.startTime2(iDays) = g_thisUserCard.startTime2(i) And _
                                        g_thisUserCard.endTime2(iDays) = g_thisUserCard.endTime2(i) Then
                                        If g_thisUserCard.startTime3(iDays) = g_thisUserCard.startTime3(i) And _
                                            g_thisUserCard.endTime3(iDays) = g_thisUserCard.endTime3(i) Then
                                            If g_thisUserCard.startTime4(iDays) = g_thisUserCard.startTime4(i) And _
                                                g_thisUserCard.endTime4(iDays) = g_thisUserCard.endTime4(i) Then
                                                If g_thisUserCard.startTime5(iDays) = g_thisUserCard.startTime5(i) And _
                                                    g_thisUserCard.endTime5(iDays) = g_thisUserCard.endTime5(i) Then
                                                    If g_thisUserCard.startTime6(iDays) = g_thisUserCard.startTime6(i) And _
                                                        g_thisUserCard.endTime6(iDays) = g_thisUserCard.endTime6(i) Then
                                                        g_thisUserCard.sDays(iDays) &= ", " & DaysOfWeek(i)
                                                        bDayDone(i) = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                g_thisUserCard.numSchedules = iNumWeeklyScheds

                ' Only group leaders have a non-empty sDays, so merged days get no line of their
                ' own. Example: Monday to Friday with one identical period give one item that
                ' lists the time and "Monday, Tuesday, Wednesday, Thursday, Friday", followed by
                ' separate items for Saturday, Sunday and Holidays.
                sWeeklySchedule = "<UL>"
                For i = 1 To 8
                    If g_thisUserCard.sDays(i) <> "" Then
                        If g_thisUserCard.sDescription(i) = "" Then
                            sWeeklySchedule &= "<li>No scheduled service (on) " & g_thisUserCard.sDays(i) & "</li>"
                        Else
                            Dim s As String = "<li>" & g_thisUserCard.sDescription(i) & " (on) " & g_thisUserCard.sDays(i) & "</li>"
                            'show "12 Midnight to 12 Midnight" as "All day"
                            s = s.Replace("12 Midnight to 12 Midnight", "All day")
                            sWeeklySchedule &= s
                        End If
                    End If
                Next
                sWeeklySchedule &= "</UL>"


            End If


            ' This placeholder replaces only an empty list. A caller that passes "" and has no
            ' rows gets "" back.
            If sWeeklySchedule = "<UL></UL>" Then
                sWeeklySchedule = "<UL><LI>HVAC and/or lighting services are not scheduled and must be requested by phone as needed</LI></UL>"
            End If


        Catch ex As Exception
        Finally
            ' Any exception above is swallowed, leaving sWeeklySchedule as it was when the failure
            ' happened; cleanup then runs the same way as in showUserCard.
            Try
                dbTable.Dispose()
                dbTable = Nothing
            Catch ex As Exception
            End Try
            Try
                dbDataSet.Dispose()
                dbDataSet = Nothing
            Catch ex As Exception
            End Try
            Try
                dbAdapter.Dispose()
                dbAdapter = Nothing
            Catch ex As Exception
            End Try
            Try
                dbConf.Close()
                dbConf.Dispose()
                dbConf = Nothing
            Catch ex As Exception
            End Try
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Stores a start in the first empty (-1) slot of day iRow, so starts fill slots 1 to 6 in call
    ''' order. A seventh start on one day calls MsgBox and is not stored. iRow must be 1 to 8, and
    ''' the arrays must already have been sized by getOccSchedDisplayString.
    ''' </summary>
    Public Sub setStartTimes(ByVal iRow As Integer, ByVal iHour As Double)
        If g_thisUserCard.startTime1(iRow) = -1 Then
            g_thisUserCard.startTime1(iRow) = iHour
        Else
            If g_thisUserCard.startTime2(iRow) = -1 Then
                g_thisUserCard.startTime2(iRow) = iHour
            Else
                If g_thisUserCard.startTime3(iRow) = -1 Then
                    g_thisUserCard.startTime3(iRow) = iHour
                Else
                    If g_thisUserCard.startTime4(iRow) = -1 Then
                        g_thisUserCard.startTime4(iRow) = iHour
                    Else
                        If g_thisUserCard.startTime5(iRow) = -1 Then
                            g_thisUserCard.startTime5(iRow) = iHour
                        Else
                            If g_thisUserCard.startTime6(iRow) = -1 Then
                                g_thisUserCard.startTime6(iRow) = iHour
                            Else
                                MsgBox("Unexpected error in setStartTime")
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of setStartTimes for ends. The nth end set on a day pairs with the nth start, so
    ''' calls for a day must alternate start and end for the periods to line up.
    ''' </summary>
    Public Sub setEndTimes(ByVal iRow As Integer, ByVal iHour As Double)
        If g_thisUserCard.endTime1(iRow) = -1 Then
            g_thisUserCard.endTime1(iRow) = iHour
        Else
            If g_thisUserCard.endTime2(iRow) = -1 Then
                g_thisUserCard.endTime2(iRow) = iHour
            Else
                If g_thisUserCard.endTime3(iRow) = -1 Then
                    g_thisUserCard.endTime3(iRow) = iHour
                Else
                    If g_thisUserCard.endTime4(iRow) = -1 Then
                        g_thisUserCard.endTime4(iRow) = iHour
                    Else
                        If g_thisUserCard.endTime5(iRow) = -1 Then
                            g_thisUserCard.endTime5(iRow) = iHour
                        Else
                            If g_thisUserCard.endTime6(iRow) = -1 Then
                                g_thisUserCard.endTime6(iRow) = iHour
                            Else
                                MsgBox("Unexpected error in setEndTime")
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the weekly schedule HTML to the whole hour. It finds the schedule, through the tenant
    ''' when bIncludeTenant is True and by schedule key otherwise, and has fillScheduleGrid paint
    ''' ScheduleGridCells. It then scans each day's 24 columns for changes between the two grid
    ''' states, records them as start and end columns, merges identical days and writes a &lt;UL&gt;
    ''' list into sWeeklySchedule.
    ''' </summary>
    Public Sub getScheduleTimes(ByVal sFindPK As String, ByRef sWeeklySchedule As String, ByRef sTenantName As String, ByVal bIncludeTenant As Boolean, ByRef theScheduleGrid(,) As String)


        Dim sSQL As String
        Dim thisUserCard As UserCard_Info

        Dim dbConf As New System.Data.OleDb.OleDbConnection
        Dim dbAdapter As System.Data.OleDb.OleDbDataAdapter = Nothing
        Dim dbDataSet As DataSet = Nothing
        Dim dbTable As DataTable = Nothing

        Try
            If bIncludeTenant Then
                ' The tenant query joins the tenant to its schedule and segments, so sFindPK is a
                ' tenant key here and a schedule key in the other branch.
                sSQL = "SELECT tbl_Tenant.fName as TenantName, tbl_Schedule.fPK as SchedulePK, " & _
                    "fStartHour, rScheduleState " & _
                    "FROM (tbl_Tenant INNER JOIN tbl_Schedule ON tbl_Tenant.rSchedule = tbl_Schedule.fPK) " & _
                    "INNER JOIN tbl_Schedule_Segments ON tbl_Schedule_Segments.rSchedule = tbl_Schedule.fPK " & _
                    "WHERE tbl_Tenant.fPK = ? " & _
                    "ORDER BY fStartHour"
            Else
                sSQL = "SELECT tbl_Schedule.fPK as SchedulePK, " & _
                    "fStartHour, rScheduleState " & _
                    "FROM tbl_Schedule INNER JOIN tbl_Schedule_Segments " & _
                    "ON tbl_Schedule_Segments.rSchedule = tbl_Schedule.fPK " & _
                    "WHERE tbl_Schedule.fPK = ? " & _
                    "ORDER BY fStartHour"
            End If

            myDBm.openConnection(dbConf)
            dbAdapter = New System.Data.OleDb.OleDbDataAdapter(sSQL, dbConf)
            dbAdapter.SelectCommand.Parameters.AddWithValue("?", If(sFindPK, ""))
            dbDataSet = New DataSet
            dbAdapter.Fill(dbDataSet)
            dbTable = New DataTable
            dbTable = dbDataSet.Tables(0)
            If dbTable.Rows.Count > 0 Then
                ' SchedulePK is the same on every joined row, so the first row supplies it.
                ' fillScheduleGrid reads the segment rows again, ordered by minute as well.
                Dim thisSchedulePK As String = CStr(dbTable.Rows(0)("SchedulePK"))
                'fill in the schedule grid cell array based on this schedule
                fillScheduleGrid(thisSchedulePK, False)
                ' With a tenant, its name goes back through sTenantName. Without one,
                ' theScheduleGrid is made to refer to ScheduleGridCells itself rather than a copy,
                ' so the caller sees any later change to this instance's grid.
                If bIncludeTenant Then
                    sTenantName = CStr(dbTable.Rows(0)("TenantName"))
                Else
                    'for the PC screen
                    theScheduleGrid = ScheduleGridCells
                End If
                Dim iHour As Integer

                Dim iDays As Integer
                Dim i As Integer

                Dim sCurrState As String = BILLABLE_SYMBOL
                Dim iCurrState As Short = COL_12AM

                ReDim thisUserCard.sDays(8)
                ReDim thisUserCard.sDescription(8)
                ReDim thisUserCard.endTime1(8)
                ReDim thisUserCard.startTime1(8)
                ReDim thisUserCard.endTime2(8)
                ReDim thisUserCard.startTime2(8)
                ReDim thisUserCard.endTime3(8)
                ReDim thisUserCard.startTime3(8)
                ReDim thisUserCard.endTime4(8)
                ReDim thisUserCard.startTime4(8)
                ReDim thisUserCard.endTime5(8)
                ReDim thisUserCard.startTime5(8)
                ReDim thisUserCard.endTime6(8)
                ReDim thisUserCard.startTime6(8)

                For iDays = 1 To 8
                    thisUserCard.sDays(iDays) = ""
                    thisUserCard.sDescription(iDays) = ""
                    thisUserCard.numSchedules = 8
                    thisUserCard.startTime1(iDays) = -1
                    thisUserCard.startTime2(iDays) = -1
                    thisUserCard.startTime3(iDays) = -1
                    thisUserCard.endTime1(iDays) = -1
                    thisUserCard.endTime2(iDays) = -1
                    thisUserCard.endTime3(iDays) = -1
                    thisUserCard.startTime4(iDays) = -1
                    thisUserCard.startTime5(iDays) = -1
                    thisUserCard.startTime6(iDays) = -1
                    thisUserCard.endTime4(iDays) = -1
                    thisUserCard.endTime5(iDays) = -1
                    thisUserCard.endTime6(iDays) = -1
                Next

                ' sCurrState is the state at the scan point. Each day starts from a billable
                ' midnight, so a day whose first cell is non-billable gets start column 1, which
                ' prints as 12 Mdnt.
                Dim bWriteSched As Boolean = False
                sCurrState = BILLABLE_SYMBOL
                iCurrState = COL_12AM

                For iDays = 1 To 8
                    bWriteSched = False

                    For iHour = 1 To 24
                        ' Any cell that differs from sCurrState is a boundary, "pp" included: on a
                        ' billable run it starts the non-billable period at that column, and on a
                        ' non-billable run it ends the period there. Example: Monday cells 9 to 18
                        ' non-billable give start 9 and end 19, printed as 8am to 6pm.
                        If ScheduleGridCells(iDays, iHour) <> sCurrState Then
                            If sCurrState = BILLABLE_SYMBOL Then
                                'need to start a non-billable time where we now are
                                sCurrState = NON_BILLABLE_SYMBOL
                                bWriteSched = True
                                ' The column number goes into the first empty start slot. A
                                ' seventh start on one day calls MsgBox and is dropped.
                                If thisUserCard.startTime1(iDays) = -1 Then
                                    thisUserCard.startTime1(iDays) = iHour
                                Else
                                    If thisUserCard.startTime2(iDays) = -1 Then
                                        thisUserCard.startTime2(iDays) = iHour
                                    Else
                                        If thisUserCard.startTime3(iDays) = -1 Then
                                            thisUserCard.startTime3(iDays) = iHour
                                        Else
                                            If thisUserCard.startTime4(iDays) = -1 Then
                                                thisUserCard.startTime4(iDays) = iHour
                                            Else
                                                If thisUserCard.startTime5(iDays) = -1 Then
                                                    thisUserCard.startTime5(iDays) = iHour
                                                Else
                                                    If thisUserCard.startTime6(iDays) = -1 Then
                                                        thisUserCard.startTime6(iDays) = iHour
                                                    Else
                                                        MsgBox("Unexpected error in getScheduleTimes (1)")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            Else
                                'need to start a billable time where we now are
                                sCurrState = BILLABLE_SYMBOL
                                bWriteSched = True
                                ' Ends fill their slots in the same order, so the nth end pairs
                                ' with the nth start. An end that is never set stays -1 and prints
                                ' as 12 Midnight.
                                If thisUserCard.endTime1(iDays) = -1 Then
                                    thisUserCard.endTime1(iDays) = iHour
                                Else
                                    If thisUserCard.endTime2(iDays) = -1 Then
                                        thisUserCard.endTime2(iDays) = iHour
                                    Else
                                        If thisUserCard.endTime3(iDays) = -1 Then
                                            thisUserCard.endTime3(iDays) = iHour
                                        Else
                                            If thisUserCard.endTime4(iDays) = -1 Then
                                                thisUserCard.endTime4(iDays) = iHour
                                            Else
                                                If thisUserCard.endTime5(iDays) = -1 Then
                                                    thisUserCard.endTime5(iDays) = iHour
                                                Else
                                                    If thisUserCard.endTime6(iDays) = -1 Then
                                                        thisUserCard.endTime6(iDays) = iHour
                                                    Else
                                                        MsgBox("Unexpected error in getScheduleTimes (2)")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    Next

                    If Not bWriteSched Then
                        If sCurrState = NON_BILLABLE_SYMBOL Then
                            thisUserCard.startTime1(iDays) = COL_12AM
                        End If
                    End If
                    ' Reset so that the next day is scanned from a billable midnight, however this
                    ' day ended.
                    sCurrState = BILLABLE_SYMBOL

                Next

                'once the time array has been populated, this next code will consolidate
                'the rows for each day of the week into a single description
                Dim bDayDone(8) As Boolean
                Dim sTimes As String = ""
                Dim iNumWeeklyScheds As Integer = 0

                ' Same merge as in getOccSchedDisplayString, but on column numbers instead of
                ' fractional hours.
                For iDays = 1 To 8
                    If Not bDayDone(iDays) Then
                        sTimes = ""

                        buildTimeString(sTimes, thisUserCard.startTime1(iDays), thisUserCard.endTime1(iDays))
                        buildTimeString(sTimes, thisUserCard.startTime2(iDays), thisUserCard.endTime2(iDays))
                        buildTimeString(sTimes, thisUserCard.startTime3(iDays), thisUserCard.endTime3(iDays))
                        buildTimeString(sTimes, thisUserCard.startTime4(iDays), thisUserCard.endTime4(iDays))
                        buildTimeString(sTimes, thisUserCard.startTime5(iDays), thisUserCard.endTime5(iDays))
                        buildTimeString(sTimes, thisUserCard.startTime6(iDays), thisUserCard.endTime6(iDays))
                        bDayDone(iDays) = True
                        thisUserCard.sDays(iDays) = DaysOfWeek(iDays)
                        ' NON_BILLABLE_SYMBOL is two spaces, so this collapses the double space
                        ' left by single-digit times: " 8am to  6pm" becomes " 8am to 6pm".
                        thisUserCard.sDescription(iDays) = sTimes.Replace(NON_BILLABLE_SYMBOL, " ")
                        iNumWeeklyScheds = iNumWeeklyScheds + 1

                        For i = iNumWeeklyScheds + 1 To 7
                            If Not bDayDone(i) Then

                                If thisUserCard.startTime1(iDays) = thisUserCard.startTime1(i) And thisUserCard.endTime1(iDays) = thisUserCard.endTime1(i) Then
                                    If thisUserCard.startTime2(iDays) = thisUserCard.startTime2(i) And thisUserCard.endTime2(iDays) = thisUserCard.endTime2(i) Then
                                        If thisUserCard.startTime3(iDays) = thisUserCard.startTime3(i) And thisUserCard.endTime3(iDays) = thisUserCard.endTime3(i) Then
                                            If thisUserCard.startTime4(iDays) = thisUserCard.startTime4(i) And thisUserCard.endTime4(iDays) = thisUserCard.endTime4(i) Then
                                                If thisUserCard.startTime5(iDays) = thisUserCard.startTime5(i) And thisUserCard.endTime5(iDays) = thisUserCard.endTime5(i) Then
                                                    If thisUserCard.startTime6(iDays) = thisUserCard.startTime6(i) And thisUserCard.endTime6(iDays) = thisUserCard.endTime6(i) Then
                                                        thisUserCard.sDays(iDays) &= ", " & DaysOfWeek(i)
                                                        bDayDone(i) = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                thisUserCard.numSchedules = iNumWeeklyScheds

                sWeeklySchedule = "<UL>"
                For i = 1 To 8
                    ' Merged days have an empty sDays and are skipped. A group leader with no
                    ' periods gets a "no scheduled service" line.
                    If thisUserCard.sDays(i) <> "" Then
                        If thisUserCard.sDescription(i) = "" Then
                            sWeeklySchedule &= "<li>no scheduled service (on) " & thisUserCard.sDays(i) & "</li>"
                        Else
                            sWeeklySchedule &= "<li>" & thisUserCard.sDescription(i) & " (on) " & thisUserCard.sDays(i) & "</li>"
                        End If
                    End If
                Next
                sWeeklySchedule &= "</UL>"
            End If


            ' With no segment rows, nothing above wrote a schedule.
            If sWeeklySchedule = "<UL></UL>" Or sWeeklySchedule = "" Then
                sWeeklySchedule = "<UL><LI>HVAC and/or lighting services are not scheduled and must be requested by phone as needed</LI></UL>"
            End If


        Catch ex As Exception
        Finally
            Try
                dbTable.Dispose()
                dbTable = Nothing
            Catch ex As Exception
            End Try
            Try
                dbDataSet.Dispose()
                dbDataSet = Nothing
            Catch ex As Exception
            End Try
            Try
                dbAdapter.Dispose()
                dbAdapter = Nothing
            Catch ex As Exception
            End Try
            Try
                dbConf.Close()
                dbConf.Dispose()
                dbConf = Nothing
            Catch ex As Exception
            End Try
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Labels an hour count by its hour of day. 0 gives "12 am", 13 gives "1 pm", and 37 (13 after
    ''' Mod 24) also gives "1 pm".
    ''' </summary>
    Public Function getTimeOfDay(ByVal iHour As Integer) As String
        Dim iTemp As Integer

        iTemp = iHour Mod 24

        If iTemp < 12 Then
            If iTemp = 0 Then
                Return "12 am"
            Else
                Return iTemp.ToString & " am"
            End If
        Else
            iTemp -= 12
            If iTemp = 0 Then
                Return "12 pm"
            Else
                Return iTemp.ToString & " pm"
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps an hour of the week to day number 1 to 8 in steps of 24. 100 is at least 96 but below
    ''' 120, so it gives day 5 (Friday). Every value of 168 or more gives 8, and anything below 24
    ''' gives 1.
    ''' </summary>
    Public Function getDay(ByVal iHour As Integer) As Integer
        Dim iTemp As Integer = iHour

        If iTemp >= 7 * 24 Then
            Return 8
        ElseIf iTemp >= 6 * 24 Then
            Return 7
        ElseIf iTemp >= 5 * 24 Then
            Return 6
        ElseIf iTemp >= 4 * 24 Then
            Return 5
        ElseIf iTemp >= 3 * 24 Then
            Return 4
        ElseIf iTemp >= 2 * 24 Then
            Return 3
        ElseIf iTemp >= 1 * 24 Then
            Return 2
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Turns a grid column (hour + 1) into a label. 1 gives "12 Mdnt", 13 gives "12 Noon", 9 gives
    ''' " 8am" with a leading space, and 22 gives "09pm", which the final Replace turns into "9pm".
    ''' </summary>
    Public Function convert_Int_to_TimeOfDay(ByVal iTime As Integer) As String
        Dim sTimeDay As String
        Dim iTempHour As Integer = iTime - 1
        If iTime < 13 Then
            If iTime = 1 Then
                sTimeDay = "12 Mdnt"
            Else
                If iTime < 10 Then
                    sTimeDay = " " & Format(iTempHour, "0") & "am"
                Else
                    sTimeDay = Format(iTempHour, "00") & "am"
                End If
            End If
        Else
            If iTime = 13 Then
                sTimeDay = "12 Noon"
            Else
                If iTime < 22 Then
                    sTimeDay = " " & Format((iTempHour - 12), "0") & "pm"
                Else
                    sTimeDay = Format((iTempHour - 12), "00") & "pm"
                End If
            End If
        End If
        ' Only columns 10 and 22 produce "09" (9am and 9pm), and this strips that padding zero.
        Return sTimeDay.Replace("09", "9")
    End Function

    ''' <summary>
    ''' Decodes a value stored as hour plus minutes / 1000. Example: 8.030 gives iHour 8 and
    ''' iMinutes round(0.030 * 1000) = 30, shown as the hour text from Utilities.getDisplayHour,
    ''' then ":30" and its AM/PM text. CInt rounds, which leaves the hour intact here because
    ''' minutes up to 59 add at most 0.059. Whole hours 0, 12 and 24 (24 Mod 24 is 0) print as 12
    ''' Midnight or 12 Noon, depending on the AM/PM text returned.
    ''' </summary>
    Public Function convert_Value_to_TimeOfDay(ByVal dTime As Double) As String
        Dim iHour As Integer
        iHour = CInt(dTime)
        Dim iBaseHour As Integer = iHour Mod 24

        Dim iMinutes As Integer = CInt(Math.Round((dTime - iHour) * 1000, 0))

        Dim sAMPM As String = ""
        Dim sTimeDay As String = Utilities.getDisplayHour(iBaseHour, sAMPM)

        If iMinutes > 0 Then
            ' Format "0#" pads single-digit minutes, so 5 gives ":05".
            sTimeDay &= ":" & Format(iMinutes, "0#") & " " & sAMPM
        Else
            'this is seondary to the Galileo view, for us, 12 Noon is useful for end times and user cards
            If iBaseHour = 0 Or iBaseHour = 12 Then
                If sAMPM.ToUpper = "AM" Then
                    sTimeDay = "12 Midnight"
                Else
                    sTimeDay = "12 Noon"
                End If
            Else
                sTimeDay &= ":00 " & sAMPM
            End If
        End If

        Return sTimeDay
    End Function
    ''' <summary>
    ''' Appends "start to end" for one slot, separated from earlier slots by a comma. A -1 start
    ''' skips the slot. A -1 end means the period ran to the end of the day and prints as "12
    ''' Midnight".
    ''' </summary>
    Public Sub buildTimeString(ByRef sTimes As String, ByVal iStart As Integer, ByVal iEnd As Integer)
        If iStart > -1 Then
            If sTimes <> "" Then
                sTimes &= ", " & convert_Int_to_TimeOfDay(iStart) & " to "
            Else
                sTimes &= convert_Int_to_TimeOfDay(iStart) & " to "
            End If
            If iEnd = -1 Then
                sTimes &= "12 Midnight"
            Else
                sTimes &= convert_Int_to_TimeOfDay(iEnd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as buildTimeString, but for fractional hours formatted by convert_Value_to_TimeOfDay.
    ''' </summary>
    Public Sub buildTimeStringNew(ByRef sTimes As String, ByVal dStart As Double, ByVal dEnd As Double)
        If dStart > -1 Then
            If sTimes <> "" Then
                sTimes &= ", " & convert_Value_to_TimeOfDay(dStart) & " to "
            Else
                sTimes &= convert_Value_to_TimeOfDay(dStart) & " to "
            End If
            If dEnd = -1 Then
                sTimes &= "12 Midnight"
            Else
                sTimes &= convert_Value_to_TimeOfDay(dEnd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints ScheduleGridCells from the segments of one schedule. Each weekday segment sets its
    ''' state from its start hour to the end of its day and over all later weekdays, so later
    ''' segments overwrite the tail and each cell ends with the state of the last segment that began
    ''' at or before it. Holiday segments (day 8) are painted only on row 8. bFillGrid is not read.
    ''' </summary>
    Private Sub fillScheduleGrid(ByVal Schedule_PK As String, ByVal bFillGrid As Boolean)
        Dim Sql As String
        Dim iHour As Integer
        Dim iDay As Integer
        Dim sScheduleState As String
        Dim iCol As Short
        Dim iCurrDay As Short
        Dim bQuitEarly As Boolean = False

        Dim dbConf As New System.Data.OleDb.OleDbConnection
        Dim dbAdapter As System.Data.OleDb.OleDbDataAdapter = Nothing
        Dim dbDataSet As DataSet = Nothing
        Dim dbTable As DataTable = Nothing


        Try
            ' Row 8 is preset to billable because the weekday loop never writes it; holiday
            ' segments, if there are any, overwrite it later.
            iCurrDay = 8
            For iCol = 1 To 24
                ScheduleGridCells(iCurrDay, iCol) = BILLABLE_SYMBOL
            Next

            ' Sorting by hour and minute is required. Weekday rows must be in order for the
            ' overwriting to work, and all holiday rows sort after them, so the first holiday row
            ' ends the weekday loop.
            Sql = "SELECT fStartHour, fStartMinute, rScheduleState " & _
            "FROM tbl_Schedule_Segments " & _
            "WHERE rSchedule = ? " & _
            "ORDER BY fStartHour, fStartMinute ASC"

            myDBm.openConnection(dbConf)
            dbAdapter = New System.Data.OleDb.OleDbDataAdapter(Sql, dbConf)
            dbAdapter.SelectCommand.Parameters.AddWithValue("?", If(Schedule_PK, ""))
            dbDataSet = New DataSet
            dbAdapter.Fill(dbDataSet)
            dbTable = New DataTable
            dbTable = dbDataSet.Tables(0)
            '-----------------------------------------------------------------------------
            If dbTable.Rows.Count > 0 Then

                'First process all the normal schedule rows
                sScheduleState = UNOCC_PK

                Dim i As Integer

                For i = 0 To dbTable.Rows.Count - 1
                    Dim dRow As DataRow = dbTable.Rows(i)
                    iHour = dbTable.Rows(i)("fStartHour") Mod 24
                    iDay = (dbTable.Rows(i)("fStartHour") - iHour) / 24 + 1
                    'exit this loop when we have encountered the first occurrence of a
                    'snap schedule head
                    If iDay >= 8 Then
                        ' Exit For leaves i on that first holiday row, and the second loop resumes
                        ' from it with For i = i.
                        bQuitEarly = True
                        Exit For
                    Else
                        ' Example: a non-UNOCC segment at fStartHour 8 fills Monday columns 9 to
                        ' 24 and all of Tuesday to Sunday with two spaces. A UNOCC segment at 18
                        ' then sets Monday 19 to 24 and Tuesday to Sunday back to "$$".
                        If dbTable.Rows(i)("rScheduleState") = UNOCC_PK Then
                            sScheduleState = BILLABLE_SYMBOL
                        Else
                            sScheduleState = NON_BILLABLE_SYMBOL
                        End If
                        '---------------------------------------------------------------------------------
                        For iCol = iHour + 1 To 24
                            ScheduleGridCells(iDay, iCol) = sScheduleState
                        Next

                        ' The upper bound 8 - 1 keeps weekday segments out of the holiday row.
                        For iCurrDay = iDay + 1 To 8 - 1
                            For iCol = 1 To 24
                                ScheduleGridCells(iCurrDay, iCol) = sScheduleState
                            Next
                        Next
                        '---------------------------------------------------------------------------------
                        'reset the partial hour
                        If dRow("fStartMinute") > 0 Then
                            ' A segment starting part way through an hour marks that hour's column
                            ' "pp", which getScheduleTimes treats as the boundary column for
                            ' either kind of change.
                            ScheduleGridCells(iDay, iHour + 1) = PARTIAL_HOUR_BILLABLE
                        End If
                    End If
                Next

                'Now, if there are any snap schedules...
                If bQuitEarly Then
                    ' Holiday segments fill only the rest of row 8 from their hour; they do not
                    ' carry over into other days.
                    iCurrDay = 8
                    For i = i To dbTable.Rows.Count - 1
                        Dim dRow As DataRow = dbTable.Rows(i)
                        iHour = dbTable.Rows(i)("fStartHour") Mod 24
                        iDay = (dbTable.Rows(i)("fStartHour") - iHour) / 24 + 1

                        If dbTable.Rows(i)("rScheduleState") = UNOCC_PK Then
                            sScheduleState = BILLABLE_SYMBOL
                        Else
                            sScheduleState = NON_BILLABLE_SYMBOL
                        End If

                        For iCol = iHour + 1 To 24
                            ScheduleGridCells(iCurrDay, iCol) = sScheduleState
                        Next
                        'reset the partial hour
                        If dRow("fStartMinute") > 0 Then
                            ScheduleGridCells(iDay, iHour + 1) = PARTIAL_HOUR_BILLABLE
                        End If

                    Next
                End If

            End If
        Catch exp As Exception
        Finally
            Try
                dbTable.Dispose()
                dbTable = Nothing
            Catch ex As Exception
            End Try
            Try
                dbDataSet.Dispose()
                dbDataSet = Nothing
            Catch ex As Exception
            End Try
            Try
                dbAdapter.Dispose()
                dbAdapter = Nothing
            Catch ex As Exception
            End Try
            Try
                dbConf.Close()
                dbConf.Dispose()
                dbConf = Nothing
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first configuration row to set Access_PhoneNumber and WebURL, then copies the
    ''' trimmed URL into theURL. With no configuration row, or on an error, theURL and both fields
    ''' keep their values. thePhoneNumber is not read.
    ''' </summary>
    Public Sub getWebURL(ByRef theURL As String, ByVal thePhoneNumber As String, ByVal sThisLicenseType As String)
        Dim sSQL As String
        Dim dbConf As New System.Data.OleDb.OleDbConnection
        Dim dbAdapter As System.Data.OleDb.OleDbDataAdapter = Nothing
        Dim dbDataSet As DataSet = Nothing
        Dim dbTable As DataTable = Nothing

        Try
            sSQL = "SELECT fAccessPhoneNumber, fWebURL FROM tbl_Configuration"

            myDBm.openConnection(dbConf)
            dbAdapter = New System.Data.OleDb.OleDbDataAdapter(sSQL, dbConf)
            dbDataSet = New DataSet
            dbAdapter.Fill(dbDataSet)
            dbTable = New DataTable
            dbTable = dbDataSet.Tables(0)

            If dbTable.Rows.Count > 0 Then
                Dim sTemp As String = ""
                'format the access phone number when the license includes phone access
                If sThisLicenseType.ToLower.IndexOf("phone") > -1 Then
                    ' Phone access applies when the license type contains "phone" in any letter
                    ' case; a missing number gets a placeholder.
                    If IsDBNull(dbTable.Rows(0)("fAccessPhoneNumber")) Then
                        Access_PhoneNumber = "(xxx) xxx-xxxx"
                    Else
                        ' Example: a stored "1234567890" becomes "(123) 456-7890", built from
                        ' characters 1 to 3, characters 4 to 6 and the last four.
                        sTemp = dbTable.Rows(0)("fAccessPhoneNumber")
                        Access_PhoneNumber = "(" & Left(sTemp, 3) & ") " & Mid(sTemp, 4, 3) & "-" & Right(sTemp, 4)
                    End If
                Else
                    ' "n/a" is the value generateCardHeader tests for when it leaves out the phone
                    ' row.
                    Access_PhoneNumber = "n/a"
                End If

                If IsDBNull(dbTable.Rows(0)("fWebURL")) Then
                    ' With no stored URL, it is built from the current request. The scheme is
                    ' always http, and the port is added unless it is 80. The path is the current
                    ' page's folder without its outer slashes: /app/cards/print.aspx gives
                    ' "app/cards", and a page at the site root gives "".
                    If HttpContext.Current.Request.Url.Port = 80 Then
                        WebURL = "http://" & HttpContext.Current.Request.Url.Host & "/" & HttpContext.Current.Request.Url.LocalPath.Substring(1, Math.Max(HttpContext.Current.Request.Url.LocalPath.LastIndexOf("/") - 1, 0))
                    Else
                        WebURL = "http://" & HttpContext.Current.Request.Url.Host & ":" & HttpContext.Current.Request.Url.Port & "/" & HttpContext.Current.Request.Url.LocalPath.Substring(1, Math.Max(HttpContext.Current.Request.Url.LocalPath.LastIndexOf("/") - 1, 0))
                    End If
                Else
                    WebURL = dbTable.Rows(0)("fWebURL")
                End If

                ' The trimmed URL goes back to the caller, while the WebURL field keeps the
                ' untrimmed value.
                theURL = WebURL.Trim
            End If
        Catch ex As Exception
        Finally
            Try
                dbTable.Dispose()
                dbTable = Nothing
            Catch ex As Exception
            End Try
            Try
                dbDataSet.Dispose()
                dbDataSet = Nothing
            Catch ex As Exception
            End Try
            Try
                dbAdapter.Dispose()
                dbAdapter = Nothing
            Catch ex As Exception
            End Try
            Try
                dbConf.Close()
                dbConf.Dispose()
                dbConf = Nothing
            Catch ex As Exception
            End Try
        End Try
    End Sub
End Class
