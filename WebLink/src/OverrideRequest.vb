' Loads one override record by key, joined to its zone and billing rate, into a RequestInfo and
' works out its state from three flag columns. Each call opens and closes its own connection, held
' in an instance field.
Imports System.Data.OleDb


Public Class OverrideRequest


    Dim myDBm As New DatabaseManager
    Dim myConn As OleDbConnection

    'Request values
    Public Const REQUEST_CANCELED As Short = -1
    Public Const REQUEST_PENDING As Short = 0
    Public Const REQUEST_EXECUTED As Short = 1
    Public Const REQUEST_CURTAILED As Short = 2

    Public Structure RequestInfo
        Dim RequestState As Integer
        Dim StartDate As DateTime
        Dim StartTime As DateTime
        Dim ZoneNum As String
        Dim ZoneName As String
        Dim ZonePK As String
        Dim iHours As Short
        Dim iMinutes As Short
        Dim fPK As String
        Dim EndDate As DateTime
        Dim EndTime As DateTime
    End Structure


    ''' <summary>
    ''' Returns True only when a row matched and every column converted. No match or any exception
    ''' gives False. Fields set before an exception stay in thisRequest.
    ''' </summary>
    Public Function getRequest(ByVal fPK As String, ByRef thisRequest As RequestInfo) As Boolean

        Try
            ' Makes the final Return give False on the no-match and exception paths.
            getRequest = False
            Dim sSQL = "SELECT fExecuted, fCurtailed, fCancelled, fStartTime, fStartDate, fEndTime, fEndDate, " & _
                            " TZ.fPK as ZonePK, TZ.fName AS ZoneName, fZoneNumber, fTimeDuration, fDurationMinutes, fRate " & _
                            " FROM (tbl_Executed_Overrides AS TEO INNER JOIN tbl_Zone AS TZ ON TEO.rZone = TZ.fPK) " & _
                            "  INNER JOIN tbl_BillingRate AS BR ON TZ.rRate = BR.fPK " & _
                            " WHERE TEO.fPK = ?"

            myConn = New OleDbConnection
            myDBm.openConnection(myConn)

            Dim da As New System.Data.OleDb.OleDbDataAdapter(sSQL, myConn)
            da.SelectCommand.Parameters.AddWithValue("@fPK", fPK)
            Dim ds As New DataSet

            da.Fill(ds)

            Dim dt As DataTable
            dt = New DataTable
            dt = ds.Tables(0)

            If dt.Rows.Count > 0 Then
                Dim row As DataRow
                row = dt.Rows(0)
                thisRequest.fPK = fPK
                ' CDate and CShort throw on DBNull, so a null date or duration sends the call to
                ' the catch and it returns False.
                thisRequest.StartDate = CDate(row.Item("fStartDate"))

                thisRequest.StartTime = CDate(row.Item("fStartTime"))

                thisRequest.ZoneName = CStr(row.Item("ZoneName"))
                thisRequest.ZonePK = CStr(row.Item("ZonePK"))
                thisRequest.ZoneNum = CStr(row.Item("fZoneNumber"))
                thisRequest.iMinutes = CShort(row.Item("fDurationMinutes"))
                ' fTimeDuration supplies the hours and fDurationMinutes the minutes.
                thisRequest.iHours = CShort(row.Item("fTimeDuration"))
                thisRequest.EndDate = CDate(row.Item("fEndDate"))
                thisRequest.EndTime = CDate(row.Item("fEndTime"))

                Dim fCancelled As Boolean = False
                Dim fExecuted As Boolean = False
                Dim fCurtailed As Boolean = False

                ' A null flag counts as False.
                If IsDBNull(row.Item("fCancelled")) Then
                Else
                    fCancelled = CBool(row.Item("fCancelled"))
                End If

                If IsDBNull(row.Item("fExecuted")) Then
                Else
                    fExecuted = CBool(row.Item("fExecuted"))
                End If

                If IsDBNull(row.Item("fCurtailed")) Then
                Else
                    fCurtailed = CBool(row.Item("fCurtailed"))
                End If

                ' Cancelled wins over every other flag. Otherwise an executed request is curtailed
                ' or executed by fCurtailed, and one not executed is pending whatever fCurtailed
                ' holds.
                If fCancelled Then
                    thisRequest.RequestState = REQUEST_CANCELED
                Else
                    If fExecuted Then
                        If fCurtailed Then
                            thisRequest.RequestState = REQUEST_CURTAILED
                        Else
                            thisRequest.RequestState = REQUEST_EXECUTED
                        End If
                    Else

                        thisRequest.RequestState = REQUEST_PENDING
                    End If

                End If

                row = Nothing

                Return True
            End If
        Catch ex As Exception


        Finally

            ' Errors from closing are swallowed so they cannot replace the result.
            Try
                myConn.Close()
                myConn.Dispose()
            Catch ex As Exception

            End Try
        End Try

        Return getRequest
    End Function


End Class
