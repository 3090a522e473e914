' Keeps an in-memory list of links between superusers and their alternate users as pipe-delimited
' strings. Each string holds the superuser key, alternate user key, superuser profile text, linked
' tenant key and linked tenant name, in that order. Initialize rebuilds the list from the user,
' tenant and alternate-ID tables. The function form of Add creates an alternate user in a tenant,
' copies that tenant's zones to it and records the link, undoing its own steps on failure; Delete,
' reached directly or through DeleteLink, soft-deletes the alternate user and drops its entry. The
' caller owns the list and passes it to every method, while failures surface through the Shared
' CurrentError and StackTrace fields.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports WebLink.Utilities

Public Class LinkedUsers
    ''' <summary>
    ''' Last failure message from any method here; being Shared, concurrent callers overwrite each
    ''' other's value, and it is set only in Catch blocks, never cleared on success.
    ''' </summary>
    Public Shared CurrentError As String
    Public Shared StackTrace As String
    ''' <summary>
    ''' Minimum number of pipe-separated pieces an entry must have; every lookup below skips shorter
    ''' entries.
    ''' </summary>
    Public Const NUM_LINKED_LIST_FIELDS As Integer = 5

    ''' <summary>
    ''' Indexes into a split entry; they must stay in step with the concatenation order in the
    ''' five-argument Add.
    ''' </summary>
    Private Const SUPERUSER_PK As Short = 0
    Private Const ALTUSER_PK As Short = 1
    Private Const SUPERUSER_PROFILE As Short = 2
    Private Const LINKEDTENANT_PK As Short = 3
    Private Const LINKEDTENANT_NAME As Short = 4

    ''' <summary>
    ''' Class-wide connection; Add and Delete declare locals of the same name that shadow it, so
    ''' only Clear's Finally touches this one.
    ''' </summary>
    Shared formDB_Connection As New OleDbConnection

    ''' <summary>
    ''' Replaces the caller's list with every live link in the database and returns True, or returns
    ''' False with CurrentError set. The list is cleared only after the query succeeds, so a failed
    ''' query leaves the previous list in place; an empty result leaves it Nothing.
    ''' </summary>
    Public Shared Function Initialize(ByRef LinkedUserList() As String) As Boolean
        Dim SQLQuery As String
        Dim tempdbConnection As New OleDbConnection

        Try

            Call openConnection(tempdbConnection)

            ' Each row pairs a user (left) with one of their alternate IDs (right), each with its
            ' own tenant; self-links and rows where either user is soft-deleted are excluded. Rows
            ' come sorted by the left user's tenant name, which becomes the list order.
            SQLQuery = " SELECT DISTINCT leftUser.fFullName as LeftUser, LeftUser.fFirstName as sFirst, LeftUser.fLastname as sLast, " & _
                       " leftUser.fPK as LeftUserPK, leftTenant.fName as LeftTenant, leftTenant.fPK as LeftTenantPK, " & _
                       " rightUser.fFullName as RightUser, rightUser.fPK as rightUserPK, rightTenant.fName as rightTenant, rightTenant.fPK as rightTenantPK " & _
                       " FROM (((tbl_User as leftUser INNER JOIN rel_User_AlternateID ON leftUser.fPK = rel_User_AlternateID.rUser) " & _
                       " INNER JOIN tbl_Tenant as leftTenant ON leftUser.rTenant = leftTenant.fPK) " & _
                       " INNER JOIN tbl_User as rightUser ON rel_User_AlternateID.rAlternate = rightUser.fPK) " & _
                       " INNER JOIN tbl_Tenant as rightTenant ON rightUser.rTenant = rightTenant.fPK " & _
                       " WHERE NOT (LeftUser.fPK = rightUser.fPK) AND leftUser.fDeleted = 0 " & _
                       " AND rightUser.fDeleted = 0 " & _
                       " ORDER BY leftTenant.fName"

            Dim MyCommand As New OleDbDataAdapter(SQLQuery, tempdbConnection)
            Dim DS As New DataSet
            MyCommand.Fill(DS)
            Dim DBTable As New DataTable
            DBTable = DS.Tables(0)

            LinkedUserList = Nothing

            If DBTable.Rows.Count > 0 Then

                For i As Integer = 0 To DBTable.Rows.Count - 1
                    Dim ThisRow As DataRow = DBTable.Rows(i)
                    ' Profile text is the full name followed by the tenant in parentheses, e.g.
                    ' full name "A B" in tenant "T1" gives "A B (T1)".
                    Dim LeftUser As String = ThisRow("LeftUser") & " (" & ThisRow("LeftTenant") & ")"
                    ' The tenant recorded for the link is the alternate user's tenant, not the
                    ' left user's.
                    Add(LinkedUserList, ThisRow("LeftUserPK"), ThisRow("rightUserPK"), ThisRow("rightTenantPK"), LeftUser, ThisRow("RightTenant"))
                    ThisRow = Nothing
                Next

            End If


            Return True

        Catch ex As Exception
            ' Detailed exception text is exposed only when this marker file exists on the server;
            ' otherwise callers get a fixed generic message and a blank trace. The same pattern
            ' recurs in each Catch below.
            If File.Exists("C:\IxvoLor\Debug_WEB.txt") Then
                CurrentError = ex.Message
                StackTrace = ex.StackTrace
            Else
                CurrentError = "Error processing request (#3211)"
                StackTrace = " "
            End If
            Return False
        Finally
            ' Runs on success and failure alike, so the per-call connection is released either
            ' way.
            tempdbConnection.Close()
            tempdbConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Appends one entry in memory only, with no database work and no duplicate check. ReDim
    ''' Preserve copies the array into one a slot longer, so a list of length n becomes n+1 with the
    ''' new entry at index n; a Nothing list becomes a one-element array.
    ''' </summary>
    Public Shared Sub Add(ByRef LinkedUserList() As String, ByVal user1pk As String, ByVal user2pk As String, ByVal linkedTenantPK As String, ByVal user1profile As String, ByVal linkedTenantName As String)

        If (LinkedUserList Is Nothing) Then
            ReDim LinkedUserList(0)
            LinkedUserList(0) = user1pk & "|" & user2pk & "|" & user1profile & "|" & linkedTenantPK & "|" & linkedTenantName
        Else
            Dim i As Integer = LinkedUserList.Length
            ReDim Preserve LinkedUserList(i)
            LinkedUserList(i) = user1pk & "|" & user2pk & "|" & user1profile & "|" & linkedTenantPK & "|" & linkedTenantName
        End If

    End Sub

    ''' <summary>
    ''' Creates an alternate login for the superuser inside linkedTenantPK and records the link,
    ''' returning True. If the superuser already has an entry for that tenant it returns True at
    ''' once without touching the database. Any exception returns False, and the Finally block
    ''' undoes whatever steps had finished.
    ''' </summary>
    Public Shared Function Add(ByRef LinkedUserList() As String, ByVal superuserPK As String, ByVal linkedTenantPK As String, ByVal superuserProfile As String, ByVal sFirst As String, ByVal sLast As String, ByVal linkedTenantName As String, ByVal IsAdministrator As Boolean) As Boolean
        Dim SQLQuery As String = ""
        Dim newPK As String = ""
        Dim SQLZones As String = ""
        Dim MyZones As OleDbDataAdapter
        Dim DSZones As DataSet
        Dim DBTableZones As DataTable
        ' Progress marker read by the Finally rollback: 1 after the user row, 2 after zones, 3
        ' after the in-memory entry, 4 after the alternate-ID row. A failure at the alternate-ID
        ' insert leaves i at 3, so the entry is trimmed and the zone and user rows are deleted.
        Dim i As Short = 0
        ' Set just before the successful Return; while it is False, the Finally block rolls back.
        Dim doCommit As Boolean = False
        ' A connection of this call's own: one shared by concurrent requests would be closed under them.
        Dim formDB_Connection As New OleDbConnection

        Try

            ' isLinked returns -1 rather than True for a match, hence the <> 0 test.
            If (isLinked(LinkedUserList, superuserPK, linkedTenantPK) <> 0) Then
                Return True
            End If

            ' Key for the new user row; stripped of its first two characters it also becomes the
            ' login and password below, so it must be at least two characters long.
            newPK = Utilities.CreatePrimaryKey(_TBL_USER)
            Call openConnection(formDB_Connection)

            '----Create Alt User  ------------------
            Dim myAdmin As Short = 0
            If (IsAdministrator) Then
                ' Assigning True to a Short stores -1, the VB value of True, matching the
                ' CInt(True) used for fIndirectLogin.
                myAdmin = True
            End If

            ' Names are spliced in as quoted literals through Utilities.SQL_Encode, with " (alt)"
            ' appended to the last name. The other values bind to the five ? placeholders by
            ' position, since OleDb ignores parameter names, so the AddWithValue calls must follow
            ' the order fPK, fPassword, rTenant, fLogin, rRootUser. Phone and email are stored as
            ' empty strings.
            SQLQuery = "INSERT INTO tbl_User(fPK, fFirstName, fLastName, fFullName, fPassword, rTenant, " & _
                       " fLogin, fPhoneNumber, fEmail, fAccountAdministrator, fIndirectLogin, rRootUser) " & _
                       "VALUES (?,'" & Utilities.SQL_Encode(sFirst) & "','" & _
                       Utilities.SQL_Encode(sLast & " (alt)") & "','" & Utilities.SQL_Encode(sFirst) & " " & _
                       Utilities.SQL_Encode(sLast & " (alt)") & "',?, ?" & _
                       ", ?, " & "'',''," & myAdmin & "," & CInt(True) & ", ?)"

            Dim myCommand As New OleDbCommand(SQLQuery)
            myCommand.Parameters.AddWithValue("?", newPK)
            myCommand.Parameters.AddWithValue("?", newPK.Substring(2))
            ' If(x, "") binds an empty string in place of a Nothing key.
            myCommand.Parameters.AddWithValue("?", If(linkedTenantPK, ""))
            myCommand.Parameters.AddWithValue("?", newPK.Substring(2))
            myCommand.Parameters.AddWithValue("?", If(superuserPK, ""))
            myCommand.Connection = formDB_Connection
            myCommand.ExecuteNonQuery()
            i = 1

            '----------------Create Alternate User's Zones----------------------------
            SQLZones = " SELECT fPK FROM (rel_Tenants_to_Zones " & _
                                " INNER JOIN tbl_Zone ON rel_Tenants_to_Zones.rZone = tbl_Zone.fPK) " & _
                                " WHERE rTenant = ?"
            ' Copies the target tenant's zone assignments to the new user, one rel_Users_to_Zones
            ' row per zone; a tenant with no zones adds no rows and the method still succeeds.
            MyZones = New OleDbDataAdapter(SQLZones, formDB_Connection)
            MyZones.SelectCommand.Parameters.AddWithValue("?", If(linkedTenantPK, ""))
            DSZones = New DataSet
            MyZones.Fill(DSZones)
            DBTableZones = New DataTable
            DBTableZones = DSZones.Tables(0)

            If (DBTableZones.Rows.Count > 0) Then
                Dim iCount As Short
                For iCount = 0 To DBTableZones.Rows.Count - 1
                    Dim thisRow As DataRow = DBTableZones.Rows(iCount)


                    SQLQuery = "INSERT INTO rel_Users_to_Zones(rUser,rZone) " & _
                               " VALUES (?,?)"
                    Dim NewCommand As New OleDbCommand(SQLQuery)
                    NewCommand.Parameters.AddWithValue("?", newPK)
                    NewCommand.Parameters.AddWithValue("?", thisRow("fPK"))
                    NewCommand.Connection = formDB_Connection
                    NewCommand.ExecuteNonQuery()

                    thisRow = Nothing
                Next
            End If
            i = 2

            '---------------Add relationship to "LinkedUsersList"------------------- 
            Call Add(LinkedUserList, superuserPK, newPK, linkedTenantPK, superuserProfile, linkedTenantName)
            i = 3

            '---------------Add relationship to AltUser table-----------------------
            SQLQuery = "INSERT INTO rel_User_AlternateID (rUser, rAlternate) VALUES (?,?)"
            ' The in-memory entry is already added when this insert runs; if it fails, i is 3 and
            ' the Finally block drops that entry again.
            Dim AnotherCommand As New OleDbCommand(SQLQuery)
            AnotherCommand.Parameters.AddWithValue("?", If(superuserPK, ""))
            AnotherCommand.Parameters.AddWithValue("?", newPK)
            AnotherCommand.Connection = formDB_Connection
            AnotherCommand.ExecuteNonQuery()
            i = 4

            doCommit = True

            Return True

        Catch ex As Exception
            If File.Exists("C:\IxvoLor\Debug_WEB.txt") Then
                CurrentError = ex.Message
                StackTrace = ex.StackTrace
            Else
                CurrentError = "Error processing request (#3207)"
                StackTrace = " "
            End If
            Return False
        Finally

            ' Rollback runs in reverse order of creation, each step in its own Try so one failed
            ' undo does not stop the rest; undo errors are swallowed and the original CurrentError
            ' stands. After the early return for an existing link, i is 0, so nothing is undone.
            If (Not doCommit) Then
                Try
                    If (i > 3) Then
                    End If
                Catch ex As Exception
                End Try

                Try
                    If (i > 2) Then
                        If (Not LinkedUserList Is Nothing) Then
                            ' Drops the last slot, which the five-argument Add just appended, e.g.
                            ' length 4 becomes length 3; with a single-element list the index is
                            ' -1 and the list reverts to Nothing.
                            Dim index As Integer = LinkedUserList.Length - 2
                            If (index >= 0) Then
                                ReDim Preserve LinkedUserList(index)
                            Else
                                LinkedUserList = Nothing
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                Try
                    ' Zone rows may exist from step 1 on, if a later zone insert failed.
                    If (i > 0) Then
                        'Table "rel_Users_to_Zones"
                        SQLQuery = "DELETE FROM rel_Users_to_Zones WHERE rUser = ?"
                        Dim myCommand As New OleDbCommand(SQLQuery)
                        myCommand.Parameters.AddWithValue("?", newPK)
                        myCommand.Connection = formDB_Connection
                        myCommand.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                End Try

                ' The user row goes last, after the zone rows that refer to it.
                Try
                    If (i > 0) Then
                        'Table "tbl_User"
                        SQLQuery = "DELETE FROM tbl_User WHERE fPK = ?"
                        Dim myCommand As New OleDbCommand(SQLQuery)
                        myCommand.Parameters.AddWithValue("?", newPK)
                        myCommand.Connection = formDB_Connection
                        myCommand.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                End Try

            End If

            ' Closes this call's own connection, including after the early return where it was
            ' never opened.
            If (Not formDB_Connection Is Nothing) Then
                formDB_Connection.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Removes the first link between userPK and TenantPK by handing its alternate key to Delete.
    ''' Returns True as soon as a match is found, whatever Delete returns, and False when nothing
    ''' matches or the list is Nothing.
    ''' </summary>
    Public Shared Function DeleteLink(ByRef LinkedUserList() As String, ByVal userPK As String, ByVal TenantPK As String) As Boolean
        If (Not LinkedUserList Is Nothing) Then
            Dim Pieces() As String

            For i As Integer = 0 To LinkedUserList.Length - 1
                If (Not LinkedUserList(i) Is Nothing) Then
                    Pieces = LinkedUserList(i).Split("|")
                    If (Pieces.Length >= NUM_LINKED_LIST_FIELDS) Then
                        If (Pieces(SUPERUSER_PK) = userPK And Pieces(LINKEDTENANT_PK) = TenantPK) Then
                            Delete(LinkedUserList, userPK, Pieces(ALTUSER_PK))
                            Return True
                        End If
                    End If
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the profile text of the first entry whose superuser key equals userPK, or the fixed
    ''' placeholder " ?? (??)" when none matches or the list is Nothing.
    ''' </summary>
    Public Shared Function GetUserProfile(ByVal LinkedUserList() As String, ByVal userPK As String) As String
        If (Not LinkedUserList Is Nothing) Then
            Dim Pieces() As String

            For i As Integer = 0 To LinkedUserList.Length - 1
                If (Not LinkedUserList(i) Is Nothing) Then
                    Pieces = LinkedUserList(i).Split("|")
                    If (Pieces.Length >= NUM_LINKED_LIST_FIELDS) Then
                        If (Pieces(SUPERUSER_PK) = userPK) Then
                            Return Pieces(SUPERUSER_PROFILE)
                        End If
                    End If
                End If
            Next
        End If
        Return " ?? (??)"
    End Function

    ''' <summary>
    ''' Empties the caller's list by setting it to Nothing; the Finally also closes the class-wide
    ''' connection.
    ''' </summary>
    Public Shared Function Clear(ByRef LinkedUserList() As String) As Boolean

        Try

            LinkedUserList = Nothing
            Return True

        Catch ex As Exception
            If File.Exists("C:\IxvoLor\Debug_WEB.txt") Then
                CurrentError = ex.Message
                StackTrace = ex.StackTrace
            Else
                CurrentError = "Error processing request (#3205)"
                StackTrace = " "
            End If
            Return False

        Finally
            If (Not formDB_Connection Is Nothing) Then
                formDB_Connection.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Soft-deletes the alternate user user2pk in tbl_User, then removes the matching entry from
    ''' the list and returns True. Returns False if no entry matches or the update fails. The
    ''' rel_User_AlternateID row is left in place.
    ''' </summary>
    Public Shared Function Delete(ByRef LinkedUserList() As String, ByVal user1pk As String, ByVal user2pk As String) As Boolean
        Dim SQLQuery As String
        Dim formDB_Connection As New OleDbConnection

        Try

            'Search for the appropriate item in the LinkedUserList array
            Dim index As Integer = Find(LinkedUserList, user1pk, user2pk)

            If (index > -1) Then
                ' Index of the new final slot once one entry is removed. Example: length 3 with a
                ' match at 0 gives last 1; the loop copies slot 1 to 0 and 2 to 1, and the array
                ' is cut to two slots.
                Dim last As Integer = LinkedUserList.Length - 2

                'Mark as deleted in DB
                '----------------------------------------------------------
                Call openConnection(formDB_Connection)

                ' CInt(True) is -1, so the row no longer passes Initialize's fDeleted = 0 filter
                ' and the link vanishes on the next reload.
                SQLQuery = "UPDATE tbl_User SET fDeleted = " & CInt(True) & " WHERE fPK = ?"

                Dim myCommand As New OleDbCommand(SQLQuery)
                myCommand.Parameters.AddWithValue("?", If(user2pk, ""))
                myCommand.Connection = formDB_Connection
                myCommand.ExecuteNonQuery()

                'Push down everything after, once the database has the deletion
                For i As Integer = index To last
                    LinkedUserList(i) = LinkedUserList(i + 1)
                Next

                ' A one-element list skips the loop (0 to -1) and becomes Nothing rather than an
                ' empty array, matching how Add and Initialize represent no links.
                If (LinkedUserList.Length = 1) Then
                    LinkedUserList = Nothing
                Else
                    ReDim Preserve LinkedUserList(last)
                End If
                Return True
            End If

            Return False

        Catch ex As Exception
            If File.Exists("C:\IxvoLor\Debug_WEB.txt") Then
                CurrentError = ex.Message
                StackTrace = ex.StackTrace
            Else
                CurrentError = "Error processing request (#3206)"
                StackTrace = " "
            End If
            Return False
        Finally
            If (Not formDB_Connection Is Nothing) Then
                formDB_Connection.Close()
            End If
        End Try

    End Function

    'Return:
    '   0 - not linked
    '  -1 - linked
    Public Shared Function isLinked(ByVal LinkedUserList() As String, ByVal user1pk As String, ByVal tenantPK As String) As Integer
        ' Membership is a substring search of tenantPK within the quoted, comma-joined keys from
        ' GetLinkedTenantPKs, e.g. "T3" in "'T1','T3'" is found at position 6, giving -1.
        If (Not LinkedUserList Is Nothing) Then
            Dim pos As Integer
            Dim LinkedTenantPKs As String = GetLinkedTenantPKs(LinkedUserList, user1pk)
            pos = LinkedTenantPKs.IndexOf(tenantPK)

            If (pos > -1) Then
                Return -1
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the index of the first entry linking user1pk to alternate user2pk, or -1; Delete
    ''' uses it to locate the slot to remove.
    ''' </summary>
    Public Shared Function Find(ByVal LinkedUserList() As String, ByVal user1pk As String, ByVal user2pk As String) As Integer
        Dim Pieces() As String

        If (Not LinkedUserList Is Nothing) Then
            For i As Integer = 0 To LinkedUserList.Length - 1
                If (Not LinkedUserList(i) Is Nothing) Then
                    Pieces = LinkedUserList(i).Split("|")
                    If (Pieces.Length >= NUM_LINKED_LIST_FIELDS) Then
                        If (Pieces(SUPERUSER_PK) = user1pk And Pieces(ALTUSER_PK) = user2pk) Then
                            Return i
                        End If
                    End If
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of the superuser's distinct alternate-user keys, each in
    ''' single quotes, e.g. "'B7','C9'", or an empty string when none match. Repeats are skipped by
    ''' searching the string built so far.
    ''' </summary>
    Public Shared Function GetLinkedLoginPKs(ByVal LinkedUserList() As String, ByVal user1pk As String, ByVal addQuotes As Boolean) As String
        Dim Pieces() As String
        Dim pk As String
        GetLinkedLoginPKs = ""

        If (Not LinkedUserList Is Nothing) Then
            For i As Integer = 0 To LinkedUserList.Length - 1
                If (Not LinkedUserList(i) Is Nothing) Then
                    Pieces = LinkedUserList(i).Split("|")
                    If (Pieces.Length >= NUM_LINKED_LIST_FIELDS) Then
                        If (Pieces(SUPERUSER_PK) = user1pk) Then
                            pk = Pieces(ALTUSER_PK)
                            If (GetLinkedLoginPKs.IndexOf(pk) = -1) Then
                                If (GetLinkedLoginPKs = "") Then
                                    GetLinkedLoginPKs = "'" & pk & "'"
                                Else
                                    GetLinkedLoginPKs = GetLinkedLoginPKs & ",'" & pk & "'"
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        Return GetLinkedLoginPKs
    End Function

    ''' <summary>
    ''' Works like GetLinkedLoginPKs but collects linked tenant keys; isLinked searches its result.
    ''' </summary>
    Public Shared Function GetLinkedTenantPKs(ByVal LinkedUserList() As String, ByVal user1pk As String) As String
        Dim Pieces() As String
        Dim pk As String
        GetLinkedTenantPKs = ""

        If (Not LinkedUserList Is Nothing) Then
            For i As Integer = 0 To LinkedUserList.Length - 1
                If (Not LinkedUserList(i) Is Nothing) Then
                    Pieces = LinkedUserList(i).Split("|")
                    If (Pieces.Length >= NUM_LINKED_LIST_FIELDS) Then
                        If (Pieces(SUPERUSER_PK) = user1pk) Then
                            pk = Pieces(LINKEDTENANT_PK)
                            If (GetLinkedTenantPKs.IndexOf(pk) = -1) Then
                                If (GetLinkedTenantPKs = "") Then
                                    GetLinkedTenantPKs = "'" & pk & "'"
                                Else
                                    GetLinkedTenantPKs = GetLinkedTenantPKs & ",'" & pk & "'"
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        Return GetLinkedTenantPKs
    End Function


End Class
