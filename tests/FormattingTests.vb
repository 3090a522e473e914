Imports System.Web.UI.WebControls

Public Class FormattingTests
    ''' <summary>
    ''' Most rules are shared members of Utilities; those of Utilities2 need an instance.
    ''' </summary>
    Private ReadOnly helper As New Utilities2

    <Fact>
    Public Sub TextRules_FormatNamesKeysAndLists()
        ' Colon, slash, question mark and trailing dots are dropped, while the inner space stays.
        Assert.Equal("ReportQ1 final", Utilities.fixHTMLName("Report:Q1/ final?.."))
        ' The value is trimmed and its single quote doubled for SQL text.
        Assert.Equal("O''Brien", Utilities.SQL_Encode("  O'Brien "))
        ' The key is 20 characters long and begins with the given prefix.
        Dim sKey As String = Utilities.CreatePrimaryKey("15")
        Assert.Equal(20, sKey.Length)
        Assert.StartsWith("15", sKey)
        ' Units are pluralised, a zero part is omitted, and zero for both parts gives an empty
        ' string.
        Assert.Equal("2 hours, 30 minutes", Utilities.getTimeString(2, 30))
        Assert.Equal("1 hour", Utilities.getTimeString(1, 0))
        Assert.Equal("", Utilities.getTimeString(0, 0))
        Assert.Equal("NY (USA)", Utilities.buildStateCountryEntry("NY", "USA"))
        Assert.Equal("", Utilities.buildStateCountryEntry("", "USA"))
        ' A leading country code 1 is dropped. With only seven digits the area code is left blank
        ' inside the parentheses.
        Assert.Equal("(555) 123-4567", Utilities.getPhoneFormat("1-555-123-4567"))
        Assert.Equal("(   ) 123-4567", Utilities.getPhoneFormat("1234567"))
        Assert.Equal("12 Main St<br>Suite 4", helper.makeAddressLines("12 Main St, Suite 4"))
        ' 0.125 kept to two significant digits gives 0.12.
        Assert.Equal("0.12", helper.formatSignificantDigits(0.125, 2))
    End Sub

    <Fact>
    Public Sub ListRules_GrowErrorAndCleanupLists()
        Dim sErrors() As String = {"x", ""}
        ' An empty last slot is filled first, so the array only grows when its last element is
        ' already used: {"x",""} becomes {"x","A"}, then grows to three elements for B.
        Utilities.addToErrorString(sErrors, "A")
        Assert.Equal(New String() {"x", "A"}, sErrors)
        Utilities.addToErrorString(sErrors, "B")
        Assert.Equal(New String() {"x", "A", "B"}, sErrors)

        Dim sTables() As String = Nothing
        Utilities.addTempTabletoCleanupList(sTables, "tt_1")
        Utilities.addTempTabletoCleanupList(sTables, "tt_2")
        ' Adding a table already in the list returns Nothing and leaves the list unchanged.
        Assert.Null(Utilities.addTempTabletoCleanupList(sTables, "tt_1"))
        Assert.Equal(New String() {"tt_1", "tt_2"}, sTables)
    End Sub

    <Fact>
    Public Sub TimeRules_MapWeekHoursAndDurations()
        ' Hour 50 falls in hours 48–71, the third 24-hour block, giving 3.
        Assert.Equal(3, Utilities.getDayFromStartHour(50))
        ' Hours count from Monday 00:00. Wednesday 16 December 14:30 gives 2×24+14 = 62, with
        ' minutes dropped, and Sunday 23:00 gives 6×24+23 = 167.
        Assert.Equal(62S, Utilities.getStartHourFromDate(New Date(2026, 12, 16, 14, 30, 0)))
        Assert.Equal(167S, Utilities.getStartHourFromDate(New Date(2026, 12, 20, 23, 0, 0)))
        Dim sAmPm As String = ""
        ' Hour 0 shows as 12 AM, 13 as 1 PM, and 25 wraps to 1 AM.
        Assert.Equal("12", Utilities.getDisplayHour(0, sAmPm))
        Assert.Equal("AM", sAmPm)
        Assert.Equal("1", Utilities.getDisplayHour(13, sAmPm))
        Assert.Equal("PM", sAmPm)
        Assert.Equal("1", Utilities.getDisplayHour(25, sAmPm))
        Assert.Equal("AM", sAmPm)
        Assert.Equal("2 hours, 5 minutes", Utilities.convertTimesToString(#10:00:00 AM#, #12:05:00 PM#))
        ' 22:30 to 01:15 the next day spans 2 hours 45 minutes, so the date part counts. Equal
        ' times give "0 seconds".
        Assert.Equal("2 hours, 45 minutes", Utilities.convertTimesToString(#12/15/2026 10:30:00 PM#, #12/16/2026 1:15:00 AM#))
        Assert.Equal("45 minutes", Utilities.convertTimesToString(#10:00:00 AM#, #10:45:00 AM#))
        Assert.Equal("2 hours", Utilities.convertTimesToString(#10:00:00 AM#, #12:00:00 PM#))
        Assert.Equal("1 hour, 1 minute", Utilities.convertTimesToString(#10:00:00 AM#, #11:01:00 AM#))
        Assert.Equal("0 seconds", Utilities.convertTimesToString(#10:00:00 AM#, #10:00:00 AM#))
        ' Durations with hours show as h:mm followed by "hours"; minutes alone show as "mins", and
        ' zero gives an empty string.
        Assert.Equal("1:30 hours", helper.getORDuration(1, 30))
        Assert.Equal("45 mins", helper.getORDuration(0, 45))
        Assert.Equal("", helper.getORDuration(0, 0))
    End Sub

    <Fact>
    Public Sub DateRanges_ShowOneOrTwoDays()
        Dim start As New Date(2026, 3, 2, 9, 0, 0)
        ' A same-day range shows the day once. The 22:00 to 02:00 run crosses midnight, so both
        ' days appear, joined by "to".
        Assert.Equal("Mon 3/2 9:00a-5:00p", helper.getStartTimeDateRange(start, start.Date, start.AddHours(8)))
        Assert.Equal("Mon 3/2 10:00p to Tue 3/3 2:00a", helper.getStartTimeDateRange(start.AddHours(13), start.Date, start.AddHours(17)))
        Assert.Equal("9:00a", helper.getActualStartTime(start, start.Date))
    End Sub

    <Fact>
    Public Sub WasLateStart_SnapsOnTimeRunsAndFlagsLateOnes()
        Dim day As New Date(2026, 3, 2)
        Dim bAdjusted As Boolean
        Dim reqTime As Date = #10:00:00 AM#
        ' A 10:04 start against a 10:00 request is not late. It sets the adjusted flag, and the
        ' requested time snaps to 10:04 through the ByRef argument.
        Assert.False(helper.wasLateStart(day, #10:04:00 AM#, day, reqTime, bAdjusted, day, #8:00:00 AM#, False))
        Assert.True(bAdjusted)
        Assert.Equal(#10:04:00 AM#, reqTime)

        ' reqTime is reset before each call because the previous call may have changed it.
        reqTime = #10:00:00 AM#
        Assert.True(helper.wasLateStart(day, #10:20:00 AM#, day, reqTime, bAdjusted, day, #8:00:00 AM#, False))
        reqTime = #10:00:00 AM#
        ' With 10:19:30 instead of 8:00 as the seventh argument, the same 10:20 start is not late
        ' and the requested time snaps to 10:20.
        Assert.False(helper.wasLateStart(day, #10:20:00 AM#, day, reqTime, bAdjusted, day, #10:19:30 AM#, False))
        Assert.Equal(#10:20:00 AM#, reqTime)
        reqTime = #10:00:00 AM#
        ' A start before the requested time is not late.
        Assert.False(helper.wasLateStart(day, #9:00:00 AM#, day, reqTime, bAdjusted, day, #8:00:00 AM#, False))
    End Sub

    <Fact>
    Public Sub PageHelpers_RedirectMoveAndFindControls()
        ' The current path /x is dropped. A session adds a sess query value, and an empty session
        ' adds none.
        Assert.Equal("/Landing_page.aspx?sess=abc", Utilities.buildNeutralRedirectPath("/x", "Landing_page.aspx", "abc", False))
        Assert.Equal("/mLogin.aspx", Utilities.buildNeutralRedirectPath("/x", "mLogin.aspx", "", True))
        Assert.True(Utilities.isStandardInterface(False))

        Dim ibtn As New ImageButton
        ibtn.Style.Item("Left") = "100px"
        ' The pixel Left value is shifted by the offset: 100px plus 15 gives 115px.
        Utilities.moveIButton(ibtn, 15)
        Assert.Equal("115px", ibtn.Style.Item("Left"))

        Dim chk As New CheckBoxList
        ' A list with no items has nothing selected.
        Assert.False(Utilities.atLeastOneSelected(chk))
        chk.Items.Add("a")
        chk.Items.Add("b")
        chk.Items(1).Selected = True
        Assert.True(Utilities.atLeastOneSelected(chk))

        ' A page as the host hands it a request posted back by btnGo. Mono's pages need the
        ' application's paths, which the host sets, before they can be made.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        Dim page As New System.Web.UI.Page
        Dim btn As New Button With {.ID = "btnGo"}
        page.Controls.Add(btn)
        Dim context As New System.Web.HttpContext(New System.Web.HttpRequest("", "http://localhost/p.aspx", "__EVENTTARGET=btnGo"), New System.Web.HttpResponse(New IO.StringWriter))
        ' SetContext is not public, so reflection gives the page its context. The posted
        ' __EVENTTARGET=btnGo is what GetPostBackControl must resolve to the button added above.
        GetType(System.Web.UI.Page).GetMethod("SetContext", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(page, {context})
        Assert.Same(btn, Utilities.GetPostBackControl(page))
    End Sub
End Class
