' Stand-in for the Access database engine (System.Data.OleDb / ADOX) over SQLite: command, parameters
' and reader. The Jet SQL the program issues is turned into SQLite SQL before it runs.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Class OleDbCommand
        Implements IDisposable

        Friend Property CommandText As String
        Friend Property Connection As OleDbConnection
        Friend ReadOnly Property Parameters As New OleDbParameterCollection

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Friend Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Friend Function ExecuteReader() As OleDbDataReader
            Dim cmd As SqliteCommand = ToSqlite()
            Return New OleDbDataReader(cmd, cmd.ExecuteReader())
        End Function

        Friend Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>The SQLite command for this Jet command: "?" become @p0, @p1 ... bound in order.</summary>
        Private Function ToSqlite() As SqliteCommand
            Dim cmd As New SqliteCommand(JetToSqlite(CommandText), Connection.Sqlite)
            For i As Integer = 0 To Parameters.Count - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i, Parameters(i).Value))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Jet SQL to SQLite SQL. Outside quoted strings and [names]: "?" becomes @p0, @p1 ...;
        ''' "COUNTER PRIMARY KEY" (an autonumber key) becomes "INTEGER PRIMARY KEY AUTOINCREMENT".
        ''' Jet reads the date strings the program writes ('dd MMM yyyy HH:mm:ss') into DATETIME
        ''' columns; they become 'yyyy-MM-dd HH:mm:ss', the form SQLite sorts and reads back as dates.
        ''' The rest is the same in both (Jet type names such as TEXT(n), FLOAT, DATETIME are SQLite
        ''' type names too; [names]; SELECT DISTINCT(f); ALTER TABLE t ADD f type).
        ''' </summary>
        Friend Shared Function JetToSqlite(ByVal sql As String) As String
            Dim sb As New StringBuilder
            Dim plain As New StringBuilder
            Dim iParam As Integer = 0
            Dim i As Integer = 0
            Do While i < sql.Length
                Dim c As Char = sql(i)
                If c = "'"c OrElse c = "["c Then
                    sb.Append(Regex.Replace(plain.ToString(), "\bCOUNTER\s+PRIMARY\s+KEY\b", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase))
                    plain.Clear()
                    Dim j As Integer = i + 1
                    If c = "["c Then
                        j = sql.IndexOf("]"c, j)
                        If j < 0 Then j = sql.Length - 1
                        sb.Append(sql, i, j - i + 1)
                    Else
                        ' a quoted string ends at a ' that is not doubled
                        Do While j < sql.Length
                            If sql(j) = "'"c Then
                                If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 1 Else Exit Do
                            End If
                            j += 1
                        Loop
                        If j >= sql.Length Then j = sql.Length - 1
                        Dim sText As String = sql.Substring(i + 1, Math.Max(j - i - 1, 0))
                        Dim d As DateTime
                        If DateTime.TryParseExact(sText, "dd MMM yyyy HH:mm:ss", CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then
                            sb.Append("'" & d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'")
                        Else
                            sb.Append(sql, i, j - i + 1)
                        End If
                    End If
                    i = j + 1
                Else
                    If c = "?"c Then
                        plain.Append("@p" & iParam)
                        iParam += 1
                    Else
                        plain.Append(c)
                    End If
                    i += 1
                End If
            Loop
            sb.Append(Regex.Replace(plain.ToString(), "\bCOUNTER\s+PRIMARY\s+KEY\b", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase))
            Return sb.ToString()
        End Function
    End Class

    Friend Class OleDbParameter
        Friend Property ParameterName As String
        Friend Property Value As Object

        Friend Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>Parameters bind by position, as OleDb binds "?" placeholders.</summary>
    Friend Class OleDbParameterCollection
        Private ReadOnly pList As New List(Of OleDbParameter)

        Friend Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim p As New OleDbParameter(parameterName, value)
            pList.Add(p)
            Return p
        End Function

        Friend ReadOnly Property Count As Integer
            Get
                Return pList.Count
            End Get
        End Property

        Default Friend ReadOnly Property Item(ByVal index As Integer) As OleDbParameter
            Get
                Return pList(index)
            End Get
        End Property
    End Class

    Friend Class OleDbDataReader
        Private ReadOnly cmd As SqliteCommand
        Private ReadOnly rdr As SqliteDataReader

        Friend Sub New(ByVal command As SqliteCommand, ByVal reader As SqliteDataReader)
            cmd = command
            rdr = reader
        End Sub

        Friend ReadOnly Property HasRows As Boolean
            Get
                Return rdr.HasRows
            End Get
        End Property

        Default Friend ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return rdr.GetValue(ordinal)
            End Get
        End Property

        Friend Function Read() As Boolean
            Return rdr.Read()
        End Function

        Friend Sub Close()
            rdr.Close()
            cmd.Dispose()
        End Sub
    End Class

End Namespace
