' STAND-IN part: the Jet SQL that the project writes, as SQLite runs it (see OleDb.vb).
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' One Jet statement turned into SQLite's: each "?" marker becomes @p0, @p1, … in order, and
    ''' MarkerColumns keeps the column it is compared with or inserted into; a #…# literal becomes
    ''' the stored date text; TRUE is -1 and FALSE 0, as Jet stores Yes/No; and the table of a
    ''' SELECT … INTO is taken out of the text into IntoTable.
    ''' </summary>
    Friend Class JetSql
        Public Sql As String
        Public IntoTable As String
        Public ReadOnly MarkerColumns As New List(Of String)

        Private Shared ReadOnly UsCulture As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("en-US")
        Private Const COMPARISONS As String = " = < > <= >= <> "

        ''' <summary>
        ''' Jet reads a date month first, and puts a time alone on its zero date, 12/30/1899.
        ''' </summary>
        Public Shared Function ToJetDate(ByVal value As Object) As String
            Dim d As Date
            If TypeOf value Is Date Then
                d = CDate(value)
            Else
                d = Date.Parse(CStr(value).Trim, UsCulture, Globalization.DateTimeStyles.NoCurrentDateDefault)
                If d.Date = Date.MinValue Then d = New Date(1899, 12, 30).Add(d.TimeOfDay)
            End If
            Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The names, in lower case, of the database's Date/Time columns.
        ''' </summary>
        Public Shared Function DateColumns(ByVal conn As SqliteConnection) As List(Of String)
            Dim names As New List(Of String)
            Using cmd As New SqliteCommand("SELECT DISTINCT lower(p.name) FROM sqlite_master m, pragma_table_info(m.name) p " & _
                                           "WHERE m.type = 'table' AND p.type = 'DATETIME'", conn)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        names.Add(r.GetString(0))
                    End While
                End Using
            End Using
            Return names
        End Function

        Public Shared Function Translate(ByVal sJet As String) As JetSql
            Dim oJet As New JetSql
            Dim sb As New Text.StringBuilder
            Dim sFirst As String = "", sPrev As String = "", sPrev2 As String = ""
            Dim insertColumns As List(Of String) = Nothing
            Dim iDepth As Integer = 0
            Dim iValue As Integer = -1
            Dim bValues As Boolean = False
            Dim i As Integer = 0

            While i < sJet.Length
                Dim c As Char = sJet(i)
                Dim j As Integer = i + 1
                Dim sToken As String = c

                If Char.IsWhiteSpace(c) Then
                    sb.Append(c)
                    i = j
                    Continue While
                ElseIf c = "'"c Then
                    ' A doubled quote stays inside the text.
                    Do While j < sJet.Length
                        If sJet(j) = "'"c Then
                            If j + 1 < sJet.Length AndAlso sJet(j + 1) = "'"c Then j += 1 Else Exit Do
                        End If
                        j += 1
                    Loop
                    j += 1
                    sToken = sJet.Substring(i, j - i)
                    sb.Append(sToken)
                ElseIf c = "#"c Then
                    j = sJet.IndexOf("#"c, j) + 1
                    ' Jet reads a #…# literal as a Date value. Here it becomes quoted yyyy-MM-dd
                    ' HH:mm:ss text, so SQLite compares it as text, and the order matches date
                    ' order only when the column holds text in that same form.
                    sb.Append("'" & ToJetDate(sJet.Substring(i + 1, j - i - 2)) & "'")
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "["c Then
                    Do While j < sJet.Length AndAlso (Char.IsLetterOrDigit(sJet(j)) OrElse "_.[]".IndexOf(sJet(j)) >= 0)
                        j += 1
                    Loop
                    sToken = sJet.Substring(i, j - i)
                    If sFirst = "" Then sFirst = sToken.ToUpperInvariant
                    Select Case sToken.ToUpperInvariant
                        Case "TRUE" : sb.Append("-1")
                        Case "FALSE" : sb.Append("0")
                        Case "VALUES"
                            bValues = True
                            sb.Append(sToken)
                        Case "INTO"
                            If sFirst = "SELECT" Then
                                Do While Char.IsWhiteSpace(sJet(j))
                                    j += 1
                                Loop
                                Dim k As Integer = j
                                Do While k < sJet.Length AndAlso Not Char.IsWhiteSpace(sJet(k))
                                    k += 1
                                Loop
                                ' Jet's SELECT … INTO creates the named table itself. Here the
                                ' INTO keyword and the table name are left out of Sql, so Sql is
                                ' only the SELECT, and IntoTable alone carries the target name.
                                oJet.IntoTable = sJet.Substring(j, k - j).Trim("["c, "]"c)
                                j = k
                            Else
                                sb.Append(sToken)
                            End If
                        Case Else
                            sb.Append(sToken)
                            If insertColumns IsNot Nothing AndAlso iDepth = 1 AndAlso iValue < 0 Then insertColumns.Add(sToken)
                    End Select
                ElseIf "<>=".IndexOf(c) >= 0 Then
                    Do While j < sJet.Length AndAlso "<>=".IndexOf(sJet(j)) >= 0
                        j += 1
                    Loop
                    sToken = sJet.Substring(i, j - i)
                    sb.Append(sToken)
                ElseIf c = "?"c Then
                    Dim sColumn As String = Nothing
                    If iValue >= 0 AndAlso iValue < insertColumns.Count Then
                        sColumn = insertColumns(iValue)
                    ElseIf COMPARISONS.Contains(" " & sPrev & " ") Then
                        sColumn = sPrev2
                    End If
                    If sColumn IsNot Nothing Then sColumn = sColumn.Substring(sColumn.LastIndexOf("."c) + 1).Trim("["c, "]"c)
                    sb.Append("@p" & oJet.MarkerColumns.Count)
                    oJet.MarkerColumns.Add(sColumn)
                Else
                    ' The first list of an INSERT names the columns; the one after VALUES holds
                    ' the values in the same order.
                    If c = "("c Then
                        iDepth += 1
                        If iDepth = 1 AndAlso sFirst = "INSERT" Then
                            If insertColumns Is Nothing Then
                                insertColumns = New List(Of String)
                            ElseIf bValues Then
                                iValue = 0
                            End If
                        End If
                    ElseIf c = ")"c Then
                        iDepth -= 1
                    ElseIf c = ","c AndAlso iDepth = 1 AndAlso iValue >= 0 Then
                        iValue += 1
                    End If
                    sb.Append(c)
                End If

                sPrev2 = sPrev
                sPrev = sToken
                i = j
            End While

            oJet.Sql = sb.ToString
            Return oJet
        End Function
    End Class

End Namespace
