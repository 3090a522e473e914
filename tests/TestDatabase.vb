Imports Mono.Data.Sqlite

''' <summary>
''' A fresh database made from the schema for each test, named by ZONEDIAL_DB for the project's own
''' code (or the web host's, given its path), with helpers to seed and read it.
''' </summary>
Public Class TestDatabase
    Public Shared ReadOnly RepoRoot As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))
    Public ReadOnly Path As String

    Public Sub New(Optional ByVal sPath As String = Nothing)
        Path = If(sPath, IO.Path.Combine(IO.Path.GetTempPath(), "zonedial-test-" & Guid.NewGuid.ToString("N") & ".db"))
        If IO.File.Exists(Path) Then IO.File.Delete(Path)
        Exec(IO.File.ReadAllText(IO.Path.Combine(RepoRoot, "ZoneDial_DB_layer", "src", "ZoneDial.sql")))
        Environment.SetEnvironmentVariable("ZONEDIAL_DB", Path)
    End Sub

    Private Function Run(Of T)(ByVal sql As String, ByVal values() As Object, ByVal action As Func(Of SqliteCommand, T)) As T
        Using conn As New SqliteConnection("Data Source=" & Path & ";Version=3"), cmd As New SqliteCommand(sql, conn)
            conn.Open()
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, values(i)))
            Next
            Return action(cmd)
        End Using
    End Function

    Public Function Exec(ByVal sql As String, ParamArray values() As Object) As Integer
        Return Run(sql, values, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    Public Function Rows(ByVal sql As String, ParamArray values() As Object) As DataTable
        Return Run(sql, values, Function(cmd)
                                    Dim dt As New DataTable
                                    dt.Load(cmd.ExecuteReader())
                                    Return dt
                                End Function)
    End Function

    Public Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
        Dim dt As DataTable = Rows(sql, values)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>A date as the database keeps it; a time alone falls on 12/30/1899, as in Jet.</summary>
    Public Shared Function StoredDate(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function StoredTime(ByVal d As Date) As String
        Return "1899-12-30 " & d.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Runs the action on this thread under a day-first culture, en-GB.</summary>
    Public Shared Sub DayFirst(ByVal action As Action)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            action()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>An open connection of the type that the given part's own code takes.</summary>
    Public Shared Function OpenConnection(ByVal typeInPart As Type) As Object
        Dim conn As Object = Activator.CreateInstance(typeInPart.Assembly.GetType("System.Data.OleDb.OleDbConnection"))
        Call New DatabaseManager().openConnection(conn)
        Return conn
    End Function

    ''' <summary>
    ''' A site with one tenant (T1, address A1 in NY, schedule S1 with its zones Z1 and Z2) and its
    ''' user U1, login "alice", password "secret".
    ''' </summary>
    Public Sub SeedSite()
        Exec("INSERT INTO tbl_State_Province_Country VALUES ('SP1', 'NY', 'USA', 'United States');" & _
             "INSERT INTO tbl_Address VALUES ('A1', '12 Main St', 'Suite 4', 'Albany', 'SP1', '12207', '1234');" & _
             "INSERT INTO tbl_Schedule VALUES ('S1', 'Office hours');" & _
             "INSERT INTO tbl_Tenant (fPK, fName, rBillingAddress, rSchedule) VALUES ('T1', 'Acme', 'A1', 'S1');" & _
             "INSERT INTO tbl_User (fPK, rTenant, fFirstName, fLastName, fFullName, fLogin, fPassword, fAccountAdministrator) " & _
             "  VALUES ('U1', 'T1', 'Alice', 'Smith', 'Alice Smith', 'alice', 'secret', -1);" & _
             "INSERT INTO tbl_ControlType VALUES ('C1', 'HVAC'), ('C2', 'Lights');" & _
             "INSERT INTO tbl_BillingRate VALUES ('R1', 'Standard', 12.5, 'C1'), ('R2', 'Lights', 4, 'C2');" & _
             "INSERT INTO tbl_Zone (fPK, fName, fZoneNumber, rRate, fObjectCode) VALUES ('Z1', 'Lobby', 3, 'R1', 1), ('Z2', 'Office', 7, 'R2', 1);" & _
             "INSERT INTO rel_Tenants_to_Zones VALUES ('T1', 'Z1'), ('T1', 'Z2');" & _
             "INSERT INTO rel_Users_to_Zones VALUES ('U1', 'Z1'), ('U1', 'Z2');")
    End Sub
End Class
