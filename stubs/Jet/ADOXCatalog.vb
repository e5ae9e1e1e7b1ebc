' Stand-in for the Access database engine (System.Data.OleDb / ADOX) over SQLite: ADOX.Catalog, which
' creates a new, empty database file (a SQLite file, whatever its extension).
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.ADOX

    Friend Class Catalog
        ''' <summary>Creates the database named by the connection string's Data Source; as Jet, fails if
        ''' the file already exists.</summary>
        Friend Sub Create(ByVal connectionString As String)
            Dim sFile As String = Global.System.Data.OleDb.OleDbConnection.FileOf(connectionString)
            If File.Exists(sFile) Then Throw New IOException("Database already exists: " & sFile)
            SqliteConnection.CreateFile(sFile)
        End Sub
    End Class

End Namespace
