' Copies timestamped point fixes for tracked agents from an ArcGIS table into a Jet (Access)
' table, then derives movement values for each fix. Callers first set the input table, output
' database and table, field names and projection files, then call ImportRecords. ImportRecords
' checks the settings, creates the database, table and columns it needs, and issues one INSERT per
' input row; for lat/lon input it also projects each point. CalculateMovementParameters then reads
' only the output table back, ordered by agent and date, and writes forward and backward
' intervals, step length, turn angle and rate to each row, with -999 where a neighbour is lacking.
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports GardaTia.RENVILIA.DB

Namespace RENVILIA.AOAnalysis
    Friend Class LTSUpdateDB
        Inherits BTProgressMonitor

        ''' <summary>
        ''' Source of the input rows. ImportRecords uses its Table for field lookups and types, its
        ''' RowCount for progress and its GetCursor for the rows themselves.
        ''' </summary>
        Private TI As UTTableInterface

        ''' <summary>
        ''' Path of the Access database. ImportRecords creates the file when it is missing, and both
        ''' methods open Jet connections to it.
        ''' </summary>
        Private sOutDB As String = ""
        Private sOutTable As String = ""

        ''' <summary>
        ''' Input field names, which keep these defaults until SetInputFields replaces them. An
        ''' empty time field name means the date field alone carries the timestamp.
        ''' </summary>
        Private sInFldAgentID As String = "AGENTID"
        Private sInFldDate As String = "DATE"
        Private sInFldTime As String = "TIME"
        Private sInFldX As String = "X"
        Private sInFldY As String = "Y"
        ''' <summary>
        ''' True when input X and Y are longitude and latitude. The raw values then go to the LON
        ''' and LAT columns, and the projected values go to X and Y.
        ''' </summary>
        Private bInLatLon As Boolean = True

        ''' <summary>
        ''' Names of extra input fields, each copied to an output column of the same name. Nothing
        ''' or an empty array means there are none.
        ''' </summary>
        Private sOtherFlds() As String

        ''' <summary>
        ''' Output field names. ImportRecords passes sFldRecID only when it creates the table and
        ''' never writes it, while CalculateMovementParameters uses it to address each row in its
        ''' UPDATEs.
        ''' </summary>
        Private sFldRecID As String = "RECID"
        Private sFldAgentID As String = "AGENTID"
        Private sFldDate As String = "LOCDATE"
        Private sFldLAT As String = "LAT"
        Private sFldLON As String = "LON"
        Private sFldX As String = "X"
        Private sFldY As String = "Y"

        ''' <summary>
        ''' Paths of PRJ files, used only when bInLatLon is True, to build the source and target
        ''' spatial references for each point.
        ''' </summary>
        Private sInPRJFile As String
        Private sOutPRJFile As String

        ''' <summary>
        ''' Decides whether agent IDs are quoted in the SQL, and whether the output column is
        ''' TEXT(AgentIDFldLength) or INTEGER.
        ''' </summary>
        Private bAgentIDFldIsString As Boolean = False
        Private AgentIDFldLength As Integer = 30

        Friend WriteOnly Property InputTableInterface() As UTTableInterface
            Set(ByVal value As UTTableInterface)
                ' Nothing is ignored, so an earlier table interface stays in place.
                If value Is Nothing = False Then TI = value
            End Set
        End Property

        Friend WriteOnly Property OutputAccessDB() As String
            Set(ByVal value As String)
                sOutDB = value
            End Set
        End Property

        Friend WriteOnly Property OutputTableName() As String
            Set(ByVal value As String)
                sOutTable = value
            End Set
        End Property

        ''' <summary>
        ''' Only a starting value: ImportRecords replaces it when the agent ID field is an integer
        ''' or a string.
        ''' </summary>
        Friend WriteOnly Property AgentIDFldIsString() As Boolean
            Set(ByVal value As Boolean)
                bAgentIDFldIsString = value
            End Set
        End Property

        Friend WriteOnly Property ProjectionFileInput() As String
            Set(ByVal value As String)
                sInPRJFile = value
            End Set
        End Property

        Friend WriteOnly Property ProjectionFileOutput() As String
            Set(ByVal value As String)
                sOutPRJFile = value
            End Set
        End Property


        ''' <summary>
        ''' The names are looked up only when ImportRecords runs, so a wrong name is reported then
        ''' and not here.
        ''' </summary>
        Friend Sub SetInputFields(ByVal FldAgentID As String, ByVal FldDate As String, ByVal FldTime As String, _
                                  ByVal FldX As String, ByVal FldY As String, ByVal IsLatLon As Boolean)
            sInFldAgentID = FldAgentID
            sInFldDate = FldDate
            sInFldTime = FldTime
            sInFldX = FldX
            sInFldY = FldY
            bInLatLon = IsLatLon
        End Sub


        ''' <summary>
        ''' These names serve the INSERT in ImportRecords and also the SELECT and UPDATE statements
        ''' in CalculateMovementParameters, so both calls must see the same values.
        ''' </summary>
        Friend Sub SetOutputFields(ByVal FldRecID As String, ByVal FldAgentID As String, ByVal FldDate As String, ByVal FldX As String, ByVal FldY As String, ByVal FldLat As String, ByVal FldLon As String)
            sFldRecID = FldRecID
            sFldAgentID = FldAgentID
            sFldDate = FldDate
            sFldX = FldX
            sFldY = FldY
            sFldLAT = FldLat
            sFldLON = FldLon
        End Sub

        ''' <summary>
        ''' The array reference is stored, not copied, so later changes the caller makes to its
        ''' elements show up in the import.
        ''' </summary>
        Friend Sub SetOtherInputFieldsToRetain(ByRef FieldNameArray() As String)
            sOtherFlds = FieldNameArray
        End Sub


        ''' <summary>
        ''' Returns 0 on any setup failure. Otherwise it returns the counter l, which starts at 1
        ''' and goes up after each inserted row, so a full run over 200 rows returns 201.
        ''' </summary>
        Friend Function ImportRecords() As Integer
            Dim l As Integer

            Dim FldIndex_Other() As Integer = New Integer() {}
            Dim FldTyp_Other() As String = New String() {}

            ' Only this check sets ErrorCode. The later setup failures just log a message and
            ' return 0.
            If TI Is Nothing OrElse TI.Table Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The input table has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            If sOutDB = "" Then
                MsgLog.AddMessage("The output Access database has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            If sOutTable = "" Then
                MsgLog.AddMessage("The output table name has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If


            ' A missing database is created, then checked for again, so a failed creation stops
            ' here rather than at the first connection.
            If System.IO.File.Exists(sOutDB) = False Then
                ModADO.ADOCreateDatabase(sOutDB)
                If System.IO.File.Exists(sOutDB) = False Then
                    MsgLog.AddMessage("Could not create output Access database. Please check the filename and folder permissions.", SEMessageType.mtError)
                    Return 0
                End If
            End If

            ' An existing table is reused, and the new rows are appended to whatever it already
            ' holds.
            If ModADO.ADOTableExists(sOutDB, sOutTable) = False Then
                If ModADO.ADOCreateTable(sOutDB, sOutTable, sFldRecID) = False Then
                    MsgLog.AddMessage("Could not create output table. Please check the table name and database write permissions.", SEMessageType.mtError)
                    Return 0
                End If
            End If

            ' Read once and used only as the divisor for the progress percentage.
            Dim iRC As Integer = TI.RowCount

            Dim iFldAgentID As Integer = TI.Table.FindField(sInFldAgentID)
            Dim iFldDate As Integer = TI.Table.FindField(sInFldDate)
            ' iFldTime stays 0 when no time field is named, and it is read only when sInFldTime is
            ' not empty.
            Dim iFldTime As Integer
            If sInFldTime <> "" Then iFldTime = TI.Table.FindField(sInFldTime)
            Dim iFldX As Integer = TI.Table.FindField(sInFldX)
            Dim iFldY As Integer = TI.Table.FindField(sInFldY)

            If iFldAgentID = -1 Then
                MsgLog.AddMessage("Could not find the specified agent ID field in the input data source.", SEMessageType.mtError)
                Return 0
            End If
            If iFldDate = -1 Then
                MsgLog.AddMessage("Could not find the specified date field in the input data source.", SEMessageType.mtError)
                Return 0
            End If
            If sInFldTime <> "" AndAlso iFldTime = -1 Then
                MsgLog.AddMessage("Could not find the specified time field in the input data source.", SEMessageType.mtError)
                Return 0
            End If
            If iFldX = -1 Then
                MsgLog.AddMessage("Could not find the specified x-coordinate field in the input data source.", SEMessageType.mtError)
                Return 0
            End If
            If iFldY = -1 Then
                MsgLog.AddMessage("Could not find the specified y-coordinate field in the input data source.", SEMessageType.mtError)
                Return 0
            End If

            ' For integer and string fields the agent ID type overrides the AgentIDFldIsString
            ' setting, and any other type keeps the earlier setting. A string field of length 40
            ' gives an output column TEXT(40).
            If TI.Table.Fields.Field(iFldAgentID).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger _
                Or TI.Table.Fields.Field(iFldAgentID).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger Then

                bAgentIDFldIsString = False
            Else
                If TI.Table.Fields.Field(iFldAgentID).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                    bAgentIDFldIsString = True
                    AgentIDFldLength = TI.Table.Fields.Field(iFldAgentID).Length
                End If
            End If


            '----------------------------------------------------------
            If sOtherFlds Is Nothing = False AndAlso sOtherFlds.Length <> 0 Then
                ReDim FldIndex_Other(sOtherFlds.GetUpperBound(0))
                ReDim FldTyp_Other(sOtherFlds.GetUpperBound(0))
                For l = 0 To sOtherFlds.GetUpperBound(0)
                    FldIndex_Other(l) = TI.Table.FindField(sOtherFlds(l))
                    If FldIndex_Other(l) = -1 Then
                        MsgLog.AddMessage("Could not find a specified additional field in the input data source: " & sOtherFlds(l), SEMessageType.mtError)
                        Return 0
                    End If
                Next
            End If


            '-------------------------------------------------------------
            ' Create any missing fields in the output table.

            If bAgentIDFldIsString = True Then
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sFldAgentID, "TEXT(" & AgentIDFldLength & ")")
            Else
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sFldAgentID, "INTEGER")
            End If
            ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sFldDate, "DATETIME")

            If bInLatLon = True Then
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sFldLAT, "FLOAT")
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sFldLON, "FLOAT")
            End If
            ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sFldX, "FLOAT")
            ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sFldY, "FLOAT")

            ' FldTyp_Other keeps a type class for each extra field, and the insert loop chooses
            ' its formatting by it. TEXT values are quoted with apostrophes doubled, DATETIME
            ' values are formatted as dates, and all others are written as invariant numbers.
            ' Types not listed become TEXT(50).
            If sOtherFlds Is Nothing = False AndAlso sOtherFlds.Length <> 0 Then
                For l = 0 To sOtherFlds.GetUpperBound(0)
                    If TI.Table.Fields.Field(FldIndex_Other(l)).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                        ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sOtherFlds(l), "TEXT(" & TI.Table.Fields.Field(FldIndex_Other(l)).Length & ")")
                        FldTyp_Other(l) = "TEXT"
                    ElseIf TI.Table.Fields.Field(FldIndex_Other(l)).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger Then
                        ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sOtherFlds(l), "INTEGER")
                        FldTyp_Other(l) = "INTEGER"
                    ElseIf TI.Table.Fields.Field(FldIndex_Other(l)).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger Then
                        ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sOtherFlds(l), "SMALLINT")
                        FldTyp_Other(l) = "SMALLINT"
                    ElseIf TI.Table.Fields.Field(FldIndex_Other(l)).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble Or TI.Table.Fields.Field(FldIndex_Other(l)).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle Then
                        ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sOtherFlds(l), "FLOAT")
                        FldTyp_Other(l) = "FLOAT"
                    ElseIf TI.Table.Fields.Field(FldIndex_Other(l)).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate Then
                        ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sOtherFlds(l), "DATETIME")
                        FldTyp_Other(l) = "DATETIME"
                    Else
                        ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, sOtherFlds(l), "TEXT(50)")
                        FldTyp_Other(l) = "TEXT"
                    End If
                Next
            End If

            Dim pC As ICursor = Nothing
            Dim pR As IRow


            Dim sSQL As String
            Dim cC As OleDbConnection
            ' Numbers are written in the invariant culture, so a decimal comma cannot split one
            ' value into two.
            Dim inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

            Try
                Dim pFPt As IPoint
                Dim pSREnv As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory3
                Dim pSREnv2 As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory3
                Dim pSRef As ESRI.ArcGIS.Geometry.ISpatialReference
                Dim pSRef2 As ESRI.ArcGIS.Geometry.ISpatialReference

                ' One connection serves all the inserts. It is opened just before the loop and
                ' closed in Finally.
                cC = New OleDbConnection("PROVIDER=Microsoft.Jet.OLEDB.4.0;Data Source =" & sOutDB)
                pSREnv = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
                pSREnv2 = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass

                ' Spatial references are built only for lat/lon input, and the loop reads pSRef
                ' and pSRef2 only in the matching branch.
                If bInLatLon = True Then
                    pSRef = pSREnv.CreateESRISpatialReferenceFromPRJFile(sInPRJFile)
                    pSRef2 = pSREnv2.CreateESRISpatialReferenceFromPRJFile(sOutPRJFile)
                End If

                ' The column order here must match the order in which the loop appends values:
                ' agent, date, then LON and LAT for lat/lon input, then X, Y and each extra field
                ' in turn.
                Dim sFldNames As String = sFldAgentID & ", " & sFldDate
                If bInLatLon = True Then sFldNames = sFldNames & ", " & sFldLON & ", " & sFldLAT
                sFldNames = sFldNames & ", " & sFldX & ", " & sFldY
                If FldIndex_Other.Length <> 0 Then
                    For l = 0 To sOtherFlds.GetUpperBound(0)
                        sFldNames &= ", " & sOtherFlds(l)
                    Next
                End If
                Dim SQLInsc As String = "INSERT INTO " & sOutTable & " (" & sFldNames & ") VALUES ("

                Dim sAgentID As String
                Dim dDate As DateTime
                Dim dDate1 As DateTime
                Dim dDate2 As DateTime

                StatusMessage = "Importing records..."

                ' The empty where clause is passed to GetCursor, and each row the cursor yields
                ' gets its own INSERT statement.
                pC = TI.GetCursor("")
                cC.Open()
                pR = pC.NextRow
                l = 1
                Do Until pR Is Nothing
                    ' Percent done from the 1-based counter: row 50 of 200 reports Int(5000 / 200)
                    ' = 25.
                    InformProgress(Int(l * 100 / iRC))

                    If bAgentIDFldIsString = True Then
                        ' String IDs are quoted with their apostrophes doubled, so ab'c is written
                        ' as 'ab''c'.
                        sAgentID = "'" & CStr(pR.Value(iFldAgentID) & "").Replace("'", "''") & "'"
                    Else
                        sAgentID = pR.Value(iFldAgentID)
                    End If

                    ' With a time field, the day comes from the date field and the clock time from
                    ' the time field. A date on day D with any time, plus a time value of
                    ' 14:20:05, gives day D at 14:20:05, and fractional seconds are dropped.
                    If sInFldTime = "" Then
                        dDate = pR.Value(iFldDate)
                    Else
                        dDate1 = pR.Value(iFldDate)
                        dDate2 = pR.Value(iFldTime)
                        dDate = New DateTime(dDate1.Year, dDate1.Month, dDate1.Day, dDate2.Hour, dDate2.Minute, dDate2.Second)
                    End If
                    ' sAgentID builds up the whole VALUES list for the row, not only the ID. The
                    ' date is written as a quoted literal in the dd MMM yyyy HH:mm:ss pattern.
                    sAgentID = sAgentID & ", '" & dDate.ToString("dd MMM yyyy HH:mm:ss") & "'"

                    sAgentID = sAgentID & ", " & Convert.ToString(pR.Value(iFldX), inv) & ", " & Convert.ToString(pR.Value(iFldY), inv)

                    ' The raw coordinates are placed in the input reference and projected into the
                    ' output reference. The projected pair follows the raw pair, matching the LON,
                    ' LAT, X, Y column order.
                    If bInLatLon = True Then
                        pFPt = New ESRI.ArcGIS.Geometry.PointClass
                        pFPt.SpatialReference = pSRef
                        pFPt.PutCoords(pR.Value(iFldX), pR.Value(iFldY))
                        pFPt.Project(pSRef2)
                        sAgentID = sAgentID & ", " & pFPt.X.ToString(inv) & ", " & pFPt.Y.ToString(inv)
                    End If

                    If FldIndex_Other.Length <> 0 Then
                        For k As Integer = 0 To sOtherFlds.GetUpperBound(0)
                            Select Case FldTyp_Other(k)
                                Case "TEXT"
                                    sAgentID = sAgentID & ", '" & CStr(pR.Value(FldIndex_Other(k)) & "").Replace("'", "''") & "'"
                                Case "DATETIME"
                                    dDate = pR.Value(FldIndex_Other(k))
                                    sAgentID = sAgentID & ", '" & dDate.ToString("dd MMM yyyy HH:mm:ss") & "'"
                                Case Else
                                    sAgentID = sAgentID & ", " & Convert.ToString(pR.Value(FldIndex_Other(k)), inv)
                            End Select
                        Next
                    End If

                    sSQL = SQLInsc & sAgentID & ")"
                    Dim pCmd As New OleDbCommand(sSQL, cC)
                    pCmd.ExecuteNonQuery()

                    ' Each row's COM object is released before the cursor fetches the next one.
                    Initialization.ReleaseCOMObject(pR)

                    pR = pC.NextRow
                    l += 1

                    ' Cancelling jumps out of the Try block. Finally still closes the connection,
                    ' releases the cursor and resets progress, and the counter reached so far is
                    ' returned.
                    If Initialization.G_CANCEL_ALL_PROCESSING = True Then GoTo Falsch
                Loop
            Catch ex As Exception
                Initialization.G_ERROR = True
                ' The error flag is set for every caught exception. In debug mode the message is
                ' shown and the method goes on to return l; otherwise the exception is rethrown.
                If Initialization.G_DEBUG = True Then Initialization.ShowErrorMessage(ex) Else Throw
            Finally
                cC.Close()
                Initialization.ReleaseCOMObject(pC)
                StatusMessage = ""
                InformProgress(0)
            End Try


Falsch:
            Return l
        End Function


        ''' <summary>
        ''' Works on the output table alone, so it has to run after ImportRecords has filled that
        ''' table under the same output field names. It adds five result columns, loads every fix
        ''' into parallel arrays, and then updates each row by its record ID.
        ''' </summary>
        Friend Function CalculateMovementParameters() As Integer
            Dim sSQL As String = ""
            Dim pFr As OleDbDataReader
            Dim cC As OleDbConnection = Nothing
            Dim pCmd As OleDbCommand
            Dim iRC As Integer
            Dim i As Integer

            Dim oldAgentID As String = ""
            Dim nowAgentID As String = ""
            ' Numbers are written in the invariant culture, so a decimal comma cannot break the SQL.
            Dim inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

            Try
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, "TIMEINTVLF", "INTEGER")
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, "TIMEINTVLB", "INTEGER")
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, "STEPLENGTH", "FLOAT")
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, "TURNANGLE", "FLOAT")
                ModADO.ADOColumnCheckExistsAdd(sOutDB, sOutTable, "MOVERATE", "FLOAT")

                cC = New OleDbConnection("PROVIDER=Microsoft.Jet.OLEDB.4.0;Data Source =" & sOutDB)
                cC.Open()

                ' The count sets the size of the arrays below, and the reader loop fills one slot
                ' per row it returns.
                sSQL = "SELECT COUNT(" & sFldAgentID & ") FROM " & sOutTable
                pCmd = New OleDbCommand(sSQL, cC)
                iRC = pCmd.ExecuteScalar
                ' An empty table has no row to update.
                If iRC = 0 Then Return 0

                Dim iTimeIntvlF As Integer
                Dim dblStepLen As Double
                Dim dblTurnAngl As Double
                Dim dblMoveRate As Double
                Dim iGrpCnt() As Integer = New Integer(iRC - 1) {}
                Dim dDate() As DateTime = New DateTime(iRC - 1) {}
                Dim dblX() As Double = New Double(iRC - 1) {}
                Dim dblY() As Double = New Double(iRC - 1) {}
                Dim iRecIDs() As Integer = New Integer(iRC - 1) {}

                ' Sorting by agent and then date puts each agent's fixes next to each other in
                ' time order, which the neighbour comparisons below rely on.
                sSQL = "SELECT " & sFldAgentID & ", " & sFldRecID & ", " & sFldDate & ", " & sFldX & ", " & sFldY & " FROM " & sOutTable & " ORDER BY " & sFldAgentID & ", " & sFldDate

                pCmd = New OleDbCommand(sSQL, cC)
                pFr = pCmd.ExecuteReader

                i = 0
                Dim Z As Integer = 0

                StatusMessage = "Reading data..."

                Do While pFr.Read
                    nowAgentID = pFr.Item(0).ToString

                    ' The group number rises by one each time the agent ID text changes, so agents
                    ' A, A, B, B, C get 1, 1, 2, 2, 3. Adjacent rows with equal group numbers are
                    ' treated as one track.
                    If nowAgentID <> oldAgentID Then
                        i += 1
                        oldAgentID = nowAgentID
                    End If

                    iRecIDs(Z) = pFr.Item(1)

                    iGrpCnt(Z) = i
                    dDate(Z) = pFr.Item(2)
                    dblX(Z) = pFr.Item(3)
                    dblY(Z) = pFr.Item(4)
                    Z += 1

                Loop

                pFr.Close()
                pFr = Nothing

                StatusMessage = "Calculating parameters..."

                ' The first row has no earlier fix. Only its forward values can be set, so
                ' TIMEINTVLB and TURNANGLE are -999. A single row has no forward values either.
                If iRC > 1 AndAlso iGrpCnt(0) = iGrpCnt(1) Then
                    iTimeIntvlF = System.Math.Abs(DateDiff(DateInterval.Second, dDate(0), dDate(1)))
                    dblStepLen = ModVectorTools.DistanceBetweenCoords(dblX(0), dblY(0), dblX(1), dblY(1))
                    ' A zero time gap, from two fixes with the same timestamp, leaves the rate at
                    ' -999 instead of dividing by zero.
                    If iTimeIntvlF > 0 Then dblMoveRate = dblStepLen / iTimeIntvlF Else dblMoveRate = -999

                Else
                    iTimeIntvlF = -999
                    dblStepLen = -999
                    dblMoveRate = -999

                End If

                sSQL = "UPDATE " & sOutTable & " SET TIMEINTVLF=" & iTimeIntvlF & ", TIMEINTVLB=-999, STEPLENGTH=" & dblStepLen.ToString(inv) & ", TURNANGLE=-999, MOVERATE=" & dblMoveRate.ToString(inv) & " WHERE " & sFldRecID & "=" & iRecIDs(0)
                pCmd = New OleDbCommand(sSQL, cC)
                pCmd.ExecuteNonQuery()

                ' iTimeIntvlB carries each row's forward interval into the next row as that row's
                ' backward interval, so the loop has to visit the rows in order.
                Dim iTimeIntvlB As Integer = iTimeIntvlF

                ' Rows 1 to iRC - 2 each have a following row, while rows 0 and iRC - 1 are
                ' handled outside the loop. With iRC = 2 the loop does not run.
                For i = 1 To iRC - 2
                    InformProgress(Int(i * 100 / iRC))
                    If iGrpCnt(i) = iGrpCnt(i + 1) Then
                        ' Forward values are the seconds to the next fix, the distance to it and
                        ' the distance per second. For example, 150 units over 300 seconds gives a
                        ' rate of 0.5.
                        iTimeIntvlF = System.Math.Abs(DateDiff(DateInterval.Second, dDate(i), dDate(i + 1)))
                        dblStepLen = ModVectorTools.DistanceBetweenCoords(dblX(i), dblY(i), dblX(i + 1), dblY(i + 1))
                        If iTimeIntvlF > 0 Then dblMoveRate = dblStepLen / iTimeIntvlF Else dblMoveRate = -999

                        ' A turn angle needs three fixes of one agent: the previous one, this one
                        ' and the next. The first fix of a track has no previous fix and gets
                        ' -999.
                        If iGrpCnt(i) = iGrpCnt(i - 1) Then
                            dblTurnAngl = ModVectorTools.TurnAngle(dblX(i - 1), dblY(i - 1), dblX(i), dblY(i), dblX(i + 1), dblY(i + 1), False, -999)
                        Else
                            dblTurnAngl = -999
                        End If

                        sSQL = "UPDATE " & sOutTable & " SET TIMEINTVLF=" & iTimeIntvlF & ", TIMEINTVLB=" & iTimeIntvlB & _
                               ", STEPLENGTH=" & dblStepLen.ToString(inv) & ", TURNANGLE=" & dblTurnAngl.ToString(inv) & ", MOVERATE=" & dblMoveRate.ToString(inv) & _
                               " WHERE " & sFldRecID & "=" & iRecIDs(i)
                        pCmd = New OleDbCommand(sSQL, cC)
                        pCmd.ExecuteNonQuery()

                        iTimeIntvlB = iTimeIntvlF
                    Else
                        ' This row is the last fix of its agent, so it has no forward values.
                        ' iTimeIntvlB is reset so that the next agent's first fix gets -999 as its
                        ' backward interval.
                        sSQL = "UPDATE " & sOutTable & " SET TIMEINTVLF=-999, TIMEINTVLB=" & iTimeIntvlB & ", STEPLENGTH=-999, TURNANGLE=-999, MOVERATE=-999 WHERE " & sFldRecID & "=" & iRecIDs(i)
                        pCmd = New OleDbCommand(sSQL, cC)
                        pCmd.ExecuteNonQuery()

                        iTimeIntvlB = -999
                    End If

                Next i

                ' The last row, iRC - 1, never has a following fix. A single row is the first row
                ' as well, and gets the same -999 values again.
                sSQL = "UPDATE " & sOutTable & " SET TIMEINTVLF=-999, TIMEINTVLB=" & iTimeIntvlB & ", STEPLENGTH=-999, TURNANGLE=-999, MOVERATE=-999 WHERE " & sFldRecID & "=" & iRecIDs(iRC - 1)
                pCmd = New OleDbCommand(sSQL, cC)
                pCmd.ExecuteNonQuery()
                ' i is returned as the number of rows updated.
                i = iRC


            Catch ex As Exception
                Initialization.G_ERROR = True
                ' In debug mode the error is shown and i is returned as it stood at the failure;
                ' otherwise the exception is rethrown once the flag is set.
                If Initialization.G_DEBUG = True Then Initialization.ShowErrorMessage(ex) Else Throw
            Finally
                ' cC is still Nothing if the failure came before the connection was created.
                If cC Is Nothing = False Then
                    cC.Close()
                    cC.Dispose()
                    cC = Nothing
                End If
                StatusMessage = ""
                InformProgress(0)
            End Try

            Return i
        End Function


    End Class
End Namespace
