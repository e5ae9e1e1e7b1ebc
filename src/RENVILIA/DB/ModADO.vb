' Creates and inspects Jet database files through OLE DB and ADOX. It can create an empty database
' file, create a table that holds only an autonumber primary key, check for a table or a column,
' and add a column when it is absent. Each method opens its own connection from the file path and
' disposes of it before returning, so calls share no state other than the global G_ERROR and
' G_DEBUG flags. The natural order of calls is database, then table, then columns. On failure each
' method sets G_ERROR; with G_DEBUG set, the error is shown and the method returns normally,
' otherwise the exception is rethrown.
Namespace RENVILIA.DB
Module ModADO
    'ADO FUNCTIONS
    'Need to add reference to 'Microsoft ADO Ext. 2.7 for  DDL and Security'
    'using the Project References dialog.
#Region "I/O Functions"
    ''' <summary>
    ''' Creates an empty database file at FileName through the ADOX catalog. The result is True
    ''' whenever the method returns, including after a shown error in debug mode, so a caller that
    ''' needs to detect failure reads G_ERROR.
    ''' </summary>
    Friend Function ADOCreateDatabase(ByVal FileName As String) As Boolean
        Dim cat As ADOX.Catalog = New ADOX.Catalog
        Dim ConnectionString As String
        'Version for 32-bit applications ONLY
        ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                   "Data Source=" & FileName

        Try
            cat.Create(ConnectionString)
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' The ADOX catalog is a COM object, so it is released explicitly here whether or not
            ' Create succeeded.
            ReleaseCOMObject(cat)
            cat = Nothing
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Creates TableName with a single column, sPrimKeyName (RECID by default), typed COUNTER so
    ''' that Jet numbers rows automatically and uses it as the primary key. Further columns are
    ''' added afterwards, for example with ADOColumnCheckExistsAdd. The names are placed into the
    ''' SQL text exactly as given.
    ''' </summary>
    Friend Function ADOCreateTable(ByVal FileName As String, ByVal TableName As String, Optional ByVal sPrimKeyName As String = "RECID") As Boolean
        Dim cnAccess As OleDb.OleDbConnection
        Dim cmdCreateTable As OleDb.OleDbCommand
        Dim ConnectionString As String
        Dim CreateTableQuery As String
        Dim ex As System.Exception
        ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
               "Data Source=" & FileName

        ' With TableName Sites and the default key this yields CREATE TABLE Sites (RECID COUNTER
        ' PRIMARY KEY).
        CreateTableQuery = "CREATE TABLE " & TableName & " (" & sPrimKeyName & " COUNTER PRIMARY KEY)"

        cnAccess = New OleDb.OleDbConnection(ConnectionString)
        cmdCreateTable = New OleDb.OleDbCommand(CreateTableQuery, cnAccess)
        Try
            cnAccess.Open()
            cmdCreateTable.ExecuteNonQuery()
            cnAccess.Close()
        Catch ex
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' The connection and command are both created before the Try, so neither is null here;
            ' disposing of the connection also closes it if an error left it open.
            If Not (cnAccess Is Nothing) Then
                cnAccess.Dispose()
                cnAccess = Nothing
            End If
            If Not (cmdCreateTable Is Nothing) Then
                cmdCreateTable.Dispose()
                cmdCreateTable = Nothing
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the schema lists a row for TableName. The restriction array is
    ''' catalog, schema, table name and table type, and the type TABLE leaves out views and system
    ''' tables.
    ''' </summary>
    Friend Function ADOTableExists(ByVal FileName As String, ByVal TableName As String) As Boolean
        Dim DbConn As OleDb.OleDbConnection = New OleDb.OleDbConnection("PROVIDER=Microsoft.Jet.OLEDB.4.0;Data Source =" & FileName)
        Dim Schema As System.Data.DataTable = Nothing
        ADOTableExists = False
        Try
            DbConn.Open()
            Schema = DbConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, TableName, "TABLE"})
            DbConn.Close()
            If Schema.Rows.Count > 0 Then
                ADOTableExists = True
            End If
        Catch ex As System.Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If Not (DbConn Is Nothing) Then
                DbConn.Dispose()
                DbConn = Nothing
            End If
            If Not (Schema Is Nothing) Then
                Schema.Dispose()
                Schema = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the column list of TableName from the schema and compares each COLUMN_NAME with
    ''' ColumnName using the VB string = operator, so the match follows the project's Option Compare
    ''' setting. A table that does not exist gives an empty list and hence False.
    ''' </summary>
    Friend Function ADOColumnExists(ByVal FileName As String, ByVal TableName As String, ByVal ColumnName As String) As Boolean
        Dim DbConn As OleDb.OleDbConnection = New OleDb.OleDbConnection("PROVIDER=Microsoft.Jet.OLEDB.4.0;Data Source =" & FileName)
        Dim Schema As System.Data.DataTable = Nothing
        Dim n As Int32
        ADOColumnExists = False
        Try
            DbConn.Open()
            Schema = DbConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, TableName, Nothing})
            For n = 0 To Schema.Rows.Count - 1
                If ColumnName = Schema.Rows(n)("COLUMN_NAME").ToString() Then
                    ADOColumnExists = True
                    Exit For
                End If
            Next
            DbConn.Close()
        Catch ex As System.Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If Not (DbConn Is Nothing) Then
                DbConn.Dispose()
                DbConn = Nothing
            End If
            If Not (Schema Is Nothing) Then
                Schema.Dispose()
                Schema = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds ColumnName to TableName unless it already exists, using one connection for both the
    ''' lookup and the ALTER TABLE. Returns True when the column was already present and False when
    ''' it has just been added, so the result reports prior existence rather than success.
    ''' </summary>
    Friend Function ADOColumnCheckExistsAdd(ByVal FileName As String, ByVal TableName As String, ByVal ColumnName As String, ByVal ColumnDataType As String) As Boolean
        Dim DbConn As OleDb.OleDbConnection = New OleDb.OleDbConnection("PROVIDER=Microsoft.Jet.OLEDB.4.0;Data Source =" & FileName)
        Dim Schema As System.Data.DataTable = Nothing
        Dim n As Int32
        Dim cmdAddCol As OleDb.OleDbCommand
        Dim alterCmdText As String
        Dim ex As System.Exception
        ADOColumnCheckExistsAdd = False
        Try
            DbConn.Open()
            Schema = DbConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, TableName, Nothing})
            For n = 0 To Schema.Rows.Count - 1
                If ColumnName = Schema.Rows(n)("COLUMN_NAME").ToString() Then
                    ADOColumnCheckExistsAdd = True
                    Exit For
                End If
            Next
            If ADOColumnCheckExistsAdd = False Then
                'Add column
                'ALTER TABLE [ Matrix2 ] ADD ConnMtxStdDev INTEGER
                alterCmdText = "ALTER TABLE " & TableName & " ADD " & ColumnName & " " & ColumnDataType
                ' ColumnDataType is Jet type text placed after the column name; for example,
                ' Sites, Height and DOUBLE give ALTER TABLE Sites ADD Height DOUBLE.
                cmdAddCol = New OleDb.OleDbCommand(alterCmdText, DbConn)
                cmdAddCol.ExecuteNonQuery()
            End If
            DbConn.Close()
        Catch ex
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If Not (DbConn Is Nothing) Then
                DbConn.Dispose()
                DbConn = Nothing
            End If
            If Not (Schema Is Nothing) Then
                Schema.Dispose()
                Schema = Nothing
            End If
        End Try
    End Function
#End Region
End Module
End Namespace
