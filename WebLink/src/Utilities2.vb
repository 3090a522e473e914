Imports ZoneDial_DB_layer
Imports System.Data.OleDb
Public Class Utilities2

    ''' <summary>
    ''' Blocks the calling thread for dwDelay milliseconds.
    ''' </summary>
    Declare Sub Sleep Lib "kernel32.dll" (ByVal dwDelay As Integer)

#Region "Object Declarations"
    ' =========================================================
    '  DEBUGGING FLAG USED FOR DROPPING DEBUG FILE OF EXCLUSIVELY
    '  TO AGGREGATE TENANT DATA
    ' =========================================================
    Public Const DEBUG_FILE_FLAG = "C:\ZoneDial\Debug_WEB.txt"

    Const NO_SEGMENT As Integer = -1
    Const SKIP_TEXT_FILE As Boolean = False
    Const WRITE_TO_TEXT_FILE As Boolean = True
    Const CURTAILMENT As Integer = 2

    Const MINUTES_PER_HOUR As Integer = 60

    Dim iTable As Integer = 1
    Dim myDBm As New DatabaseManager

    Dim startHourOffset As Integer
    Dim sSQL As String

    Const FAILED_OPC_TRANSACTION_FLAG = "#1/1/1999#"
    Const DEFAULT_COUNTRY = "USA"

    Public PropertyManagerAddressPK As String = ""
    Public PropertyManagerAddress As New Tenant_Address
    Public managementCompanyName As String 'NOT BEING POPULATED
    Public CompanyAddress As New ManagementCompany_Address

    Public Structure ManagementCompany_Address
        Dim Street As String
        Dim Street2 As String
        Dim Street3 As String
        Dim City As String
        Dim State As String
        Dim Zip As String
        Dim CountryCode3 As String
        Dim lineCount As Integer
    End Structure
    Public Structure Tenant_Address
        Dim Street As String
        Dim CityStateZip As String
        Dim Country As String
    End Structure
#End Region

    Public Function formatSignificantDigits(ByVal thisValue As Double, ByVal numSigFigs As Integer) As String
        ' Math.Round counts decimal places, not significant figures, and rounds midpoints to even
        ' by default: 0.125 with 2 gives "0.12". A count outside 0 to 15 throws
        ' ArgumentOutOfRangeException. The Double result is converted to String implicitly.
        Return Math.Round(thisValue, numSigFigs)
    End Function

    Public Sub getTenantAddress(ByRef thisConn As OleDb.OleDbConnection, ByVal AddressPK As String, ByRef thisTenantAddress As Tenant_Address)
        Dim fCity As String
        Dim fStreet As String
        Dim sSQL As String = "SELECT * FROM tbl_Address WHERE tbl_Address.fpK = ?"
        Dim myAdapter As New OleDb.OleDbDataAdapter(sSQL, thisConn)
        myAdapter.SelectCommand.Parameters.AddWithValue("@fpK", If(AddressPK, ""))
        Dim myDataSet As New DataSet
        myAdapter.Fill(myDataSet)
        Dim dt As New DataTable
        dt = myDataSet.Tables(0)
        ' Placeholders are set first so a missing address row still returns displayable text.
        thisTenantAddress.Street = "Unknown"
        thisTenantAddress.CityStateZip = "Unknown"
        thisTenantAddress.Country = "Unknown"
        If dt.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim sState As String = ""
        Dim sZip As String = ""
        With dt.Rows(0)
            fStreet = .Item("fStreet")
            If Not IsDBNull(.Item("fStreet2")) Then
                If Trim(.Item("fStreet2")) <> "" Then
                    fStreet += ", " & .Item("fStreet2")
                End If
            End If
            If IsDBNull(.Item("fCity")) Then
                fCity = "Unknown city"
            Else
                fCity = .Item("fCity")
            End If
            If IsDBNull(.Item("rState_Province")) Then
                ' Without a state key, the second lookup is skipped, so the country stays "Unknown
                ' Country".
                fCity += ", Unknown State"
                thisTenantAddress.Country = "Unknown Country"
            Else
                sState = .Item("rState_Province")
            End If
            If IsDBNull(.Item("fZip_PostalCode")) Then
                ' The two leading spaces separate the zip from the state code appended before it.
                ' "xxxxx" stands in when no postal code is stored.
                sZip = "  xxxxx"
            Else
                sZip = "  " & .Item("fZip_PostalCode")
            End If
            If Not IsDBNull(.Item("fZipMinor")) Then
                If Trim(.Item("fZipMinor")) <> "" Then
                    sZip &= "-" & .Item("fZipMinor")
                End If
            End If
        End With
        If sState <> "" Then
            sSQL = "SELECT fStateCode2, fCountryName FROM tbl_State_Province_Country WHERE fpK = ?"
            myAdapter = New OleDb.OleDbDataAdapter(sSQL, thisConn)
            myAdapter.SelectCommand.Parameters.AddWithValue("@fpK", sState)
            myDataSet = New DataSet
            myAdapter.Fill(myDataSet)
            dt = New DataTable
            dt = myDataSet.Tables(0)
            ' When the state key matches no row, the state code is omitted and the country stays
            ' "Unknown".
            If dt.Rows.Count > 0 Then
                With dt.Rows(0)
                    fCity &= ", " & .Item("fStateCode2")
                    If IsDBNull(.Item("fCountryName")) Then
                        thisTenantAddress.Country = DEFAULT_COUNTRY
                    Else
                        thisTenantAddress.Country = .Item("fCountryName")
                    End If
                End With
            End If
        End If
        ' The zip is appended last so the line reads city, state, zip, e.g. "Springfield, IL
        ' 62701-1234".
        fCity &= sZip
        thisTenantAddress.CityStateZip = fCity
        thisTenantAddress.Street = fStreet
    End Sub

    Public Sub getManagementAddress(ByRef thisConn As OleDb.OleDbConnection, ByVal AddressPK As String, ByRef thisAddress As ManagementCompany_Address)
        Dim sSQL As String = "SELECT * FROM tbl_Address WHERE tbl_Address.fpK = ?"
        Dim myAdapter As New OleDb.OleDbDataAdapter(sSQL, thisConn)
        myAdapter.SelectCommand.Parameters.AddWithValue("@fpK", If(AddressPK, ""))
        Dim myDataSet As New DataSet
        myAdapter.Fill(myDataSet)
        Dim dt As New DataTable
        dt = myDataSet.Tables(0)
        ' The structure is passed ByRef, so these fields are cleared to keep values from an
        ' earlier call out of the result.
        thisAddress.Street = ""
        thisAddress.Street2 = ""
        thisAddress.City = ""
        thisAddress.State = ""
        thisAddress.Zip = ""
        thisAddress.CountryCode3 = ""
        If dt.Rows.Count = 0 Then
            Exit Sub
        End If
        Dim sState As String = ""
        Dim sZip As String = ""
        With dt.Rows(0)
            thisAddress.Street = .Item("fStreet")
            If Not IsDBNull(.Item("fStreet2")) Then
                If Trim(.Item("fStreet2")) <> "" Then
                    thisAddress.Street2 = .Item("fStreet2")
                End If
            End If
            If IsDBNull(.Item("fCity")) Then
                thisAddress.City = "Unknown city"
            Else
                thisAddress.City = .Item("fCity")
            End If
            If IsDBNull(.Item("rState_Province")) Then
                thisAddress.State = ""
            Else
                sState = .Item("rState_Province")
            End If
            If IsDBNull(.Item("fZip_PostalCode")) Then
                thisAddress.Zip = ""
            Else
                thisAddress.Zip = .Item("fZip_PostalCode")
            End If
            If Not IsDBNull(.Item("fZipMinor")) Then
                If Trim(.Item("fZipMinor")) <> "" Then
                    thisAddress.Zip &= "-" & .Item("fZipMinor")
                End If
            End If
        End With

        If sState <> "" Then
            sSQL = "SELECT fStateCode2, fCountryName, fCountryCode3 FROM tbl_State_Province_Country WHERE fpK = ?"
            myAdapter = New OleDb.OleDbDataAdapter(sSQL, thisConn)
            myAdapter.SelectCommand.Parameters.AddWithValue("@fpK", sState)
            myDataSet = New DataSet
            myAdapter.Fill(myDataSet)
            dt = New DataTable
            dt = myDataSet.Tables(0)
            If dt.Rows.Count > 0 Then
                With dt.Rows(0)
                    thisAddress.State = .Item("fStateCode2")
                    thisAddress.CountryCode3 = .Item("fCountryCode3")
                End With
            End If
        End If

    End Sub

    Private Function getTimeSpan(ByVal fStartTime As DateTime, ByVal fEndTime As DateTime, ByVal fStartDate As DateTime, ByVal fEndDate As DateTime) As Double
        Dim db1 As Double = 0
        ' The date comes from the date argument and the hour and minute from the time argument.
        ' Seconds are dropped.
        Dim t1 As New DateTime(fStartDate.Year, fStartDate.Month, fStartDate.Day, fStartTime.Hour, fStartTime.Minute, 0)
        Dim t2 As New DateTime(fEndDate.Year, fEndDate.Month, fEndDate.Day, fEndTime.Hour, fEndTime.Minute, 0)

        ' ToOADate counts days, so the difference times 24 gives hours. Example: 22:00 on one day
        ' to 01:30 the next gives 3.5. An end before the start gives a negative value.
        db1 = (t2.ToOADate() - t1.ToOADate()) * 24
        getTimeSpan = Math.Round(db1, 2)
    End Function

    Private Function getDiffAsPositiveFractionalHours(ByVal dtTime1 As DateTime, ByVal dtTime2 As DateTime) As Double
        ' The / operator divides as Double, so 5400 seconds gives 1.5 hours. The order of the two
        ' times does not matter.
        getDiffAsPositiveFractionalHours = Math.Abs(DateDiff(DateInterval.Second, dtTime1, dtTime2) / 3600)
    End Function

    Public Function getDBValue_Integer(ByVal thisValue As Object) As Integer
        ' DBNull maps to 0. Other values go through implicit conversion, which throws for values
        ' that cannot convert to Integer.
        If IsDBNull(thisValue) Then
            getDBValue_Integer = 0
        Else
            getDBValue_Integer = thisValue
        End If
    End Function

    Private Function DropTable(ByVal sTableName As String, ByVal tempFileName As String) As Boolean
        Dim OLEconn As New OleDb.OleDbConnection
        Dim myOLEconn As New OleDb.OleDbConnection
        Try
            DropTable = False

            myOLEconn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & tempFileName & ";Jet OLEDB:Engine Type=5;"

            myOLEconn.Open()

            ' Any failure, including a table that does not exist, is swallowed and leaves the
            ' result False.
            Dim dropcmd As New OleDb.OleDbCommand("DROP TABLE " & sTableName)
            dropcmd.Connection = myOLEconn
            dropcmd.ExecuteNonQuery()
            dropcmd.Connection.Close()
            DropTable = True

        Catch ex As Exception
        Finally
            myOLEconn.Close()
        End Try

    End Function

    Public Function getStartTimeDateRange(ByVal thisRequestedStartTime As DateTime, ByVal thisRequestedStartDate As DateTime, ByVal thisReqEndDateTime As DateTime) As String
        Dim startTimeString As String
        Dim startTimeString1 As String = ""
        Dim requestedStartWholeDateTime As DateTime

        startTimeString = ""
        requestedStartWholeDateTime = New DateTime(thisRequestedStartDate.Year, thisRequestedStartDate.Month, thisRequestedStartDate.Day, thisRequestedStartTime.Hour, thisRequestedStartTime.Minute, 0)
        ' The two-date form is used when the span exceeds 1440 minutes or the day-of-month numbers
        ' differ. Example: "Mon 3/4 10:00p to Tue 3/5 2:00a".
        If DateDiff(DateInterval.Minute, requestedStartWholeDateTime, thisReqEndDateTime) > 1440 Or thisRequestedStartDate.Day <> thisReqEndDateTime.Day Then  'more than a day
            startTimeString1 = Format(requestedStartWholeDateTime, "ddd M/d h:mm t")
            ' Under a culture with AM and PM, "t" yields one designator letter. The last two
            ' characters, a space and that letter, are replaced by the letter in lower case, so
            ' "10:00 P" becomes "10:00p".
            startTimeString1 = startTimeString1.Substring(0, startTimeString1.Length - 2) & startTimeString1.Substring(startTimeString1.Length - 1).ToLower
            Dim startTimeString2 As String = Format(thisReqEndDateTime, "ddd M/d h:mm t")
            startTimeString2 = " to " & startTimeString2.Substring(0, startTimeString2.Length - 2) & startTimeString2.Substring(startTimeString2.Length - 1).ToLower
            startTimeString = startTimeString1 & startTimeString2
        Else
            startTimeString1 = Format(thisRequestedStartTime, "h:mm t")
            startTimeString1 = startTimeString1.Replace(" ", "")
            Dim startTimeString2 As String = Format(thisReqEndDateTime, "h:mm t")
            startTimeString2 = "-" & startTimeString2.Replace(" ", "").ToLower
            ' Single-day example: "Mon 3/4 9:00a-5:00p". The date shown comes from
            ' thisRequestedStartDate, not from the end value.
            startTimeString = Format(thisRequestedStartDate, "ddd M/d") & " " & startTimeString1.ToLower & startTimeString2
        End If
        getStartTimeDateRange = startTimeString
    End Function

    Public Function getActualStartTime(ByVal OR_requestedStartTime As DateTime, ByVal OR_requestedStartDate As DateTime) As String
        getActualStartTime = ""
        Dim startTimeString1 As String
        startTimeString1 = Format(OR_requestedStartTime, "h:mm t")
        startTimeString1 = startTimeString1.Replace(" ", "")
        getActualStartTime = startTimeString1.ToLower
    End Function

    Public Function getORDuration(ByVal reqHours As Integer, ByVal reqMins As Integer) As String
        getORDuration = ""
        If reqHours > 0 Then
            If reqMins > 0 Then
                ' Minutes are padded to two digits and the unit stays plural: 1 and 30 give "1:30
                ' hours", and 2 and 5 give "2:05 hours". Zero or negative values in both return
                ' "".
                getORDuration = reqHours & ":" & Format(reqMins, "00") & " hours"
            Else
                If reqHours > 1 Then
                    getORDuration = reqHours & " hours"
                Else
                    getORDuration = reqHours & " hour"
                End If
            End If
        Else
            If reqMins > 0 Then
                If reqMins > 1 Then
                    getORDuration = reqMins & " mins"
                Else
                    getORDuration = reqMins & " min"
                End If
            End If
        End If
    End Function

    '==========================================================================
    ' Compare ScheduleFile date/time to requested date/time to determine if 
    ' the OPC applied the requested time.  The executed time should be within
    ' five minutes of the requested time.  
    '
    '   ***************************************
    '   Changes made to handle DLL not firing at exactly the requested time    
    '   ***************************************
    ' We will compare the execute time range to the requested time range.
    ' Case 1/ Execute time is less than or equal to the requested time and on the requested or prior date:
    '           assume only a delay (this should never happen)
    ' Case 2/ Execute time less than requested time and PRIOR date:
    '           assume wrap
    ' Case 3/ Execute time is greater than the requested time and LATER date
    '           assume late, but OK
    ' Case 4/ Execute time is greater than the requested time and EARLIER date:
    '           assume wrap late, but OK
    ' Execute time is greater than requested time:
    '           assume late, make sure we assign the rounded time when recording the confirm 
    '
    '               Chronologically in a day:
    '   R               .   E  .   .           ERROR
    '   E               .   R  .   .           OK (LATE)
    '   E..  .  .  R            PRIOR DATE 
    '   E.... R                 PRIOR DATE
    '           .  .  R     E.  LATER DATE 
    '           .  .  R    E.   LATER DATE 
    ' Designate the end of a day as the start of the next day.
    ' Subtract the requested time (or range start) from the end of day time.
    ' Add the execute time to the subtracted value.
    ' Repeat above process for requested time range and execute time range.
    ' Then compare the range start value to the range end value.
    ' 
    ' Added test to cover this case:
    '   R           .   E        . . R/LATER 
    '==========================================================================
    Public Function wasLateStart(ByVal executeDate As DateTime, ByVal executeTime As DateTime, ByVal reqDate As DateTime, ByRef reqTime As DateTime, ByRef bUseAdjustedTime As Boolean, ByVal dtConfirmDate As DateTime, ByVal dtConfirmTime As DateTime, ByVal IgnoreConfirmTime As Boolean) As Boolean

        wasLateStart = False
        ' The ByRef flag is reset here so a caller's earlier value never carries into this result.
        bUseAdjustedTime = False

        ' changed from "LESS THAN OR EQUAL TO" to "LESS THAN"
        If executeTime < reqTime Then 'An execute time on the requested date is never late (this should never happen because the DLL is not supposed to fire early
            Exit Function
        End If

        Dim MinsPastQrtr As Integer = reqTime.Minute Mod 5
        Dim execMinsPastQrtr As Integer = (executeTime.Minute) Mod 5
        ' Offsets are minutes past the last five-minute mark, not a quarter hour. Example:
        ' requested 10:02 and executed 10:08 give 3 - 2 + 1 = 2, so the window ends at 10:04.
        ' Requested 10:04 and executed 10:05 give a diff of -3.
        Dim diff As Integer = execMinsPastQrtr - MinsPastQrtr + 1
        Dim adjReqTime As DateTime = DateAdd(DateInterval.Minute, diff, reqTime)

        ' Past the adjusted window, an execute date on or after the requested date counts as late.
        ' An earlier date is taken as a wrap from the prior day.
        If executeTime > adjReqTime Then
            'determine whether execute time is a prior date, same date, or later date 
            Select Case executeDate
                Case Is >= reqDate  'later
                    wasLateStart = True
                Case Is < reqDate
                    wasLateStart = False
            End Select

        Else
            ' Inside the window, the run is late only when it fell on a later date.
            If executeDate > reqDate Then
                wasLateStart = True
            Else
                wasLateStart = False
            End If
        End If
        ' An execution within 70 seconds after a confirm on the same date is taken as that
        ' confirmed run. reqTime is passed ByRef and becomes the execute time, so the caller
        ' records it.
        If wasLateStart And dtConfirmDate = executeDate And executeTime < DateAdd(DateInterval.Second, 70, dtConfirmTime) Then 'avoid equal injections on the same day
            ' With IgnoreConfirmTime set, the start stays late, but reqTime is still replaced.
            If IgnoreConfirmTime = False Then ' this allows 'LAST_PLAN_EVENT' to be reset even if the time falls within the confirm time
                wasLateStart = False
            End If
            reqTime = executeTime
            bUseAdjustedTime = True
        Else
            ' A run that is not late is snapped to the execute minute within its five-minute
            ' block. Example: requested 10:00 and executed 10:04 give diff 5, so reqTime becomes
            ' 10:04.
            If Not wasLateStart And diff > 1 Then
                reqTime = DateAdd(DateInterval.Minute, diff - 1, reqTime)
                bUseAdjustedTime = True
            End If
        End If
    End Function

    Public Function makeAddressLines(ByVal strAddress As String) As String
        makeAddressLines = strAddress
        Dim iPos As Integer = strAddress.IndexOf(",")
        If iPos > -1 Then
            ' Only the first comma splits the text. Mid is 1-based, so iPos + 2 skips the comma,
            ' and LTrim the space after it. "12 Main St, Suite 4" becomes "12 Main St<br>Suite 4".
            makeAddressLines = Left(strAddress, iPos) & "<br>" & LTrim(Mid(strAddress, iPos + 2))
        End If
    End Function

#Region "Object Declarations - ScheduleData"
    Dim NumSchedules As Integer = 0 ' the number of active schedules read (MAX = 2)
    Private Structure ScheduleData
        Dim ScheduleHours() As Boolean ' one element for every hour
        Dim SchedulePK As String
    End Structure
    ''' <summary>
    ''' The bound 1 gives two elements, indexes 0 and 1.
    ''' </summary>
    Dim Schedules(1) As ScheduleData ' allocate space for two schedules

    Dim TenantPK_list As String ' used to construct SQL query.

#End Region


    Public ROWS_PER_PAGE As Integer = 15
#Region "Object Declarations - Transactions"
    Const PRESCHEDULED_OVERRIDE As Integer = 0
    Const IMMEDIATE_OVERRIDE As Integer = 1
    Const CURTAILED_OVERRIDE As Integer = 2

    Public Const DEBUG_MODE_FIRE_EVENT As Boolean = False
    Public Const DEBUG_MODE_KEY_MILESTONES As Boolean = False
    Public Const DEBUG_MODE_CURTAILMENT As Boolean = False
    Public Const DEBUG_MODE_LINE_DETAIL As Boolean = False
    Public Const DEBUG_MODE_RETRYLIST As Boolean = True
    Public Const DEBUG_MODE_OPC As Boolean = False
    Public Const DEBUG_MODE_TIMER_FIRE As Boolean = False
    Public Const DEBUG_MODE_DB As Boolean = False


#End Region

End Class
