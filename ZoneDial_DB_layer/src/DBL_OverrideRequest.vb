' Reads one override request by key, joined with its zone, and copies it into a caller-supplied
' RequestInfo whose RequestState is derived from three flag columns. Each getRequest call opens
' its own connection through DatabaseManager into the shared myConn field, fills a DataSet, maps
' the first row, and closes the connection in Finally. Errors are swallowed and reported only as a
' False result.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Public Class DBL_OverrideRequest

    ''' <summary>
    ''' One request as getRequest fills it: iHours comes from fTimeDuration, iMinutes from
    ''' fDurationMinutes, and RequestState holds one of the four codes below.
    ''' </summary>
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

    Dim myDBm As DatabaseManager = New DatabaseManager
    Dim myConn As OleDbConnection


    ''' <summary>
    ''' Codes that getRequest writes into RequestInfo.RequestState.
    ''' </summary>
    Public REQUEST_CANCELED As Short = -1
    Public REQUEST_PENDING As Short = 0
    Public REQUEST_EXECUTED As Short = 1
    Public REQUEST_CURTAILED As Short = 2

    Public Function getRequest(ByVal fPK As String, ByRef thisRequest As DBL_OverrideRequest.RequestInfo) As Boolean
        Dim bSuccess As Boolean

        Try
            bSuccess = False

            'Get General Info
            Dim sQuery As String = "SELECT fExecuted, fCurtailed, fCancelled, " & _
                "fStartTime, fStartDate, fEndTime, fEndDate, " & _
                " TZ.fPK as ZonePK, TZ.fName, fZoneNumber, fTimeDuration, fDurationMinutes " & _
                " FROM tbl_Executed_Overrides TEO INNER JOIN tbl_Zone TZ ON TEO.rZone = TZ.fPK " & _
                " WHERE TEO.fPK = ?"

            myConn = New OleDbConnection
            myDBm.openConnection(myConn)

            Dim da As New OleDbDataAdapter(sQuery, myConn)
            ' A Nothing key is sent as DBNull, which matches no row, so the call returns False.
            da.SelectCommand.Parameters.AddWithValue("?", If(fPK, CObj(DBNull.Value)))
            Dim ds As New DataSet
            da.Fill(ds)

            Dim dt As New DataTable
            dt = ds.Tables(0)

            If dt.Rows.Count > 0 Then
                With dt.Rows(0)
                    thisRequest.fPK = fPK
                    thisRequest.StartDate = .Item("fStartDate")
                    thisRequest.StartTime = .Item("fStartTime")
                    thisRequest.ZoneName = .Item("fName")
                    thisRequest.ZonePK = .Item("ZonePK")
                    thisRequest.ZoneNum = .Item("fZoneNumber")
                    thisRequest.iMinutes = .Item("fDurationMinutes")
                    thisRequest.iHours = .Item("fTimeDuration")
                    thisRequest.EndDate = .Item("fEndDate")
                    thisRequest.EndTime = .Item("fEndTime")

                    Dim bCancelled As Boolean = False
                    Dim bExecuted As Boolean = False
                    Dim bCurtailed As Boolean = False

                    ' A NULL flag column counts as False.
                    If Not IsDBNull(.Item("fCancelled")) Then bCancelled = .Item("fCancelled")
                    If Not IsDBNull(.Item("fExecuted")) Then bExecuted = .Item("fExecuted")
                    If Not IsDBNull(.Item("fCurtailed")) Then bCurtailed = .Item("fCurtailed")

                    ' Cancelled wins over everything, and curtailed counts only when executed. For
                    ' example, with fCancelled NULL, fExecuted True and fCurtailed True, the state
                    ' is 2; with fCancelled True, the state is -1 whatever the others hold.
                    If bCancelled = True Then
                        thisRequest.RequestState = REQUEST_CANCELED
                    ElseIf bExecuted = True Then
                        If bCurtailed = True Then
                            thisRequest.RequestState = REQUEST_CURTAILED
                        Else
                            thisRequest.RequestState = REQUEST_EXECUTED
                        End If
                    Else
                        thisRequest.RequestState = REQUEST_PENDING
                    End If
                End With
                bSuccess = True
            End If

        Catch ex As Exception
        Finally
            ' Close errors are ignored so that bSuccess still reaches the caller.
            Try
                myConn.Close()
                myConn.Dispose()
            Catch em As Exception
            End Try
        End Try

        ' The result is False when no row matches or any exception occurs, for example a NULL date
        ' that cannot be cast to DateTime. In that case thisRequest may already be partly filled.
        Return bSuccess
    End Function

End Class
