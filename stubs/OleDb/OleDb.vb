' STAND-IN for System.Data.OleDb over the Jet provider and its Access database, which don't run
' under Mono. Only the members that the project calls are here. Storage and SQL go to SQLite
' through Mono.Data.Sqlite; JetSql turns the Jet SQL that the project writes into SQLite's. Every
' Jet data source is the SQLite file that the ZONEDIAL_DB environment variable names.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits System.Data.Common.DbConnection

        Private _connectionString As String = ""
        Friend Sqlite As SqliteConnection

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                _connectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return ConnectionState.Open
            End Get
        End Property

        Public Overrides Sub Open()
            Dim sPath As String = Environment.GetEnvironmentVariable("ZONEDIAL_DB")
            If _connectionString = "" Then Throw New InvalidOperationException("The ConnectionString property has not been initialized.")
            If State = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
            If String.IsNullOrEmpty(sPath) OrElse Not IO.File.Exists(sPath) Then Throw New IO.FileNotFoundException("Could not find the database file named by ZONEDIAL_DB", sPath)
            Sqlite = New SqliteConnection("Data Source=" & sPath & ";Version=3;Default Timeout=30")
            Sqlite.Open()
        End Sub

        Public Overrides Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Environment.GetEnvironmentVariable("ZONEDIAL_DB")
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return SqliteConnection.SQLiteVersion
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As System.Data.Common.DbTransaction
            ' BeginTransaction always throws NotSupportedException in this stub, while the
            ' library's OleDbConnection starts a transaction on the open connection.
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function CreateDbCommand() As System.Data.Common.DbCommand
            ' CreateCommand always throws here, while the library's OleDbConnection returns a new
            ' OleDbCommand tied to the connection.
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Jet binds "?" markers by position, so the names given here are ignored.
    ''' </summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ''' <summary>
        ''' AddWithValue returns nothing in this stub, while the library's version returns the
        ''' OleDbParameter it adds.
        ''' </summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal sql As String, Optional ByVal conn As OleDbConnection = Nothing)
            CommandText = sql
            Connection = conn
        End Sub

        ''' <summary>
        ''' Jet's SELECT … INTO makes its table with the source columns' types, then fills it.
        ''' </summary>
        Public Function ExecuteNonQuery() As Integer
            Dim oJet As JetSql = JetSql.Translate(CommandText)
            Using cmd As SqliteCommand = Prepare(oJet)
                If oJet.IntoTable IsNot Nothing Then
                    Dim sColumns As New List(Of String)
                    Using r As SqliteDataReader = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
                        For i As Integer = 0 To r.FieldCount - 1
                            sColumns.Add("[" & r.GetName(i) & "] " & r.GetDataTypeName(i))
                        Next
                    End Using
                    Call New SqliteCommand("CREATE TABLE [" & oJet.IntoTable & "] (" & String.Join(", ", sColumns) & ")", Connection.Sqlite).ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO [" & oJet.IntoTable & "] " & cmd.CommandText
                End If
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepare(JetSql.Translate(CommandText)).ExecuteReader())
        End Function

        ''' <summary>
        ''' Binds the values in marker order as Jet stores them: Yes/No as -1 or 0, a Date as the
        ''' stored date text, and text bound to a Date/Time column converted as Jet converts it.
        ''' </summary>
        Private Function Prepare(ByVal oJet As JetSql) As SqliteCommand
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("ExecuteNonQuery requires an open and available Connection.")
            End If
            If Parameters.Values.Count < oJet.MarkerColumns.Count Then
                Throw New InvalidOperationException("No value given for one or more required parameters.")
            End If
            Dim cmd As New SqliteCommand(oJet.Sql, Connection.Sqlite)
            Dim dateColumns As List(Of String) = Nothing
            For i As Integer = 0 To oJet.MarkerColumns.Count - 1
                Dim value As Object = Parameters.Values(i)
                If value Is Nothing Then
                    value = DBNull.Value
                ElseIf TypeOf value Is Boolean Then
                    value = If(CBool(value), -1, 0)
                ElseIf TypeOf value Is Date Then
                    value = JetSql.ToJetDate(value)
                ElseIf TypeOf value Is String AndAlso oJet.MarkerColumns(i) IsNot Nothing Then
                    If dateColumns Is Nothing Then dateColumns = JetSql.DateColumns(Connection.Sqlite)
                    If dateColumns.Contains(oJet.MarkerColumns(i).ToLowerInvariant) Then value = JetSql.ToJetDate(value)
                End If
                cmd.Parameters.Add(New SqliteParameter("@p" & i, value))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Dispose is empty here, and this OleDbCommand does not derive from DbCommand, unlike the
        ''' library's class, which does.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Friend ReadOnly Inner As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            Inner = reader
        End Sub

        Public Function Read() As Boolean
            Return Inner.Read()
        End Function

        Public Function GetDateTime(ByVal ordinal As Integer) As DateTime
            Return Inner.GetDateTime(ordinal)
        End Function

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand

        Public Sub New(ByVal sql As String, ByVal conn As OleDbConnection)
            SelectCommand = New OleDbCommand(sql, conn)
        End Sub

        ''' <summary>
        ''' Adds the rows as a new table, opening a closed connection for the read. A column name
        ''' that two joined tables share is given as "table.column", as Jet names it.
        ''' </summary>
        Public Function Fill(ByVal ds As DataSet) As Integer
            Dim conn As OleDbConnection = SelectCommand.Connection
            Dim bOpened As Boolean = conn IsNot Nothing AndAlso conn.State = ConnectionState.Closed
            If bOpened Then conn.Open()
            Try
                Using r As SqliteDataReader = SelectCommand.ExecuteReader().Inner
                    ' A Fill into a DataSet that already holds tables adds a new table named
                    ' Table1, Table2 and so on. The library's Fill(DataSet) instead maps its rows
                    ' to the existing table named Table and appends them to it.
                    Dim dt As New DataTable(If(ds.Tables.Count = 0, "Table", "Table" & ds.Tables.Count))
                    Dim schema As DataTable = r.GetSchemaTable()
                    For i As Integer = 0 To r.FieldCount - 1
                        Dim sName As String = r.GetName(i)
                        For j As Integer = 0 To r.FieldCount - 1
                            If j <> i AndAlso String.Equals(r.GetName(j), sName, StringComparison.OrdinalIgnoreCase) Then
                                sName = schema.Rows(i)("BaseTableName") & "." & sName
                                Exit For
                            End If
                        Next
                        dt.Columns.Add(sName, If(r.GetDataTypeName(i) = "", GetType(Object), r.GetFieldType(i)))
                    Next
                    Dim values(r.FieldCount - 1) As Object
                    While r.Read()
                        r.GetValues(values)
                        dt.Rows.Add(values)
                    End While
                    ds.Tables.Add(dt)
                    Return dt.Rows.Count
                End Using
            Finally
                If bOpened Then conn.Close()
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
