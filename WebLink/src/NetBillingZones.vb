' Keeps an in-memory list of net-billing zone links, stored as strings, in step with the
' rel_Zone_NetBilling table. Initialize rebuilds the list from the database through Add, with no
' writes back. Add and Delete change the list and, by default, the table too. Find, getItem and
' Count read the list and treat Nothing as an empty list. The list belongs to the caller and is
' passed ByRef, while CurrentError and StackTrace are shared by every caller.
Imports System
Imports System.Data.OleDb

Public Class NetBillingZones

    ''' <summary>
    ''' Holds the last failure from Initialize or Add. It is the real exception text only when the
    ''' debug marker file exists, otherwise a fixed message with a code.
    ''' </summary>
    Public Shared CurrentError As String
    Public Shared StackTrace As String
    Private Const NOT_FOUND As Short = -1
    ''' <summary>
    ''' The fewest pipe-separated fields Add accepts in a link string.
    ''' </summary>
    Public Const NUM_FIELDS As Short = 4

    ''' <summary>
    ''' Replaces LinkedZonesList with one entry per linked pair, in combined-zone number order, and
    ''' leaves it Nothing when no pairs exist. Returns False on any database error.
    ''' </summary>
    Public Shared Function Initialize(ByRef LinkedZonesList() As String) As Boolean
        Dim myConn As New OleDbConnection

        Try
            Dim sSQL As String

            Utilities.openConnection(myConn)

            sSQL = "SELECT t1.fZoneNumber as Zone1, t1.fPK as PK1, t2.fZoneNumber as Zone2, t2.fPK as PK2, " & _
                   " TBR1.fRate AS Rate1, TBR2.fRate as Rate2, T1.fName as zone1name, T2.fname as zone2name " & _
                   " FROM (((tbl_Zone AS T1 INNER JOIN rel_Zone_NetBilling ZNB ON T1.fPK = ZNB.rCombinedZone) " & _
                   " INNER JOIN TBL_Zone as T2 ON ZNB.rLightsOnlyZone = t2.fpk) " & _
                   " INNER JOIN tbl_BillingRate as TBR1 ON T1.rRate = TBR1.fpk) " & _
                   " INNER JOIN tbl_BillingRate as TBR2 ON T2.rRate = TBR2.fpk  " & _
                   " ORDER BY T1.fZoneNumber"

            Dim da As New System.Data.OleDb.OleDbDataAdapter(sSQL, myConn)
            Dim ds As New DataSet
            da.Fill(ds)

            Dim dt As DataTable
            dt = New DataTable
            dt = ds.Tables(0)

            LinkedZonesList = Nothing

            If dt.Rows.Count > 0 Then
                For i As Integer = 0 To dt.Rows.Count - 1
                    Dim row As DataRow
                    Dim thisLink As String
                    row = dt.Rows(i)
                    ' Field 0 is the lights-only zone key and field 2 is the combined zone key,
                    ' the positions Add and Delete use. For example, PK2=7, Zone2=12 "Porch",
                    ' PK1=3, Zone1=5 "Yard" gives "7|#12 Porch|3|#5 Yard".
                    thisLink = row.Item("PK2") & "|" & "#" & row.Item("Zone2") & " " & row.Item("zone2name") & "|" & row.Item("PK1") & "|" & "#" & row.Item("Zone1") & " " & row.Item("zone1name")
                    ' False stops Add from writing back rows that were just read.
                    Add(LinkedZonesList, thisLink, False)
                    row = Nothing
                Next
            End If

            Return True

        Catch ex As Exception
            If System.IO.File.Exists("C:\ZoneDial\Debug_WEB.txt") Then
                CurrentError = ex.Message
                StackTrace = ex.StackTrace

            Else
                CurrentError = "Error processing request (#3311)"
                StackTrace = " "
            End If

            Return False

        Finally
            myConn.Close()
            myConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the first entry equal to searchLink by exact, case-sensitive string
    ''' compare, or -1 when there is no match or the list is Nothing.
    ''' </summary>
    Public Shared Function Find(ByRef LinkedZonesList() As String, ByVal searchLink As String) As Integer
        Find = NOT_FOUND
        If LinkedZonesList IsNot Nothing Then
            For indx As Integer = 0 To LinkedZonesList.Length - 1
                If LinkedZonesList(indx) = searchLink Then
                    Find = indx
                    Exit Function
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns "" instead of throwing when the list is Nothing or the index is outside 0 to
    ''' Length-1.
    ''' </summary>
    Public Shared Function getItem(ByVal LinkedZonesList() As String, ByVal index As Integer) As String
        getItem = ""
        If LinkedZonesList IsNot Nothing Then
            If index > NOT_FOUND And index < LinkedZonesList.Length Then
                getItem = LinkedZonesList(index)
            Else
            End If
        Else
        End If
    End Function
    Public Shared Function Count(ByVal LinkedZonesList() As String) As Integer
        If LinkedZonesList Is Nothing Then
            Return 0
        Else
            Return LinkedZonesList.Length
        End If
    End Function

    ''' <summary>
    ''' Returns the new entry's index, or -1 on failure. A string with fewer than 4 fields is
    ''' refused before the list is touched.
    ''' </summary>
    Public Shared Function Add(ByRef LinkedZonesList() As String, ByVal thisLink As String, Optional ByVal insertToDB As Boolean = True) As Integer
        Dim linkFields() As String
        Dim indx As Integer = NOT_FOUND
        Dim sSelectSQL As String = ""
        ' A connection of this call's own: one shared by concurrent requests would be closed under them.
        Dim formDB_Connection As New OleDbConnection
        Try
            linkFields = thisLink.Split("|")
            If linkFields.Length < NUM_FIELDS Then
                Return indx
            End If

            ' A Nothing list grows to one slot at index 0, and a new string is appended at Length.
            If LinkedZonesList Is Nothing Then
                indx = 0
                ReDim LinkedZonesList(indx)
            Else
                indx = Find(LinkedZonesList, thisLink)
                If indx = NOT_FOUND Then
                    indx = LinkedZonesList.Length
                    ReDim Preserve LinkedZonesList(indx)
                Else
                    ' An identical string is already present, so its index comes back and no
                    ' database work is done.
                    LinkedZonesList(indx) = thisLink
                    Return indx
                End If
            End If

            If insertToDB Then

                Utilities.openConnection(formDB_Connection)

                'insert lights only zone into rel table with combined link zone
                sSelectSQL = "SELECT rCombinedZone FROM rel_Zone_NetBilling" & _
                             " WHERE rCombinedZone = ?" & _
                             " AND rLightsOnlyZone = ?"

                Dim da As New System.Data.OleDb.OleDbDataAdapter(sSelectSQL, formDB_Connection)
                ' OleDb binds ? markers by position and ignores the names. Here the combined key
                ' (field 2) must come first, while the INSERT below wants the lights-only key
                ' (field 0) first.
                da.SelectCommand.Parameters.AddWithValue("@rCombinedZone", linkFields(2))
                da.SelectCommand.Parameters.AddWithValue("@rLightsOnlyZone", linkFields(0))
                Dim ds As New DataSet


                da.Fill(ds)

                Dim dt As DataTable
                dt = New DataTable
                dt = ds.Tables(0)

                ' Guards against a duplicate table row when the pair is already stored but not in
                ' this list.
                If dt.Rows.Count = 0 Then ' only insert a record if the view is empty
                    Dim sSQL = "INSERT INTO rel_Zone_NetBilling (rLightsOnlyZone,rCombinedZone)" & _
                                " VALUES (?,?) "

                    Dim thisCommand As New OleDbCommand(sSQL)
                    thisCommand.Connection = formDB_Connection
                    thisCommand.Parameters.AddWithValue("@rLightsOnlyZone", linkFields(0))
                    thisCommand.Parameters.AddWithValue("@rCombinedZone", linkFields(2))
                    thisCommand.ExecuteNonQuery()
                End If
            End If

            ' The string is stored only after the database work succeeds, so a failure leaves the
            ' grown slot empty until the catch removes it.
            LinkedZonesList(indx) = thisLink

        Catch ex As Exception

            If System.IO.File.Exists("C:\ZoneDial\Debug_WEB.txt") Then
                CurrentError = ex.Message
                StackTrace = ex.StackTrace

            Else
                CurrentError = "Error processing request (#3318)"
                StackTrace = " "
            End If
            ' The slot grown for the new entry goes again, so the list is as it was.
            If indx = 0 Then
                LinkedZonesList = Nothing
            ElseIf indx > 0 Then
                ReDim Preserve LinkedZonesList(indx - 1)
            End If
            Return NOT_FOUND

        Finally
            If formDB_Connection IsNot Nothing Then
                formDB_Connection.Close()
            End If
        End Try
        Return indx
    End Function
    ''' <summary>
    ''' Removes the entry at index from the table and the list. A Nothing list returns True with
    ''' nothing done. Any failure returns False without setting CurrentError.
    ''' </summary>
    Public Shared Function Delete(ByRef LinkedZonesList() As String, ByVal index As Integer) As Boolean
        Dim dbopen As Boolean = False
        Dim formDB_Connection As New OleDbConnection
        Try


            If LinkedZonesList IsNot Nothing Then

                Utilities.openConnection(formDB_Connection)
                dbopen = True

                'now delete the record in the DB
                Dim linkFields() As String = LinkedZonesList(index).Split("|")

                If linkFields.Length >= 3 Then
                    Dim sSQL = "DELETE FROM rel_Zone_NetBilling WHERE rLightsOnlyZone = ?" & " AND rCombinedZone = ?"

                    Dim thisCommand As New OleDbCommand(sSQL)
                    thisCommand.Connection = formDB_Connection
                    thisCommand.Parameters.AddWithValue("@rLightsOnlyZone", linkFields(0))
                    thisCommand.Parameters.AddWithValue("@rCombinedZone", linkFields(2))
                    thisCommand.ExecuteNonQuery()

                End If

                'now move the entries
                For indx As Integer = index To LinkedZonesList.Length - 2
                    LinkedZonesList(indx) = LinkedZonesList(indx + 1)
                Next
                'dim a reduced array
                Dim newLen As Integer = LinkedZonesList.Length - 1
                If newLen > 0 Then
                    ReDim Preserve LinkedZonesList(newLen - 1)
                Else
                    LinkedZonesList = Nothing
                End If
            End If
        Catch ex As Exception
            Return False
        Finally
            If dbopen Then
                formDB_Connection.Close()
            End If
        End Try
        Return True
    End Function

End Class
