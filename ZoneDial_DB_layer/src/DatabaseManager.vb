''' <summary>
''' Opens the site database and makes table keys, as Utilities.openConnection and
''' Utilities.CreatePrimaryKey do in the web pages.
''' </summary>
Public Class DatabaseManager

    ''' <summary>
    ''' Opens the connection only when it is not open already, so an open connection is reused.
    ''' </summary>
    Public Sub openConnection(ByVal thisDBconn As System.Data.Common.DbConnection)
        If thisDBconn.State <> ConnectionState.Open Then
            thisDBconn.ConnectionString = "Provider=Microsoft.JET.OLEDB.4.0;Data Source=c:\ZoneDial\DB\ZoneDial.mdb;Mode=Share Deny None;"
            thisDBconn.Open()
        End If
    End Sub

    ''' <summary>
    ''' A two-character table code and 18 random hex digits: 20 characters.
    ''' </summary>
    Public Function CreatePrimaryKey(ByVal sTablePrefix As String) As String
        Dim abRandom(8) As Byte
        System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(abRandom)
        Dim sPrimaryKey As String = sTablePrefix & BitConverter.ToString(abRandom).Replace("-", "")

        If sPrimaryKey.Length < 20 Then
            sPrimaryKey = sPrimaryKey.PadRight(20, "B"c)
        ElseIf sPrimaryKey.Length > 20 Then
            sPrimaryKey = sPrimaryKey.Substring(1, 20)
        End If
        Return sPrimaryKey
    End Function
End Class
