' Wraps an OleDb connection to an Access database file opened through the Jet 4.0 provider.
' ConnectAccess must run first, because it alone creates the connection. Each query method opens
' the connection if it is closed, reads schema information or runs SQL, and closes it again in
' Finally, so no connection stays open between calls. On failure, the methods either show the
' error when G_DEBUG is set and return whatever was built, or rethrow. Most of them also set
' G_ERROR. Results are a table name list, an HTML-style summary, the distinct values of a field,
' and a located time series for one ID.
Imports System.Data.OleDb
Imports System.IO

Namespace RENVILIA.DB
Friend Class UTADO
    Inherits BTProgressMonitor
    ''' <summary>
    ''' Cn stays Nothing until ConnectAccess finds the file. A query made before that fails on
    ''' Cn.State inside its Try block and goes through the same error handling.
    ''' </summary>
    Private Cn As OleDbConnection

    Friend Sub New()
    End Sub

    Friend Sub ConnectAccess(ByVal DataSource As String)
        If File.Exists(DataSource) Then
            ' The connection is only created here; it is opened lazily by each query method.
            Cn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DataSource & ";")
        Else
            ' When the file is missing, Cn keeps whatever it held before, either Nothing or an
            ' earlier connection.
            MsgLog.AddMessage("Database does not exist.", SEMessageType.mtError)
        End If
    End Sub

    Friend Function TableList() As String()
        Dim Tbl As DataTable
        Dim i As Integer
        Dim TName() As String = {}

        Try
            If Cn.State = ConnectionState.Closed Then Cn.Open()
            ' With no restrictions, the schema table lists every table kind the provider reports,
            ' unlike the "TABLE" filter used in DBSummary.
            Tbl = Cn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
            ' Zero rows gives ReDim TName(-1), an empty array, so the caller gets no names rather
            ' than Nothing.
            ReDim TName(Tbl.Rows.Count - 1)
            For i = 0 To Tbl.Rows.Count - 1
                TName(i) = CStr(Tbl.Rows(i)("TABLE_NAME"))
            Next i
        Catch ex As Exception
            ' In debug mode the exception is shown and execution continues to the Return.
            ' Otherwise it is rethrown after Finally runs.
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            If Cn IsNot Nothing AndAlso Cn.State & ConnectionState.Open Then Cn.Close()
        End Try
        Return TName
    End Function

    Friend Function DBSummary() As String
        Dim i, j As Integer
        Dim tSummary As String = ""
        Dim FldNme As String
        Dim ErrTName As Boolean
        Dim ErrFName As Boolean

        Try
            If Cn.State = ConnectionState.Closed Then Cn.Open()
            ' The restriction order is catalog, schema, table name, table type. "TABLE" keeps user
            ' tables only.
            Dim Tbl As DataTable = Cn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            Dim TblNme As String = ""
            Dim NbrTbls As Integer = Tbl.Rows.Count
            Dim NbrRecs As Integer = 0
            Dim Cmd As New OleDbCommand
            ErrTName = False : ErrFName = False

            Cmd.Connection = Cn
            ' Lines are separated with <br>, so the summary is meant for HTML display.
            tSummary = "Database: " & Cn.DataSource & "<br>Table count: " & NbrTbls & "<br><br>"
            For i = 0 To Tbl.Rows.Count - 1
                TblNme = CStr(Tbl.Rows(i)("Table_Name"))
                ' IndexOf > 0 flags a space anywhere after the first character. The warnings are
                ' emitted once, after every table has been examined.
                If TblNme.IndexOf(" ") > 0 Then ErrTName = True
                ' Putting the table name third restricts the column list to this table only.
                Dim Col As DataTable = Cn.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, TblNme, Nothing})
                ' Brackets let table names containing spaces work in the count query.
                Cmd.CommandText = "SELECT COUNT(*) FROM [" & TblNme & "]"
                NbrRecs = CInt(Cmd.ExecuteScalar)
                tSummary = tSummary & "Table: " & TblNme & "<br>Record count: " & NbrRecs & "<br>Field count: " & Col.Rows.Count & "<br>Fields: "
                For j = 0 To Col.Rows.Count - 1
                    FldNme = Col.Rows(j)("Column_Name").ToString
                    If FldNme.IndexOf(" ") > 0 Then ErrFName = True
                    tSummary = tSummary & FldNme & ", "
                Next
                ' Cuts the trailing ", " after the last field. For a table with no columns it cuts
                ' ": " from "Fields: " instead.
                tSummary = tSummary.Substring(0, tSummary.Length - 2) & "<br><br>"
                Col = Nothing
            Next
            If ErrTName Then MsgLog.AddMessage("Table names with spaces were detected. It is strongly recommended that you avoid the use of spaces in table names.", SEMessageType.mtWarning)
            If ErrFName Then MsgLog.AddMessage("Column names with spaces were detected. It is strongly recommended that you avoid the use of spaces in column names.", SEMessageType.mtWarning)
            Cmd = Nothing : Tbl = Nothing
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            If Cn IsNot Nothing AndAlso Cn.State & ConnectionState.Open Then Cn.Close()
        End Try
        Return tSummary
    End Function

    Friend Function UniqueValueList(ByVal TableName As String, ByVal FieldName As String) As String()
        Dim i As Integer
        Dim sList() As String = Nothing

        Try
            If Cn.State = ConnectionState.Closed Then Cn.Open()
            Dim Cmd As New OleDbCommand
            Cmd.Connection = Cn
            ' DISTINCT returns one row per value. A Null value comes back as DBNull, which
            ' ToString turns into an empty string.
            Cmd.CommandText = "SELECT DISTINCT(" & FieldName & ") FROM " & TableName
            Dim Rdr As OleDbDataReader = Cmd.ExecuteReader
            If Rdr.HasRows Then
                ' Starts with 51 slots and grows by 50 whenever they are full.
                ReDim sList(50)
                i = 0
                Do While Rdr.Read
                    If i > sList.GetUpperBound(0) Then ReDim Preserve sList(sList.GetUpperBound(0) + 50)
                    sList(i) = Rdr(0).ToString
                    i += 1
                Loop
                ' An empty result is returned as Nothing, not as an empty array, so callers must
                ' test for Nothing.
                If i = 0 Then
                    sList = Nothing
                Else
                    ' Trims the array to the rows actually read: 3 values leave an upper bound of
                    ' 2.
                    ReDim Preserve sList(i - 1)
                End If
            Else
                sList = Nothing
            End If
            Rdr.Close()
            Rdr = Nothing
            Cmd = Nothing
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            If Cn IsNot Nothing AndAlso Cn.State & ConnectionState.Open Then Cn.Close()
        End Try
        Return sList
    End Function

    Friend Function GetLocationTimeSeries(ByVal TableName As String, ByVal UIDField As String, ByVal UID As String, ByVal XField As String, ByVal YField As String, ByVal DateTimeField As String, Optional ByVal UIDFieldIsText As Boolean = False, Optional ByVal WeightField As String = "") As Geometry.UTLocationTimeSeriesData
        Dim TimeSeries As New Geometry.UTLocationTimeSeriesData

        Try
            If Cn.State = ConnectionState.Closed Then Cn.Open()
            Dim Cmd As New OleDbCommand
            Cmd.Connection = Cn
            ' The four texts differ only in whether the weight column is selected. The ID is
            ' always bound through the "?" parameter, and UIDFieldIsText decides only its type.
            If UIDFieldIsText Then
                'If the ID field is text the UID is passed as a text parameter
                If WeightField = "" Then
                    Cmd.CommandText = "SELECT " & _
                                        XField & ", " & _
                                        YField & ", " & _
                                        DateTimeField & " FROM " & _
                                        TableName & " WHERE " & _
                                        UIDField & "=? ORDER BY " & _
                                        DateTimeField
                Else
                    Cmd.CommandText = "SELECT " & _
                    XField & ", " & _
                    YField & ", " & _
                    DateTimeField & ", " & _
                    WeightField & " FROM " & _
                    TableName & " WHERE " & _
                    UIDField & "=? ORDER BY " & _
                    DateTimeField
                End If
            Else
                If WeightField = "" Then
                    Cmd.CommandText = "SELECT " & _
                                    XField & ", " & _
                                    YField & ", " & _
                                    DateTimeField & " FROM " & _
                                    TableName & " WHERE " & _
                                    UIDField & "=? ORDER BY " & _
                                    DateTimeField
                Else
                    Cmd.CommandText = "SELECT " & _
                                    XField & ", " & _
                                    YField & ", " & _
                                    DateTimeField & ", " & _
                                    WeightField & " FROM " & _
                                    TableName & " WHERE " & _
                                    UIDField & "=? ORDER BY " & _
                                    DateTimeField
                End If
            End If
            If UIDFieldIsText Then
                Cmd.Parameters.AddWithValue("?", UID)
            Else
                ' A non-numeric UID makes CDbl throw, which the Catch handles.
                Cmd.Parameters.AddWithValue("?", CDbl(UID))
            End If
            Dim Rdr As OleDbDataReader = Cmd.ExecuteReader
            ' UniqueID is set even when no rows match, so an empty series still carries its ID.
            TimeSeries.UniqueID = UID
            If WeightField = "" Then 'Not a weighted time series
                Do While Rdr.Read
                    ' Column positions follow the SELECT order X, Y, date-time, weight. Rows
                    ' arrive sorted by the date-time field, so points are added chronologically,
                    ' and unweighted rows get weight 1.
                    TimeSeries.AddCoordinate(CDbl(Rdr(0)), CDbl(Rdr(1)), CDate(Rdr(2)), 1)
                Loop
            Else
                Do While Rdr.Read
                    TimeSeries.AddCoordinate(CDbl(Rdr(0)), CDbl(Rdr(1)), CDate(Rdr(2)), CDbl(Rdr(3)))
                Loop
            End If
            Rdr.Close()
            Rdr = Nothing
            Cmd = Nothing
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            If Cn IsNot Nothing AndAlso Cn.State & ConnectionState.Open Then Cn.Close()
        End Try
        ' After an error in debug mode, the series is returned with whatever points were added
        ' before the failure.
        Return TimeSeries
    End Function
End Class
End Namespace
