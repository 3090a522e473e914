Imports System
Imports System.Data.OleDb
Imports System.DBNull

Public Class User
    Private formDB_Connection As New OleDb.OleDbConnection   ' CREATE OLEDB CONNECTION FOR DATABASE LOOKUP
    Private Firstname As String
    Private Lastname As String
    Private Login As String
    Private Password As String
    Private Phone As String
    Private Email As String
    Private Administrator As Boolean
    Private bIndirectUser As Boolean
    Private SuperUser As Boolean
    Private Zones() As Integer
    Private TenantKey As String
    Private RootUserPK As String
    Public User_PK As String
    Public CurrentError As String
    Public StackTrace As String


    ''' <summary>
    ''' Overwrites the caller's UserPK (passed ByRef) with a newly generated key, so the caller gets
    ''' the new key back. For an indirect user, the login and password both become that key without
    ''' its first two characters, and administrator rights are forced off.
    ''' </summary>
    Public Sub New(ByRef UserPK As String, ByVal first As String, ByVal last As String, ByVal sLogin As String, ByVal sPassword As String, ByVal sPhone As String, ByVal sEmail As String, ByVal bAdministrator As Boolean, ByVal sSuperUser As Boolean, ByVal iZones() As Integer, ByVal isIndirectUser As Boolean, ByVal TenantPK As String, Optional ByVal RootPK As String = "")
        UserPK = Utilities.CreatePrimaryKey(_TBL_USER)
        Me.User_PK = UserPK
        Firstname = first
        Lastname = last
        Phone = sPhone
        Email = sEmail
        bIndirectUser = isIndirectUser
        If (isIndirectUser) Then
            Me.Login = UserPK.Substring(2)
            Password = UserPK.Substring(2)
            Me.Administrator = False
        Else
            Me.Login = sLogin
            Password = sPassword
            Me.Administrator = bAdministrator
        End If

        TenantKey = TenantPK
        RootUserPK = RootPK
    End Sub

    Public Function Create() As Boolean
        Try

            Utilities.openConnection(formDB_Connection)
            ' Access-style flags, where -1 means True and 0 means False, are written into the SQL
            ' text as literals rather than bound as parameters.
            Dim fAdminister As Integer = 0
            If Administrator = True Then fAdminister = -1
            Dim fIndirectUser As Integer = 0
            If bIndirectUser = True Then fIndirectUser = -1
            ' OleDb binds ? placeholders by position, not by name. The nine parameters added first
            ' fill the columns before the two flag literals, and the tenth fills rRootUser, so the
            ' AddWithValue order must match this column list.
            Dim SqlCmdStr As String = "INSERT INTO tbl_User(fPK, fFirstName, fLastName, fFullName, fPassword, rTenant, " _
                & " fLogin, fPhoneNumber, fEmail, fAccountAdministrator, fIndirectLogin, rRootUser) VALUES (?,?,?,?,?" _
                & ", ?, ?, ?,?, " & fAdminister & ", " & fIndirectUser & ",?)"

            Dim SQLCmd As New System.Data.OleDb.OleDbCommand(SqlCmdStr)
            ' Each If(x, "") stores Nothing fields as empty strings.
            SQLCmd.Parameters.AddWithValue("@PK", If(User_PK, ""))
            SQLCmd.Parameters.AddWithValue("@FirstName", If(Firstname, ""))
            SQLCmd.Parameters.AddWithValue("@LastName", If(Lastname, ""))
            ' VB concatenation treats Nothing as empty, so a missing first name gives " Smith"
            ' with its leading space kept.
            SQLCmd.Parameters.AddWithValue("@FullName", Firstname & " " & Lastname)
            SQLCmd.Parameters.AddWithValue("@Password", If(Password, ""))
            SQLCmd.Parameters.AddWithValue("@Tenant", If(Me.TenantKey, ""))
            SQLCmd.Parameters.AddWithValue("@Login", If(Me.Login, ""))
            SQLCmd.Parameters.AddWithValue("@Phone", If(Me.Phone, ""))
            SQLCmd.Parameters.AddWithValue("@Email", If(Me.Email, ""))
            SQLCmd.Parameters.AddWithValue("@RootUser", If(Me.RootUserPK, ""))
            SQLCmd.Connection = formDB_Connection
            SQLCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            If System.IO.File.Exists("C:\ZoneDial\Debug_WEB.txt") Then
                CurrentError = ex.Message
                StackTrace = ex.StackTrace
            Else
                CurrentError = "Error processing request (#3401)"
                StackTrace = " "
            End If
            Return False
        Finally
            ' Runs on both success and failure, so the connection opened at the top of Create is
            ' always closed.
            If formDB_Connection IsNot Nothing Then formDB_Connection.Close()
        End Try
    End Function
End Class
