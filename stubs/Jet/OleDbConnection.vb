' Stand-in for the Access database engine (System.Data.OleDb / ADOX) over SQLite: the connection.
' A Jet connection string's Data Source names the database file; a .mdb file is a SQLite file.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Implements IDisposable

        Private ReadOnly sDataSource As String
        Private ReadOnly cSqlite As SqliteConnection

        Friend Sub New(ByVal connectionString As String)
            sDataSource = DataSourceOf(connectionString)
            Dim csb As New SqliteConnectionStringBuilder
            csb.DataSource = FileOf(connectionString)
            csb.FailIfMissing = True    ' as Jet: opening a database that does not exist fails
            cSqlite = New SqliteConnection(csb.ConnectionString)
        End Sub

        ''' <summary>The Data Source as the connection string gives it.</summary>
        Friend ReadOnly Property DataSource() As String
            Get
                Return sDataSource
            End Get
        End Property

        Friend ReadOnly Property State() As ConnectionState
            Get
                Return cSqlite.State
            End Get
        End Property

        Friend ReadOnly Property Sqlite() As SqliteConnection
            Get
                Return cSqlite
            End Get
        End Property

        Friend Sub Open()
            cSqlite.Open()
        End Sub

        Friend Sub Close()
            cSqlite.Close()
        End Sub

        Friend Sub Dispose() Implements IDisposable.Dispose
            cSqlite.Dispose()
        End Sub

        ''' <summary>
        ''' Tables: restrictions are catalog, schema, table name, table type; rows carry TABLE_NAME and
        ''' TABLE_TYPE ("TABLE", "VIEW", or "SYSTEM TABLE" for SQLite's own tables).
        ''' Columns: restrictions are catalog, schema, table name, column name; rows carry TABLE_NAME,
        ''' COLUMN_NAME and ORDINAL_POSITION, in column order.
        ''' </summary>
        Friend Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Dim sTable As String = Restriction(restrictions, 2)
            Dim tbl As New DataTable
            If schema = OleDbSchemaGuid.Tables Then
                tbl.TableName = "Tables"
                For Each sCol As String In New String() {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE"}
                    tbl.Columns.Add(sCol, GetType(String))
                Next
                Dim sType As String = Restriction(restrictions, 3)
                Using cmd As New SqliteCommand("SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') ORDER BY name", cSqlite)
                    Using rdr As SqliteDataReader = cmd.ExecuteReader()
                        Do While rdr.Read()
                            Dim sName As String = rdr.GetString(0)
                            Dim sTblType As String = "TABLE"
                            If rdr.GetString(1) = "view" Then
                                sTblType = "VIEW"
                            ElseIf sName.StartsWith("sqlite_", StringComparison.OrdinalIgnoreCase) Then
                                sTblType = "SYSTEM TABLE"
                            End If
                            If (sTable Is Nothing OrElse String.Equals(sTable, sName, StringComparison.OrdinalIgnoreCase)) AndAlso _
                               (sType Is Nothing OrElse sType = sTblType) Then
                                tbl.Rows.Add(Nothing, Nothing, sName, sTblType)
                            End If
                        Loop
                    End Using
                End Using
            ElseIf schema = OleDbSchemaGuid.Columns Then
                tbl.TableName = "Columns"
                For Each sCol As String In New String() {"TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME"}
                    tbl.Columns.Add(sCol, GetType(String))
                Next
                tbl.Columns.Add("ORDINAL_POSITION", GetType(Long))
                Dim sColumn As String = Restriction(restrictions, 3)
                For Each pTbl As DataRow In GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, sTable, Nothing}).Rows
                    Dim sName As String = CStr(pTbl("TABLE_NAME"))
                    Using cmd As New SqliteCommand("PRAGMA table_info(""" & sName.Replace("""", """""") & """)", cSqlite)
                        Using rdr As SqliteDataReader = cmd.ExecuteReader()
                            Do While rdr.Read()
                                Dim sColName As String = CStr(rdr("name"))
                                If sColumn Is Nothing OrElse String.Equals(sColumn, sColName, StringComparison.OrdinalIgnoreCase) Then
                                    tbl.Rows.Add(Nothing, Nothing, sName, sColName, CLng(rdr("cid")) + 1)
                                End If
                            Loop
                        End Using
                    End Using
                Next
            Else
                Throw New ArgumentException("Schema rowset not supported by the Jet stand-in: " & schema.ToString())
            End If
            Return tbl
        End Function

        Private Shared Function Restriction(ByVal restrictions As Object(), ByVal i As Integer) As String
            If restrictions Is Nothing OrElse restrictions.Length <= i OrElse restrictions(i) Is Nothing OrElse IsDBNull(restrictions(i)) Then Return Nothing
            Return CStr(restrictions(i))
        End Function

        ''' <summary>The value of "Data Source" in a connection string such as
        ''' "Provider=Microsoft.Jet.OLEDB.4.0;Data Source =C:\x\y.mdb".</summary>
        Friend Shared Function DataSourceOf(ByVal connectionString As String) As String
            For Each sPart As String In connectionString.Split(";"c)
                Dim iEq As Integer = sPart.IndexOf("="c)
                If iEq > 0 AndAlso String.Equals(sPart.Substring(0, iEq).Trim(), "Data Source", StringComparison.OrdinalIgnoreCase) Then
                    Return sPart.Substring(iEq + 1).Trim()
                End If
            Next
            Throw New ArgumentException("The connection string names no Data Source: " & connectionString)
        End Function

        ''' <summary>The database file of a connection string, with Windows "\" mapped to the local separator.</summary>
        Friend Shared Function FileOf(ByVal connectionString As String) As String
            Return DataSourceOf(connectionString).Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Class

    Friend NotInheritable Class OleDbSchemaGuid
        Friend Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
        Friend Shared ReadOnly Columns As New Guid("c8b52214-5cf3-11ce-ade5-00aa0044773d")
    End Class

End Namespace
