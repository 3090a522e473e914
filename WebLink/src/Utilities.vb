' Shared helpers for the web pages: action and selection markers, two-character key prefixes,
' weekday numbers, database Yes/No values, small structures that carry rows into drop-down lists,
' and functions that read a Jet database through OleDb. The list fillers follow one pattern: clear
' the control, make sure the connection is open with openConnection, fill a DataSet, then add one
' entry per row, and report the index of a wanted key through a ByRef argument. Most of them also
' build an array whose indexes match the list's. readConfigurationTable copies the single
' configuration row into session state, with defaults for null columns, so those session keys hold
' values only after it has run. Time helpers map between dates and an hour-of-week count that
' starts at Monday 0:00, and formatting helpers build display text for durations, hours and phone
' numbers.
Imports System.Math
Imports System.Convert
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' A Module, so every member is shared and callable without qualification from the rest of the
''' project.
''' </summary>
Module Utilities

    Public Const DEBUG_MODE As Boolean = True
    Public Const DEBUG_FILE_FLAG As String = "C:\ZoneDial\Debug_Web.txt"

    Public Const CREATE_NEW_ITEM As String = "New"
    Public Const EDIT_EXISTING_ITEM As String = "Edit"
    Public Const RESTORE_DELETED_ITEM As String = "UnDelete"
    Public Const DELETE_EXISTING_ITEM As String = "Delete"

    Public Const SPLIT_DELIMITTER As String = "|" '22 January 2009

    Public Const SELECT_NOT_ACTIVE As String = "inactive"
    Public Const SELECT_ALL As String = "all"
    Public Const SELECT_NONE As String = "none"
    ''' <summary>
    ''' Same -1 value that fillSchedulesCombo, fillZoneRatesCombo and fillStatePicker use for "no
    ''' matching row".
    ''' </summary>
    Public Const NONE_SELECTED As Short = -1

    Public Const CONFIRM_HOLIDAY As String = "Holiday"
    Public Const CONFIRM_RATE As String = "Rate"
    Public Const CONFIRM_SCHEDULE As String = "Schedule"

    ''' <summary>
    ''' Both flags feed the bShowAll argument of the fill routines. Passing False skips the row
    ''' whose key matches sMatchPK, and passing True lists every row and reports the match's index.
    ''' </summary>
    Public Const OMIT_ITEM_BEING_DELETED As Boolean = False 'Normal fill = True
    Public Const SHOW_ALL_ITEMS As Boolean = True 'Normal fill = False

    ''' <summary>
    ''' CreatePrimaryKey pads or trims every key to this length. A two-character prefix plus its 18
    ''' hex characters comes to exactly 20.
    ''' </summary>
    Public Const PRIMARY_KEY_LENGTH As Short = 20

    ''' <summary>
    ''' The prefixes are strings, not numbers, so leading zeros survive. For example, "06" stays two
    ''' characters and the generated key keeps its length.
    ''' </summary>
    Public Const _TBL_ACTIVITY_AUDIT As String = "10"
    Public Const _TBL_ADDRESS As String = "06"
    Public Const _TBL_BILLINGRATE As String = "11"
    Public Const _TBL_BILLINGUNITS As String = "18"
    Public Const _TBL_CONFIGURATION As String = "00"
    Public Const _TBL_CONTROL_TYPE As String = "17"
    Public Const _TBL_EXECUTED_OVERRIDES As String = "01"
    Public Const _TBL_HOLIDAYS As String = "16"
    Public Const _TBL_PENDING_OVERRIDES As String = "19"
    Public Const _TBL_SCHEDULE As String = "02"
    Public Const _TBL_SCHEDULE_SEGMENTS As String = "12"
    Public Const _TBL_SCHEDULE_STATE As String = "22"
    Public Const _TBL_SITE As String = "04"
    Public Const _TBL_STATE_PROVINCE_COUNTRY As String = "05"
    Public Const _TBL_TENANT As String = "15"
    Public Const _TBL_USER As String = "14"
    Public Const _TBL_ZONE As String = "03"
    Public Const _TBL_WEB_SESSIONS As String = "23"
    Public Const _TBL_ETHERLINK_EVENTS As String = "25"
    Public Const _TBL_CHANGE_TRACKER As String = "26"

    Public Const PK_RECURRING_REQUEST As String = "27" 'ADDED 28 OCTOBER 2009

    Public Const SHOW_CURTAIL_CONFIRM As Integer = 1
    Public Const SHOW_REASSIGN_BILLING_CONFIRM As Integer = 2
    Public Const SHOW_CUSTOMDLL_CONFIRM As Integer = 3

    Public Const CURTAIL_TYPE As Integer = 2

    Public Const SCHEDULED_OVERRIDE As Integer = 0
    Public Const IMMEDIATE_OVERRIDE As Integer = 1

    ''' <summary>
    ''' Matches the -1 that a Jet Yes/No field holds for true. TenantIsSupervisor also accepts 1.
    ''' </summary>
    Public Const BOOL_DB_YES As Short = -1
    Public Const BOOL_DB_NO As Short = 0

    ''' <summary>
    ''' getStartHourFromDate returns values from 0 up to this count minus one (Sunday 23:00 gives
    ''' 167).
    ''' </summary>
    Public Const HOURS_7DAY_WEEK As Integer = (24 * 7)
    Public Const DAYS_PER_YEAR As Integer = 366

    ''' <summary>
    ''' MONDAY to SUNDAY (1 to 7) match what getDayFromStartHour returns. HOLIDAY and FULL_WEEK
    ''' share the value 8, so a Select Case on the number cannot tell them apart.
    ''' </summary>
    Public Const MONDAY As Short = 1, TUESDAY As Short = 2, WEDNESDAY As Short = 3, _
    THURSDAY As Short = 4, FRIDAY As Short = 5, SATURDAY As Short = 6, _
    SUNDAY As Short = 7, HOLIDAY As Short = 8, FULL_WEEK As Short = 8

    Public Const OCC_STATE As String = "220F3B7965544F388BCD"
    Public Const UNOCC_STATE As String = "2290897FF2B94B8795EB"

    Public Const VIEW_CALENDAR As Integer = 0 'added 17 October 2008
    Public Const VIEW_CHECKBOX As Integer = 1 'added 17 October 2008

    Public Const ZONE_DELIMIT_CHARACTER As String = "-" 'added 5 January 2010

    Public Const ONETIME_REQUEST As String = "" 'Added 17 October 2008

    ''' <summary>
    ''' Start of a segment, with hour and minute held separately as Short.
    ''' </summary>
    Structure Schedule_Segment
        Dim Schedule As String
        Dim startHour As Short
        Dim startMinute As Short
        Dim ScheduleState As String
    End Structure

    Structure Control_Type
        Dim fPK As String
        Dim Name As String
    End Structure

    ''' <summary>
    ''' One entry per row written by fillRatesCombo. Value holds the rate as text from CStr, not as
    ''' a number.
    ''' </summary>
    Structure Billing_Rate
        Dim fPK As String
        Dim Value As String
        Dim Name As String
        Dim Type As String
        Dim TypePK As String
    End Structure

    Structure HolidayInfo
        Dim fPK As String
        Dim dDate As Date
        Dim sDescription As String
    End Structure

    ''' <summary>
    ''' One entry per zone row written by fillZoneRatesCombo. RateValue is the raw rate text, before
    ''' any display formatting.
    ''' </summary>
    Structure ZoneRate
        Dim ZonePK As String
        Dim RatePK As String
        Dim ControlTypePK As String
        Dim RateValue As String
        Dim ZoneNumber As Integer
        Dim ZoneName As String
    End Structure

    ''' <summary>
    ''' Builds a name with punctuation removed. Trailing dots go first, then each remaining
    ''' character is dropped or copied. Space, hyphen, period, letters and digits survive. For
    ''' example, "Report: Q1/Q2?.." becomes "Report Q1Q2".
    ''' </summary>
    Public Function fixHTMLName(ByVal sFileBaseName As String) As String
        Dim sTemp As String = sFileBaseName
        Dim sNew As String = ""
        Dim bRemoveCharacter As Boolean
        Dim iCharacter As Integer
        Dim cCharacter As Char

        ' An empty name ends the loop at once, because Right returns "" and "" is not ".".
        Do Until Not Right(sFileBaseName, 1) = "."
            sFileBaseName = sFileBaseName.Substring(0, sFileBaseName.Length - 1)
        Loop

        For iCharacter = 0 To sFileBaseName.Length - 1
            cCharacter = sFileBaseName.Chars(iCharacter)
            bRemoveCharacter = False
            ' Codes 33 to 44 cover ! " # $ % & ' ( ) * + ,, codes 58 to 63 cover : ; < = > ?, and
            ' codes 91 to 93 cover [ \ ].
            Select Case Convert.ToInt16(cCharacter)
                Case 33 To 44 : bRemoveCharacter = True
                Case 58 To 63 : bRemoveCharacter = True
                Case 91 To 93 : bRemoveCharacter = True
                Case Else : bRemoveCharacter = False
            End Select

            If bRemoveCharacter Then Continue For
            ' Slash (47) and vertical bar (124) fall outside those ranges, so they are dropped
            ' here instead.
            Select Case cCharacter
                Case Chr(47), Chr(124)
                    Continue For
            End Select

            sNew &= cCharacter
        Next

        Return sNew
    End Function

    ''' <summary>
    ''' Returns True unless a machine-wide registry value named LimitedLandingPage equals "1" after
    ''' trimming. In that case the result is whatever bIsSuperUser says.
    ''' </summary>
    Public Function isStandardInterface(ByVal bIsSuperUser As Boolean) As Boolean
        Dim sLimitedInterface As String
        Dim bReturnThis As Boolean = True

        ' The empty Then branch covers the missing value: the default True stands.
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\DorroTo\ZoneDial", "LimitedLandingPage", Nothing) Is Nothing Then
        Else
            sLimitedInterface = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\DorroTo\ZoneDial", "LimitedLandingPage", Nothing), String)
            If sLimitedInterface.Trim = "1" Then
                bReturnThis = bIsSuperUser
            End If
        End If

        Return bReturnThis
    End Function

    ''' <summary>
    ''' Turns an hour-of-week count into a 1-based day number. For example, 62 / 24 = 2.58, which
    ''' floors to 2, plus 1 gives 3, which is WEDNESDAY.
    ''' </summary>
    Public Function getDayFromStartHour(ByVal iHour As Integer) As Integer
        Return CInt(Math.Floor(iHour / 24) + 1)
    End Function

    ''' <summary>
    ''' Inverse of getDayFromStartHour, with minutes dropped. Wednesday 14:35 gives 48 + 14 = 62.
    ''' </summary>
    Public Function getStartHourFromDate(ByVal startDateTime As Date) As Short
        Dim dayOffset As Short

        Select Case startDateTime.DayOfWeek
            Case DayOfWeek.Monday : dayOffset = 0
            Case DayOfWeek.Tuesday : dayOffset = 24
            Case DayOfWeek.Wednesday : dayOffset = 48
            Case DayOfWeek.Thursday : dayOffset = 72
            Case DayOfWeek.Friday : dayOffset = 96
            Case DayOfWeek.Saturday : dayOffset = 120
            Case DayOfWeek.Sunday : dayOffset = 144
        End Select

        Return CShort(dayOffset + startDateTime.Hour)
    End Function

    ''' <summary>
    ''' Stops at the first checked item. An empty list returns False.
    ''' </summary>
    Public Function atLeastOneSelected(ByVal chkList As System.Web.UI.WebControls.CheckBoxList) As Boolean
        Dim iItem As Short
        Dim bReturnThis As Boolean = False

        For iItem = 0 To chkList.Items.Count - 1
            If chkList.Items(iItem).Selected Then
                bReturnThis = True
                Exit For
            End If
        Next
        Return bReturnThis
    End Function

    ''' <summary>
    ''' Trims the text and doubles each single quote for use inside a quoted SQL literal. For
    ''' example, " O'Neil " becomes "O''Neil".
    ''' </summary>
    Public Function SQL_Encode(ByVal aString As String) As String
        aString = Trim(aString)
        Return Replace(aString, "'", "''")
    End Function

    ''' <summary>
    ''' Same as SQL_Encode, except that whitespace-only input comes back as an empty string.
    ''' </summary>
    Public Function SQL_Encode2(ByVal aString As String, Optional ByVal nothingValue As String = "") As String
        aString = Trim(aString)
        If aString = "" Then
            Return ""
        Else
            Return Replace(aString, "'", "''")
        End If
    End Function

    ''' <summary>
    ''' abRandom(8) has nine bytes. BitConverter writes them as 18 hex digits separated by dashes,
    ''' and the dashes are removed before the prefix is added.
    ''' </summary>
    Public Function CreatePrimaryKey(ByVal sTablePrefix As String) As String
        Dim abRandom(8) As Byte
        Dim sPrimaryKey As String

        System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(abRandom)
        sPrimaryKey = sTablePrefix & BitConverter.ToString(abRandom).Replace("-", "")

        ' With prefix "06" the length is 20 and nothing changes. With a one-character prefix the
        ' key is 19 long and one "B" is appended. With a three-character prefix it is 21 long, and
        ' Substring(1, 20) drops the first character.
        If Len(sPrimaryKey) < PRIMARY_KEY_LENGTH Then
            sPrimaryKey = sPrimaryKey.PadRight(PRIMARY_KEY_LENGTH, "B"c)
        ElseIf Len(sPrimaryKey) > PRIMARY_KEY_LENGTH Then
            sPrimaryKey = sPrimaryKey.Substring(1, PRIMARY_KEY_LENGTH)
        End If

        Return sPrimaryKey
    End Function

    ''' <summary>
    ''' The Object parameters are compared and concatenated through late binding. Hours get "hour"
    ''' or "hours", but minutes always read "minutes". For example, 2 and 30 give "2 hours, 30
    ''' minutes", 0 and 45 give "45 minutes", and 0 and 0 give an empty string.
    ''' </summary>
    Public Function getTimeString(ByRef xHours As Object, ByRef xMinutes As Object) As String
        Dim sCombinedString As String = ""

        If xHours > 0 Then
            If xHours > 1 Then
                sCombinedString = xHours & " hours"
            Else
                sCombinedString = xHours & " hour"
            End If

            If xMinutes > 0 Then
                sCombinedString &= ", " & xMinutes & " minutes"
            End If
        Else
            If xMinutes > 0 Then
                sCombinedString = xMinutes & " minutes"
            End If
        End If

        Return sCombinedString
    End Function

    ''' <summary>
    ''' Sets the connection string and opens only when the connection is not already open, so
    ''' callers may call it repeatedly. The connection stays open, and the caller owns closing it.
    ''' </summary>
    Public Sub openConnection(ByRef thisDBconn As System.Data.OleDb.OleDbConnection)
        If thisDBconn.State <> ConnectionState.Open Then
            thisDBconn.ConnectionString = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=c:\ZoneDial\DB\ZoneDial.mdb;Mode=Share Deny None;"
            thisDBconn.Open()
        End If
    End Sub

    ''' <summary>
    ''' DBNull becomes 0. Any other value goes through CType to Integer.
    ''' </summary>
    Public Function getDBValue_Integer(ByVal thisValue As Object) As Integer
        If IsDBNull(thisValue) Then
            Return 0
        Else
            Return CType(thisValue, Integer)
        End If
    End Function

    ''' <summary>
    ''' DBNull becomes "". Any other value goes through CType to String.
    ''' </summary>
    Public Function getDBValue_String(ByVal thisValue As Object) As String
        If IsDBNull(thisValue) Then
            Return ""
        Else
            Return CType(thisValue, String)
        End If
    End Function

    ''' <summary>
    ''' Looks up the billing address key of one tenant. Returns "" when no tenant row matches.
    ''' </summary>
    Public Function getTenantAddressPK(ByRef theDBConn As System.Data.OleDb.OleDbConnection, ByVal thisTenantPK As String) As String
        Dim Tenant_DS As DataSet
        Dim Tenant_DA As OleDb.OleDbDataAdapter
        Dim Tenants_DT As DataTable

        Dim sRetval As String = ""

        Tenant_DA = New OleDb.OleDbDataAdapter("SELECT rBillingAddress FROM tbl_Tenant WHERE fPK = ?", theDBConn)
        ' OleDb binds "?" placeholders by position. A Nothing key is sent as "" so the parameter
        ' always has a value.
        Tenant_DA.SelectCommand.Parameters.AddWithValue("?", If(thisTenantPK, ""))
        Tenant_DS = New DataSet
        Tenant_DA.Fill(Tenant_DS)
        Tenants_DT = New DataTable
        Tenants_DT = Tenant_DS.Tables(0)

        If Tenants_DT.Rows.Count > 0 Then
            sRetval = CType(Tenants_DT.Rows(0).Item("rBillingAddress"), String)
        End If

        Return sRetval
    End Function

    ''' <summary>
    ''' Builds "/folder/page" from the SiteSubFolder app setting, with "?sess=id" appended when a
    ''' session id is given. For example, folder "web", page "Main.aspx" and id "abc" give
    ''' "/web/Main.aspx?sess=abc". With no folder the result is "/Main.aspx?sess=abc".
    ''' </summary>
    Public Function buildNeutralRedirectPath(ByVal sVirtualPath As String, ByVal sWebPage As String, ByVal thisSessionID As String, ByVal bUseDefaultSite As Boolean) As String
        Dim sSiteSubFolder As String
        Dim sRetval As String = "mLogin.aspx"

        Try
            ' A missing setting yields Nothing. In VB, Nothing = "" is True, so it is treated as
            ' an empty folder.
            sSiteSubFolder = System.Configuration.ConfigurationManager.AppSettings("SiteSubFolder")

            ' This login path survives only if an exception occurs before the normal result is
            ' assigned below. Otherwise "mLogin.aspx" is that fallback.
            If bUseDefaultSite And Not sSiteSubFolder = "" Then
                sRetval = "/" & sSiteSubFolder & "/" & "Login.aspx"
            End If

            Dim sPath As String = sVirtualPath

            If Not sSiteSubFolder = "" Then
                sPath = "/" & sSiteSubFolder & "/" & sWebPage
            Else
                sPath = "/" & sWebPage
            End If

            If Not thisSessionID = "" Then
                sPath &= "?sess=" & thisSessionID
            End If

            sRetval = sPath
        Catch ex As System.Exception
        End Try

        Return sRetval
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the names of tenants assigned to the schedule, sorted
    ''' by name and joined with "; ". Returns SELECT_NONE when no tenant uses it.
    ''' </summary>
    Public Function getTenantsUsingSchedule(ByVal sSchedulePK As String) As String
        Dim iRowItem As Short = 0
        Dim thisDBconn As New System.Data.OleDb.OleDbConnection
        Dim SQL As String

        Dim Tenant_DR As DataRow
        Dim Tenant_DS As DataSet
        Dim Tenant_DA As OleDb.OleDbDataAdapter
        Dim Tenants_DT As DataTable

        Dim sCreateTenantList As String = ""

        ' Assigning the function name sets the result that is returned if no rows overwrite it.
        getTenantsUsingSchedule = SELECT_NONE

        openConnection(thisDBconn)

        SQL = "SELECT fName FROM tbl_Tenant WHERE rSchedule = ? ORDER BY fName"
        Tenant_DA = New OleDb.OleDbDataAdapter(SQL, thisDBconn)
        Tenant_DA.SelectCommand.Parameters.AddWithValue("?", If(sSchedulePK, ""))
        Tenant_DS = New DataSet
        Tenant_DA.Fill(Tenant_DS)
        Tenants_DT = New DataTable
        Tenants_DT = Tenant_DS.Tables(0)

        If Tenants_DT.Rows.Count > 0 Then
            For iRowItem = 0 To Tenants_DT.Rows.Count - 1
                Tenant_DR = Tenants_DT.Rows(iRowItem)
                If sCreateTenantList = "" Then
                    sCreateTenantList = CType(Tenant_DR.Item("fName"), String)
                Else
                    sCreateTenantList = sCreateTenantList & "; " & Tenant_DR.Item("fName")
                End If
                Tenant_DR = Nothing
            Next

            getTenantsUsingSchedule = sCreateTenantList
        End If
        ' The connection was created here, so it is closed and disposed here rather than left to
        ' the caller.
        thisDBconn.Close()
        thisDBconn.Dispose()
    End Function


    ''' <summary>
    ''' Fills the list with schedule names sorted by name and builds thisScheduleArray with the
    ''' matching keys at the same indexes. iMatchRow is not reset on entry. It changes only on a
    ''' match, and with no rows the array is left as passed in.
    ''' </summary>
    Friend Sub fillSchedulesCombo(ByRef thisDropList As System.Web.UI.WebControls.DropDownList, ByRef thisScheduleArray() As String, ByRef iMatchRow As Integer, ByVal sMatchPK As String, _
                                  ByVal bShowAllSchedules As Boolean, ByVal formDB_Connection As OleDb.OleDbConnection)
        Dim Schedules_DR As DataRow
        Dim Schedules_DS As DataSet
        Dim Schedules_DA As OleDb.OleDbDataAdapter
        Dim Schedules_DT As DataTable

        Dim SQL As String
        Dim iRowItem As Short = 0

        thisDropList.Items.Clear()

        openConnection(formDB_Connection)

        SQL = "SELECT * FROM tbl_Schedule ORDER BY fName"
        Schedules_DA = New OleDb.OleDbDataAdapter(SQL, formDB_Connection)
        Schedules_DS = New DataSet
        Schedules_DA.Fill(Schedules_DS)
        Schedules_DT = New DataTable
        Schedules_DT = Schedules_DS.Tables(0)

        If Schedules_DT.Rows.Count > 0 Then
            For iRow As Integer = 0 To Schedules_DT.Rows.Count - 1
                Schedules_DR = Schedules_DT.Rows(iRow)

                ' Example: rows A(pk1), B(pk2), C(pk3) with sMatchPK = pk2. With bShowAllSchedules
                ' False the list is A, C, the array is pk1, pk3, and iMatchRow is -1. With True
                ' the list is A, B, C and iMatchRow is 1.
                If Not bShowAllSchedules Then
                    If sMatchPK = CType(Schedules_DR.Item("fPK"), String) Then
                        iMatchRow = -1
                        Continue For
                    End If
                End If

                thisDropList.Items.Add(Schedules_DR.Item("fName"))
                ' The array grows by one per kept row, so iRowItem, not iRow, keeps array and list
                ' indexes aligned after a skipped row.
                ReDim Preserve thisScheduleArray(iRowItem)
                thisScheduleArray(iRowItem) = CType(Schedules_DR.Item("fPK"), String)

                If Schedules_DR.Item("fPK") = sMatchPK Then 'Redundant...  but I still use thisScheduleArray
                    iMatchRow = iRowItem
                End If
                iRowItem += 1
                Schedules_DR = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as fillSchedulesCombo, but over rates joined to their control type. Each list
    ''' item's Value is the rate key, so SelectedValue gives the key directly.
    ''' </summary>
    Friend Sub fillRatesCombo(ByRef thisDropList As System.Web.UI.WebControls.DropDownList, ByRef thisRatesArray() As Billing_Rate, ByRef iMatchRow As Integer, ByVal sMatchPK As String, _
                              ByVal bShowAllRates As Boolean, ByVal formDB_Connection As OleDb.OleDbConnection)
        Dim thisRate As Billing_Rate

        Dim Rates_DR As DataRow
        Dim Rates_DS As DataSet
        Dim Rates_DA As OleDb.OleDbDataAdapter
        Dim Rates_DT As DataTable

        Dim SQL As String
        Dim iRowItem As Short = 0

        thisDropList.Items.Clear()

        openConnection(formDB_Connection)
        SQL = "SELECT tbl_BillingRate.fPK as RatePK, tbl_BillingRate.fName as RateName, tbl_ControlType.fName as TypeName, fRate, tbl_ControlType.fPK as TypePK  " & _
              " FROM tbl_BillingRate INNER JOIN tbl_ControlType ON tbl_BillingRate.rControlType = tbl_ControlType.fPK ORDER BY tbl_BillingRate.fName"

        Rates_DA = New OleDb.OleDbDataAdapter(SQL, formDB_Connection)
        Rates_DS = New DataSet
        Rates_DA.Fill(Rates_DS)
        Rates_DT = New DataTable
        Rates_DT = Rates_DS.Tables(0)

        If Rates_DT.Rows.Count > 0 Then
            For iRow As Integer = 0 To Rates_DT.Rows.Count - 1
                ' Resets every field of the reused structure so nothing carries over from the
                ' previous row.
                thisRate = Nothing
                Rates_DR = Rates_DT.Rows(iRow)

                If Not bShowAllRates Then
                    If sMatchPK = CType(Rates_DR.Item("RatePK"), String) Then
                        iMatchRow = -1
                        Continue For
                    End If
                End If

                ' "0.##" drops trailing zeros, so a rate of 12.50 with type "Heat" shows as "Name
                ' = $12.5 $/hour for Heat", and 12 shows as "$12".
                Dim lItem As New System.Web.UI.WebControls.ListItem(Rates_DR.Item("RateName") & " = $" & Format(Rates_DR.Item("fRate"), "0.##") & " $/hour for " & Rates_DR.Item("TypeName"), CType(Rates_DR.Item("RatePK"), String))

                thisDropList.Items.Add(lItem)
                ReDim Preserve thisRatesArray(iRowItem)

                thisRate.fPK = CStr(Rates_DR.Item("RatePK"))
                thisRate.Value = CStr(Rates_DR.Item("fRate"))
                thisRate.Name = CStr(Rates_DR.Item("RateName"))
                thisRate.TypePK = CStr(Rates_DR.Item("TypePK"))
                thisRate.Type = CStr(Rates_DR.Item("TypeName"))

                thisRatesArray(iRowItem) = thisRate

                If thisRate.fPK = sMatchPK Then
                    iMatchRow = iRowItem
                End If
                iRowItem += 1
                Rates_DR = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lists every zone with its rate and control type, sorted by zone number, and fills
    ''' aryZoneRates in the same order. No row is skipped, so the row index, array index and list
    ''' index always agree, and iMatchRow holds the row index of the zone whose key equals sMatchPK.
    ''' </summary>
    Friend Sub fillZoneRatesCombo(ByRef droplistZones As System.Web.UI.WebControls.DropDownList, ByRef aryZoneRates() As ZoneRate, ByVal formDB_Connection As OleDb.OleDbConnection, _
                                    ByVal sMatchPK As String, ByRef iMatchRow As Integer)
        Dim DT As DataTable
        Dim DR As DataRow
        Dim DS As DataSet
        Dim DA As OleDb.OleDbDataAdapter

        Dim SQL As String

        Dim thisZoneRate As ZoneRate

        iMatchRow = -1 'Just a reminder to default this to "Not Found"
        droplistZones.Items.Clear()

        openConnection(formDB_Connection)

        ' SELECT * across three tables returns several fPK and fName columns. The reads below pick
        ' them by their table-qualified names.
        SQL = "SELECT * FROM (tbl_Zone INNER JOIN tbl_BillingRate ON tbl_Zone.rRate = tbl_BillingRate.fPK) " & _
              " INNER JOIN tbl_ControlType ON tbl_BillingRate.rControlType = tbl_ControlType.fPK ORDER BY fZoneNumber"

        DA = New OleDb.OleDbDataAdapter(SQL, formDB_Connection)
        DS = New DataSet
        DA.Fill(DS)
        DT = New DataTable
        DT = DS.Tables(0)

        If DT.Rows.Count > 0 Then
            For iRow As Integer = 0 To DT.Rows.Count - 1
                thisZoneRate = Nothing
                DR = DT.Rows(iRow)

                thisZoneRate.ZonePK = CType(DR.Item("tbl_Zone.fPK"), String)
                thisZoneRate.ZoneName = CType(DR.Item("tbl_Zone.fName"), String)
                thisZoneRate.ZoneNumber = CType(DR.Item("fZoneNumber"), Integer)
                thisZoneRate.RatePK = CType(DR.Item("tbl_BillingRate.fPK"), String)
                thisZoneRate.RateValue = CType(DR.Item("fRate"), String)
                thisZoneRate.ControlTypePK = CType(DR.Item("tbl_ControlType.fPK"), String)

                ' Only numeric text containing a "." is reformatted, with "f" giving two decimals:
                ' "12.5" shows as "$12.50", while "12" is shown unchanged.
                If IsNumeric(thisZoneRate.RateValue) And thisZoneRate.RateValue.IndexOf(".") > -1 Then
                    droplistZones.Items.Add("#" & thisZoneRate.ZoneNumber & ", " & thisZoneRate.ZoneName & " = $" & Format(CType(thisZoneRate.RateValue, Double), "f") & " per hour (" & _
                                           DR.Item("tbl_ControlType.fName") & ")")
                Else
                    droplistZones.Items.Add("#" & thisZoneRate.ZoneNumber & ", " & thisZoneRate.ZoneName & " = $" & thisZoneRate.RateValue & " per hour (" & DR.Item("tbl_ControlType.fName") & ")")
                End If

                ' An empty key never matches, so iMatchRow stays -1.
                If Not sMatchPK = "" Then
                    If sMatchPK = thisZoneRate.ZonePK Then iMatchRow = iRow
                End If

                DR = Nothing

                ReDim Preserve aryZoneRates(iRow)
                aryZoneRates(iRow) = thisZoneRate
            Next
        Else
            'NOTHING TO DO, NO DATA ODDS ARE..   IT DONT MATTER
        End If
    End Sub

    ''' <summary>
    ''' Converts a 24-hour value into a 12-hour display number and returns "AM" or "PM" through
    ''' sampm. Values above 24 wrap first. For example, 13 gives 1 PM, 0 gives 12 AM, 12 gives 12
    ''' PM, 30 wraps to 6 AM, and 48 wraps to 0, giving 12 AM.
    ''' </summary>
    Public Function getDisplayHour(ByVal iHour As Integer, ByRef sampm As String) As String
        sampm = "AM"

        If iHour > 24 Then
            iHour = iHour Mod 24
        End If

        ' Case 24 must come before Case Is > 12, or 24 would become 12 by the subtraction branch
        ' instead. Negative values match no case and come back unchanged with "AM".
        Select Case iHour
            Case 24 : iHour = 12 : sampm = "PM"
            Case Is > 12 : iHour = iHour - 12 : sampm = "PM"
            Case 12 : sampm = "PM"
            Case 0 : iHour = 12
        End Select

        Return iHour.ToString
    End Function

    ''' <summary>
    ''' Uses the connection as given, without calling openConnection. Fill opens and closes a closed
    ''' connection by itself.
    ''' </summary>
    Public Sub fillStatePicker(ByRef thisDBConn As System.Data.OleDb.OleDbConnection, ByRef droplistState As System.Web.UI.WebControls.DropDownList, ByRef iSelectedIndex As Integer, ByVal sSelectedStatePK As String)
        Dim SQL As String
        Dim lItem As System.Web.UI.WebControls.ListItem

        Dim State_DS As DataSet
        Dim State_DA As OleDb.OleDbDataAdapter
        Dim State_DT As DataTable

        Dim iItem As Integer

        droplistState.Items.Clear()
        iSelectedIndex = -1

        ' The blank first entry lets the control show no selection. Every table row therefore sits
        ' one position lower in the list.
        droplistState.Items.Add("")

        SQL = " SELECT fPK, fStateCode2, fCountryCode3" & _
                    " FROM tbl_State_Province_Country " & _
                      " ORDER BY fStateCode2"

        State_DA = New OleDb.OleDbDataAdapter(SQL, thisDBConn)
        State_DS = New DataSet
        State_DA.Fill(State_DS)
        State_DT = New DataTable
        State_DT = State_DS.Tables(0)

        If State_DT.Rows.Count > 0 Then
            For iItem = 0 To State_DT.Rows.Count - 1
                lItem = New System.Web.UI.WebControls.ListItem
                lItem.Value = CType(State_DT.Rows(iItem).Item("fPK"), String)
                lItem.Text = buildStateCountryEntry(CType(State_DT.Rows(iItem).Item("fStateCode2"), String), CType(State_DT.Rows(iItem).Item("fCountryCode3"), String))
                droplistState.Items.Add(lItem)
                ' iSelectedIndex counts table rows, not list entries. If several rows share the
                ' key, the last one wins.
                If sSelectedStatePK = lItem.Value Then
                    iSelectedIndex = iItem
                End If
            Next
        End If

        ' The +1 steps over the blank entry. For example, a match at table row 3 selects list
        ' entry 4, and no match selects the blank entry.
        If iSelectedIndex > -1 Then
            droplistState.SelectedIndex = iSelectedIndex + 1
        Else
            droplistState.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Builds "State (Country)". An empty state gives an empty string even when a country is
    ''' present.
    ''' </summary>
    Public Function buildStateCountryEntry(ByVal sState As String, ByVal sCountry As String) As String
        Dim sCombined As String = ""

        If Not sState = "" Then
            sCombined = sState & " (" & sCountry & ")"
        End If

        Return sCombined
    End Function

    ''' <summary>
    ''' The array is treated as a list of messages. A two-element array whose slot 1 is empty gets
    ''' the message in slot 1. Otherwise the array grows by one and the message goes last. For
    ''' example, ("", "") becomes ("", "A"), then ("", "A", "B"). Slot 0 of a two-element array is
    ''' never written here.
    ''' </summary>
    Public Sub addToErrorString(ByRef sErrMsg() As String, ByVal sNewError As String)
        If sErrMsg.Length = 2 Then
            If Not sErrMsg(1) = "" Then
                ReDim Preserve sErrMsg(sErrMsg.Length)
            End If
        Else
            ReDim Preserve sErrMsg(sErrMsg.Length)
        End If

        sErrMsg(sErrMsg.Length - 1) = sNewError
    End Sub

    ''' <summary>
    ''' Reads the first configuration row into session keys and returns the master tenant key
    ''' through sMasterTenantPrimaryKey. Any exception is caught, and the keys already written
    ''' before it stay set.
    ''' </summary>
    Public Sub readConfigurationTable(ByRef oDB_Connection As System.Data.OleDb.OleDbConnection, _
                                        ByRef thisSession As System.Web.SessionState.HttpSessionState, _
                                        ByVal bDoInvoiceWidth As Boolean, ByRef sMasterTenantPrimaryKey As String _
                                     )
        Dim sSQL As String = ""


        Try
            Dim Config_DR As DataRow
            Dim Config_DS As DataSet
            Dim Config_DA As OleDb.OleDbDataAdapter
            Dim Config_DT As DataTable

            ' Cleared before the query so the caller sees "" when there is no row or an error
            ' occurs.
            sMasterTenantPrimaryKey = ""

            sSQL = "SELECT rMasterTenant,  fMAXRequestHours, fMAXRequestMinutes, fMINRequestHours, fMINRequestMinutes, fInt1 AS InvoiceRowsPerPage, fDouble1 AS InvoiceWidth, " & _
                    " fUseNewInvoiceCalculator, fInvoiceSummaryText, fInvoiceShowsZoneNumber, fInvoiceForMinRequestLength, " & _
                    " rManagementCompanyAddress AS ReturnAddressPK, fSiteFooterText, fShowLeftFooterImage, fShowRightFooterImage, fUseDefaultWebsite, " & _
                    " fShowInvoiceNumber, fShowInvoiceFooterSection, fManagementPhone, fManagementEmail, fTenantsCanInvoice, fTenantsCanEditUsers,  " & _
                    " fShowRateControlType, fRightFooterIconAdjustment, fUseNetBilling, fShowMatterNumber " & _
                    " FROM tbl_Configuration"

            Config_DA = New OleDb.OleDbDataAdapter(sSQL, oDB_Connection)
            Config_DS = New DataSet
            Config_DA.Fill(Config_DS)
            Config_DT = New DataTable
            Config_DT = Config_DS.Tables(0)

            If Config_DT.Rows.Count > 0 Then
                Config_DR = Config_DT.Rows(0)
                ' Copied as stored, including DBNull. There is no default for this key.
                thisSession("UseNetBilling") = Config_DR.Item("fUseNetBilling")
                sMasterTenantPrimaryKey = CType(Config_DR.Item("rMasterTenant"), String)

                ' Null defaults for request lengths: 8 maximum hours, 0 minimum hours, 0 maximum
                ' minutes, 15 minimum minutes.
                If IsDBNull(Config_DR.Item("fMAXRequestHours")) Then
                    thisSession("RequestMaxHours") = 8
                Else
                    thisSession("RequestMaxHours") = Config_DR.Item("fMAXRequestHours")
                End If

                If IsDBNull(Config_DR.Item("fMINRequestHours")) Then
                    thisSession("RequestMinHours") = 0
                Else
                    thisSession("RequestMinHours") = Config_DR.Item("fMINRequestHours")
                End If

                If IsDBNull(Config_DR.Item("fMAXRequestMinutes")) Then
                    thisSession("RequestMaxMinutes") = 0
                Else
                    thisSession("RequestMaxMinutes") = Config_DR.Item("fMAXRequestMinutes")
                End If

                If IsDBNull(Config_DR.Item("fMINRequestMinutes")) Then
                    thisSession("RequestMinMinutes") = 15
                Else
                    thisSession("RequestMinMinutes") = Config_DR.Item("fMINRequestMinutes")
                End If
                ' Copied raw, so the key may hold DBNull.
                thisSession("RightFooterIconAdjustment") = Config_DR.Item("fRightFooterIconAdjustment")

                If IsDBNull(Config_DR.Item("fShowRateControlType")) Then
                    thisSession("ShowRateControlType") = False
                Else
                    thisSession("ShowRateControlType") = Config_DR.Item("fShowRateControlType")
                End If

                If IsDBNull(Config_DR.Item("fTenantsCanInvoice")) Then
                    thisSession("TenantsCanInvoice") = False
                Else
                    thisSession("TenantsCanInvoice") = Config_DR.Item("fTenantsCanInvoice")
                End If

                If IsDBNull(Config_DR.Item("fTenantsCanEditUsers")) Then
                    thisSession("TenantsCanEditUsers") = False
                Else
                    thisSession("TenantsCanEditUsers") = Config_DR.Item("fTenantsCanEditUsers")
                End If

                If IsDBNull(Config_DR.Item("fUseNewInvoiceCalculator")) Then
                    thisSession("UseHalfHourInvoicingAlgorithm") = False ' Else set later in this segment
                Else
                    thisSession("UseHalfHourInvoicingAlgorithm") = Config_DR.Item("fUseNewInvoiceCalculator")
                End If

                If IsDBNull(Config_DR.Item("fShowLeftFooterImage")) Then
                    thisSession("ShowLeftFooterImage") = True
                Else
                    thisSession("ShowLeftFooterImage") = Config_DR.Item("fShowLeftFooterImage")
                End If

                If IsDBNull(Config_DR.Item("fShowRightFooterImage")) Then
                    thisSession("ShowRightFooterImage") = True
                Else
                    thisSession("ShowRightFooterImage") = Config_DR.Item("fShowRightFooterImage")
                End If

                If IsDBNull(Config_DR.Item("fShowInvoiceNumber")) Then
                    thisSession("ShowInvoiceNumber") = True
                Else
                    thisSession("ShowInvoiceNumber") = Config_DR.Item("fShowInvoiceNumber")
                End If

                ' Reads the same column as ShowRateControlType above, but a null gives True here
                ' and False there.
                If IsDBNull(Config_DR.Item("fShowRateControlType")) Then
                    thisSession("ShowControlType") = True
                Else
                    thisSession("ShowControlType") = Config_DR.Item("fShowRateControlType")
                End If

                If IsDBNull(Config_DR.Item("fShowInvoiceFooterSection")) Then
                    thisSession("ShowInvoiceFooterSection") = True
                Else
                    thisSession("ShowInvoiceFooterSection") = Config_DR.Item("fShowInvoiceFooterSection")
                End If

                If IsDBNull(Config_DR.Item("fInvoiceShowsZoneNumber")) Then
                    thisSession("ShowZoneNumbers") = True
                Else
                    thisSession("ShowZoneNumbers") = Config_DR.Item("fInvoiceShowsZoneNumber")
                End If

                If IsDBNull(Config_DR.Item("fInvoiceForMinRequestLength")) Then
                    thisSession("EnforceMinimumBilling") = False
                Else
                    thisSession("EnforceMinimumBilling") = Config_DR.Item("fInvoiceForMinRequestLength")
                End If
                If IsDBNull(Config_DR.Item("fInvoiceSummaryText")) Then
                    thisSession("InvoiceSummaryText") = "Afterhours Building Services"
                Else
                    thisSession("InvoiceSummaryText") = Config_DR.Item("fInvoiceSummaryText")
                End If

                If IsDBNull(Config_DR.Item("fShowMatterNumber")) Then
                    thisSession("ShowMatterNumber") = False
                Else
                    ' Converts the stored number to Boolean, so both -1 and 1 mean True.
                    thisSession("ShowMatterNumber") = Config_DR.Item("fShowMatterNumber") <> 0
                End If

                ' When a return address key exists, the full address is loaded through
                ' Utilities2.getManagementAddress and stored alongside the key. Otherwise the
                ' address key is empty and the address is Nothing.
                If IsDBNull(Config_DR.Item("ReturnAddressPK")) Then
                    thisSession("InvoiceReturnAddressPK") = ""
                    thisSession("InvoiceReturnAddress") = Nothing
                Else
                    thisSession("InvoiceReturnAddressPK") = Config_DR.Item("ReturnAddressPK")

                    Dim thisAddress As Utilities2.ManagementCompany_Address
                    Dim tempInvoicing As Utilities2
                    thisAddress = Nothing
                    tempInvoicing = New Utilities2

                    tempInvoicing.getManagementAddress(oDB_Connection, CStr(Config_DR.Item("ReturnAddressPK")), thisAddress)
                    thisSession("InvoiceReturnAddress") = thisAddress
                End If

                If IsDBNull(Config_DR.Item("fManagementPhone")) Then
                    thisSession("ManagementPhone") = ""
                Else
                    thisSession("ManagementPhone") = Config_DR.Item("fManagementPhone")
                End If

                If IsDBNull(Config_DR.Item("fManagementEmail")) Then
                    thisSession("ManagementEmail") = ""
                Else
                    thisSession("ManagementEmail") = Config_DR.Item("fManagementEmail")
                End If

                If IsDBNull(Config_DR.Item("fSiteFooterText")) Then
                    thisSession("SiteFooterText") = "Afterhours Services Web Interface"
                Else
                    thisSession("SiteFooterText") = Config_DR.Item("fSiteFooterText")
                End If

                ' Defaults of 750 width and 15 rows per page. Stored values replace them only when
                ' greater than zero.
                thisSession("InvoiceBaseWidth") = 750 'The default Widht
                thisSession("InvoiceRowsPerPage") = 15 'The default

                If Not IsDBNull(Config_DR.Item("InvoiceWidth")) Then
                    If Config_DR.Item("InvoiceWidth") > 0 Then
                        thisSession("InvoiceBaseWidth") = Config_DR.Item("InvoiceWidth")
                    End If
                End If

                If Not IsDBNull(Config_DR.Item("InvoiceRowsPerPage")) Then
                    If Config_DR.Item("InvoiceRowsPerPage") > 0 Then
                        thisSession("InvoiceRowsPerPage") = Config_DR.Item("InvoiceRowsPerPage")
                    End If
                End If

                ' True when either value differs from its default. For example, a width of 800
                ' with 15 rows gives True.
                thisSession("CustomInvoiceSizing") = Not ((thisSession("InvoiceBaseWidth") = 750) And (thisSession("InvoiceRowsPerPage") = 15))

                'Added 26 May 2008
                Try
                    If Not IsDBNull(Config_DR.Item("fUseNewInvoiceCalculator")) Then
                        thisSession("UseHalfHourInvoicingAlgorithm") = Config_DR.Item("fUseNewInvoiceCalculator")
                    End If
                Catch ex As System.Exception
                End Try


                Config_DR = Nothing
            Else
            End If
        Catch ex As System.Exception
            ' The exception's message and stack trace are stored only when the debug file exists.
            ' Otherwise a fixed message with code 1023 is stored.
            If System.IO.File.Exists("C:\ZoneDial\Debug_WEB.txt") Then
                thisSession("CurrentError") = ex.Message
                thisSession("StackTrace") = ex.StackTrace
            Else
                thisSession("CurrentError") = "Error processing page (#1023)"
                thisSession("StackTrace") = " "
            End If
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Finds which control caused the postback. Controls posting through __doPostBack name
    ''' themselves in __EVENTTARGET. Buttons and ImageButtons appear only as form keys, so the form
    ''' keys are scanned instead. Returns Nothing when neither search finds a control.
    ''' </summary>
    Public Function GetPostBackControl(ByRef curPage As System.Web.UI.Page) As Control
        Dim sControl As String
        Dim myControl As Control = Nothing

        sControl = curPage.Request.Params.Get("__EVENTTARGET")

        If Not (sControl Is Nothing) And Not (sControl = "") Then
            myControl = curPage.FindControl(sControl)
        Else
            For Each sControlName As String In curPage.Request.Form.AllKeys
                sControl = sControlName
                ' An ImageButton posts its name with ".x" and ".y" for the click position, so the
                ' suffix is removed before the lookup.
                If (sControl.EndsWith(".x") Or sControl.EndsWith(".y")) Then
                    sControl = sControl.Substring(0, sControl.Length - 2)
                End If

                ' Check whether it is an <asp:Button /> control
                Dim myTest As Control = curPage.FindControl(sControl)
                ' The first form key that resolves to a Button or ImageButton wins.
                If (TypeOf myTest Is Button Or TypeOf myTest Is ImageButton) Then
                    myControl = myTest
                    Exit For
                End If
            Next
        End If

        Return myControl
    End Function

    ''' <summary>
    ''' Adds a table name to the list unless it is already there, and returns the list. A duplicate
    ''' leaves the ByRef array untouched and returns Nothing.
    ''' </summary>
    Public Function addTempTabletoCleanupList(ByRef tempTableList() As String, ByVal newTable As String) As String()
        Dim iFoundRow As Integer
        Dim retList() As String = Nothing

        If tempTableList Is Nothing Then
            ReDim tempTableList(0)
            tempTableList(0) = newTable
            retList = tempTableList
        Else
            ' Array.IndexOf compares names exactly, including case.
            iFoundRow = Array.IndexOf(tempTableList, newTable)
            If iFoundRow = -1 Then
                ReDim Preserve tempTableList(tempTableList.Length)
                tempTableList(tempTableList.Length - 1) = newTable
                retList = tempTableList
            End If
        End If

        Return retList
    End Function

    ''' <summary>
    ''' Loads one zone by key into the ByRef outputs. Returns "5 (Lobby)" when bShowZoneNumber is
    ''' set, otherwise just "Lobby". When no row matches, the outputs stay at 0 or "" and the result
    ''' is "".
    ''' </summary>
    Public Function getZoneData(ByRef MyConnection As System.Data.OleDb.OleDbConnection, ByVal thisPK As String, ByRef thisZoneNumber As Long, ByRef thisZoneName As String, ByRef thisZonePK As String, ByVal bShowZoneNumber As Boolean) As String
        Dim sZoneNumberString As String
        Dim sSQL As String
        Dim tempDataAdapter As OleDb.OleDbDataAdapter
        Dim tempDataSet As New DataSet 'Note the Type
        Dim tempDataTable As DataTable
        Dim tempDataRow As DataRow
        Dim rowCount As Integer

        sZoneNumberString = ""
        thisZoneNumber = 0
        thisZoneName = ""
        thisZonePK = ""

        sSQL = "SELECT * FROM tbl_Zone WHERE fPK = ?"
        tempDataAdapter = New OleDb.OleDbDataAdapter(sSQL, MyConnection)
        tempDataAdapter.SelectCommand.Parameters.AddWithValue("?", If(thisPK, ""))
        tempDataSet = New DataSet
        tempDataAdapter.Fill(tempDataSet)

        tempDataTable = New DataTable
        tempDataTable = tempDataSet.Tables(0)
        rowCount = tempDataTable.Rows.Count

        If rowCount > 0 Then
            tempDataRow = tempDataTable.Rows(0)

            thisZoneNumber = CType(tempDataRow.Item("fZoneNumber"), Long)
            thisZoneName = CType(tempDataRow.Item("fName"), String)
            thisZonePK = CType(tempDataRow.Item("fPK"), String)
            If bShowZoneNumber Then
                sZoneNumberString = tempDataRow.Item("fZoneNumber") & " (" & tempDataRow.Item("fName") & ")"
            Else
                sZoneNumberString = CStr(tempDataRow.Item("fName"))
            End If
            tempDataRow = Nothing
        End If

        getZoneData = sZoneNumberString
    End Function

    ''' <summary>
    ''' Shifts an ImageButton horizontally by iUnits pixels. For example, a Left of "120px" with -20
    ''' becomes "100px".
    ''' </summary>
    Public Sub moveIButton(ByRef thisIbutton As System.Web.UI.WebControls.ImageButton, ByVal iUnits As Integer) 'Added,  19 Aug 2008
        Dim ibuttonPosition_Current As String
        Dim ibuttonPosition_New As String

        Try
            ibuttonPosition_Current = thisIbutton.Style.Item("Left")
            ' Removes the last two characters, which the code expects to be "px". A missing or
            ' differently formatted Left value throws, the exception is swallowed, and the button
            ' is left where it was.
            ibuttonPosition_Current = Left(ibuttonPosition_Current, ibuttonPosition_Current.Length - 2)
            Dim intPosition As Integer = CInt(ibuttonPosition_Current)

            intPosition = intPosition + iUnits
            ibuttonPosition_New = CStr(intPosition) & "px"
            thisIbutton.Style.Item("Left") = ibuttonPosition_New
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' The short date drops the time, so only a holiday row stored as that bare date matches. It
    ''' takes the invariant culture's month-first form, as Jet reads a #...# literal. Any match
    ''' returns True.
    ''' </summary>
    Public Function isHoliday(ByRef MyConnection As System.Data.OleDb.OleDbConnection, ByVal checkDate As Date) As Boolean
        Dim sSQL As String
        Dim tempDataAdapter As OleDb.OleDbDataAdapter
        Dim tempDataSet As New DataSet 'Note the Type
        Dim tempDataTable As DataTable
        Dim iRowCount As Integer
        Dim holidayFound As Boolean = False

        sSQL = "SELECT fPK FROM tbl_Holidays WHERE fHoliday = #" & checkDate.ToString("d", CultureInfo.InvariantCulture) & "#"
        tempDataAdapter = New OleDb.OleDbDataAdapter(sSQL, MyConnection)
        tempDataSet = New DataSet
        tempDataAdapter.Fill(tempDataSet)

        tempDataTable = New DataTable
        tempDataTable = tempDataSet.Tables(0)
        iRowCount = tempDataTable.Rows.Count

        ' The row count is used as a Boolean, so any nonzero count means a holiday.
        If iRowCount Then
            holidayFound = True
        End If

        Return holidayFound
    End Function

    ''' <summary>
    ''' Returns True when the tenant row has its supervisor flag set. A Nothing key returns False
    ''' without querying. The connection is opened if needed and left open.
    ''' </summary>
    Public Function TenantIsSupervisor(ByRef MyConnection As System.Data.OleDb.OleDbConnection, ByVal tenantPK As String) As Boolean
        Dim sSQL As String
        Dim tempDataAdapter As OleDb.OleDbDataAdapter
        Dim tempDataSet As New DataSet 'Note the Type
        Dim tempDataTable As DataTable
        Dim iRowCount As Integer
        Dim supervisorFound As Boolean = False

        If Not tenantPK Is Nothing Then
            ' Accepts both -1 (BOOL_DB_YES) and 1 as true, since either may be stored.
            sSQL = "SELECT fPK FROM tbl_Tenant WHERE fPK = ? AND (fSupervisorTenant = " & BOOL_DB_YES & " OR fSupervisorTenant = 1)"
            openConnection(MyConnection)

            tempDataAdapter = New OleDb.OleDbDataAdapter(sSQL, MyConnection)
            tempDataAdapter.SelectCommand.Parameters.AddWithValue("?", tenantPK)
            tempDataSet = New DataSet
            tempDataAdapter.Fill(tempDataSet)

            tempDataTable = New DataTable
            tempDataTable = tempDataSet.Tables(0)
            iRowCount = tempDataTable.Rows.Count

            If iRowCount Then
                supervisorFound = True
            End If
        End If

        Return supervisorFound
    End Function

    ''' <summary>
    ''' Strips dashes, spaces and parentheses, then rebuilds "(AAA) PPP-NNNN" from the right-hand
    ''' digits. For example, "555-123-4567" becomes "(555) 123-4567". "1234567" becomes "(   )
    ''' 123-4567" because the missing digits turn into spaces. Digits beyond the last ten are
    ''' dropped from the left, and Nothing gives an unfilled template.
    ''' </summary>
    Public Function getPhoneFormat(ByVal inputString As String) As String
        Dim sRebuilt As String = ""
        Dim sNoFormatting As String = ""

        If Not (inputString Is Nothing) Then
            sNoFormatting = inputString.Replace("-", "").Replace(" ", "").Replace("(", "").Replace(")", "")
        End If

        Dim ndx As Integer = sNoFormatting.Length - 1

        ' Walking from position 13 down to 0: positions 13 to 10 take four digits, 9 is "-", 8 to
        ' 6 take three digits, 5 is a space, 4 is ")", 3 to 1 take three digits, and 0 is "(". The
        ' result is always 14 characters.
        For i As Integer = 13 To 0 Step -1
            Select Case i
                Case Is > 9
                    If ndx >= 0 Then
                        sRebuilt = sNoFormatting.Chars(ndx) & sRebuilt
                        ndx -= 1
                    Else
                        sRebuilt = " " & sRebuilt
                    End If
                Case 9
                    sRebuilt = "-" & sRebuilt
                Case Is > 5
                    If ndx >= 0 Then
                        sRebuilt = sNoFormatting.Chars(ndx) & sRebuilt
                        ndx -= 1
                    Else
                        sRebuilt = " " & sRebuilt
                    End If
                Case 5
                    sRebuilt = " " & sRebuilt
                Case 4
                    sRebuilt = ")" & sRebuilt
                Case Is > 0
                    If ndx >= 0 Then
                        sRebuilt = sNoFormatting.Chars(ndx) & sRebuilt
                        ndx -= 1
                    Else
                        sRebuilt = " " & sRebuilt
                    End If
                Case 0
                    sRebuilt = "(" & sRebuilt
                    Exit For
            End Select
        Next

        Return sRebuilt
    End Function

    ''' <summary>
    ''' Describes the gap between two times in whole hours and minutes, ignoring which time comes
    ''' first. For example, 1:00 to 3:05 gives "2 hours, 5 minutes", and so does 3:05 to 1:00.
    ''' </summary>
    Public Function convertTimesToString(ByVal tStart As DateTime, ByVal tEnd As DateTime) As String
        Dim tsDuration As TimeSpan = tEnd.Subtract(tStart)
        Dim formattedDuration As String = ""

        Dim tsAbsDuration As TimeSpan = tsDuration.Duration

        ' TotalHours counts every hour, so 26 hours reads "26 hours", not days. Seconds are
        ' dropped, so a gap under one minute produces no text here.
        formattedDuration = String.Format("{0}{1}", (IIf(Int(tsAbsDuration.TotalHours) > 0, String.Format("{0:0} hour{1}, ", Int(tsAbsDuration.TotalHours), (IIf(Int(tsAbsDuration.TotalHours) = 1, String.Empty, "s"))), String.Empty)), (IIf(tsAbsDuration.Minutes > 0, String.Format("{0:0} minute{1}, ", tsAbsDuration.Minutes, (IIf(tsAbsDuration.Minutes = 1, String.Empty, "s"))), String.Empty)))

        ' Each part ends with ", ", so the last separator is trimmed. An empty result, such as a
        ' 30-second gap, becomes "0 seconds".
        If formattedDuration.EndsWith(", ") Then formattedDuration = formattedDuration.Substring(0, formattedDuration.Length - 2)
        If String.IsNullOrEmpty(formattedDuration) Then formattedDuration = "0 seconds"

        Return formattedDuration
    End Function
End Module
