' Moves data between an R session reached through G_RI and ArcGIS outputs, lists R objects, runs a
' script file of commands and moves the session log to another folder. The commands other than
' Cmd_rls read Parameters and Arguments as parallel arrays, where the name at index i goes with
' the value at index i. They log every problem and set the shared G_ERROR flag, and they do their
' work only while G_ERROR is still False. An exception caught inside that work sets G_ERROR. It is
' then shown when G_DEBUG is set, or rethrown to the caller otherwise.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog.DatabaseUtil
Imports GardaTia.RENVILIA.AOAnalysis
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ADOX
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Public Member Variables"

#End Region


#Region " 'R' Commands "

    ''' <summary>
    ''' Adds a new field to the "out" feature class and fills it from an R data vector. Each
    ''' feature's value in the existing UID field is looked up in an R ID vector, and the data
    ''' element at the same position is written, so the two R vectors must be aligned by index.
    ''' </summary>
    Friend Sub Cmd_Rwritedatatofield()

        Dim fci As UTFeatureClassInterface
        Dim intCounter As Integer
        Dim strDataField, strFieldType, strRDataVector As String
        Dim strRUIDVector As String = ""
        strRDataVector = ""
        fci = New UTFeatureClassInterface
        Dim strUIDField As String = ""
        strDataField = ""
        strFieldType = ""
        Dim intMaxLength As Integer = 0
        Dim pCursor As ICursor
        Dim pRow As IRow

        ' An unknown parameter name only logs a warning, so a misspelt name is ignored and its
        ' value is never used.
        For intCounter = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(intCounter)
                Case "out"
                    fci = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(intCounter), ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny, True, True)
                    ' Exit For stops reading the remaining parameters, so the checks below may
                    ' also report those as missing.
                    If fci Is Nothing Then G_ERROR = True : Exit For
                Case "uidfield" : strUIDField = Arguments(intCounter)
                Case "datafield" : strDataField = Arguments(intCounter)
                Case "fieldtype" : strFieldType = Arguments(intCounter)
                Case "ruid" : strRUIDVector = Arguments(intCounter)
                Case "rvector" : strRDataVector = Arguments(intCounter)
                Case Else : MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(intCounter) & _
                    ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next intCounter

        ' Every check runs, so all missing arguments are logged together before G_ERROR stops the
        ' command.
        If strUIDField = "" Then MsgLog.AddMessage("The output unique ID field has not been specified correctly.", SEMessageType.mtError) : G_ERROR = True
        If strDataField = "" Then MsgLog.AddMessage("The output field has not been specified correctly.", SEMessageType.mtError) : G_ERROR = True
        If strFieldType = "" Then MsgLog.AddMessage("The output field type has not been specified correctly.", SEMessageType.mtError) : G_ERROR = True
        If strRUIDVector = "" Then MsgLog.AddMessage("The R unique ID vector has not been specified correctly.", SEMessageType.mtError) : G_ERROR = True
        If strRDataVector = "" Then MsgLog.AddMessage("The R data vector has not been specified correctly.", SEMessageType.mtError) : G_ERROR = True
        ' fci starts as a new UTFeatureClassInterface rather than Nothing, so this also tests its
        ' FeatureClass to catch a missing or failed "out".
        If fci Is Nothing OrElse fci.FeatureClass Is Nothing Then MsgLog.AddMessage("The output data source has not been specified correctly.", SEMessageType.mtError) : G_ERROR = True

        If G_ERROR = False Then

            Dim intUIDFieldIndex As Integer = fci.FeatureClass.FindField(strUIDField)
            If intUIDFieldIndex = -1 Then
                MsgLog.AddMessage("The specified field cannot be found (" & strUIDField & ")", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            Dim intDataFieldIndex As Integer = fci.FeatureClass.FindField(strDataField)
            ' The data field must not exist yet, so an existing field of that name stops the
            ' command rather than being overwritten.
            If intDataFieldIndex <> -1 Then
                MsgLog.AddMessage("The specified output data field already exists (" & strDataField & ")", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            Dim fm As New UTFieldManager(MsgLog)
            Dim strTemp As String = ""
            Dim blnUIDIsText As Boolean = False
            Dim strDataType As String = ""
            Dim strUIDType As String = ""
            Dim strUIDs(0) As String
            Dim intUIDs(0) As Integer
            Dim dblUIDs(0) As Double
            Dim strData(0) As String
            Dim intData(0) As Integer
            Dim dblData(0) As Double
            ' arrUIDs and arrData point at whichever typed array matches the R type, so the
            ' matching loop can index them without knowing that type.
            Dim arrData As System.Array = strData
            Dim arrUIDs As System.Array = strUIDs

            'Retrieve the unique IDs from R
            strUIDType = G_RI.GetSymbolType(strRUIDVector)
            ' Only character, integer and double R vectors are read, and any other type leaves the
            ' one-element string placeholder in place. A False from GetSymbol ends the command at
            ' that point.
            Select Case strUIDType.ToUpper
                Case "CHARACTER"
                    If G_RI.GetSymbol(strRUIDVector, strUIDs, False) = False Then Exit Sub
                    arrUIDs = strUIDs
                Case "INTEGER"
                    If G_RI.GetSymbol(strRUIDVector, intUIDs, False) = False Then Exit Sub
                    arrUIDs = intUIDs
                Case "DOUBLE"
                    If G_RI.GetSymbol(strRUIDVector, dblUIDs, True) = False Then Exit Sub
                    arrUIDs = dblUIDs
            End Select

            'Retrieve the data from R
            strDataType = G_RI.GetSymbolType(strRDataVector)
            Select Case strDataType.ToUpper
                Case "CHARACTER"
                    If G_RI.GetSymbol(strRDataVector, strData, False) = False Then Exit Sub
                    arrData = strData
                Case "INTEGER"
                    If G_RI.GetSymbol(strRDataVector, intData, False) = False Then Exit Sub
                    arrData = intData
                Case "DOUBLE"
                    If G_RI.GetSymbol(strRDataVector, dblData, True) = False Then Exit Sub
                    arrData = dblData
            End Select

            'Find the longest string so the field is wide enough
            If strDataType.ToUpper = "CHARACTER" Then
                ' strData is filled only for character data, so for numeric data intMaxLength
                ' stays 0.
                For intCounter = 0 To strData.GetUpperBound(0)
                    strTemp = strData(intCounter)
                    If strTemp.Length > intMaxLength Then intMaxLength = strTemp.Length
                Next intCounter
            End If

            ' Only the first ID decides the comparison mode. For example, the character IDs "12"
            ' and "40" are numeric, so features are compared as Integer, while "A7" makes every
            ' comparison text.
            If Not IsNumeric(arrUIDs(0)) Then blnUIDIsText = True

            'Add the output field
            fm.FeatureClassInterface = fci
            ' The requested field type, not the R type, picks the new field. An unrecognised type
            ' adds nothing and leaves intDataFieldIndex at the -1 from FindField above, which the
            ' check below reports.
            Select Case strFieldType.ToUpper
                Case "STRING"
                    ' Numeric R data written to a STRING field, or character data that is all
                    ' empty, gets a width of 30.
                    If intMaxLength = 0 Then intMaxLength = 30
                    intDataFieldIndex = fm.GetFieldIndex(strDataField, esriFieldType.esriFieldTypeString, "", intMaxLength)
                Case "LONG" : intDataFieldIndex = fm.GetFieldIndex(strDataField, esriFieldType.esriFieldTypeInteger, "", 30)
                Case "SHORT" : intDataFieldIndex = fm.GetFieldIndex(strDataField, esriFieldType.esriFieldTypeSmallInteger, "", 30)
                Case "DOUBLE" : intDataFieldIndex = fm.GetFieldIndex(strDataField, esriFieldType.esriFieldTypeDouble, "", 30)
            End Select

            If intDataFieldIndex = -1 Then
                MsgLog.AddMessage("The specified field could not be added (" & strDataField & ")", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            'Write the data to the field, matching on the unique ID
            pCursor = Nothing
            pRow = Nothing
            ' The search for each feature starts just after the previous match. When features come
            ' in the same order as the R IDs, each lookup then succeeds on its first comparison.
            Dim intStartIndex As Integer = 0
            Dim blnFound As Boolean = False
            Dim intFeatureCount As Integer
            Dim intUID As Object
            Try
                pCursor = CType(fci.GetUpdateCursor(Nothing), ICursor)
                intFeatureCount = fci.FeatureCount
                pRow = pCursor.NextRow
                Do Until pRow Is Nothing
                    ' UIDs are compared as text when the R IDs are text, otherwise as Integer. A
                    ' null UID value makes the conversion throw, which ends the whole write
                    ' through the Catch block.
                    If blnUIDIsText Then intUID = CStr(pRow.Value(intUIDFieldIndex)) Else intUID = CInt(pRow.Value(intUIDFieldIndex))
                    blnFound = False
                    ' For example, with R IDs [5, 7, 9] and features 7 then 5: the 7 matches index
                    ' 1 and the start moves to 2. For the 5, only index 2 is tried here, and the
                    ' wrap-around loop below then finds it at index 0.
                    For intCounter = intStartIndex To arrUIDs.GetUpperBound(0)
                        ' Both sides are typed Object, so the comparison is resolved at run time
                        ' from the actual values. For example, Integer 5 matches a Double 5.0 from
                        ' an R double vector.
                        If intUID = arrUIDs(intCounter) Then
                            ' The data element at the matched ID's index is written, which relies
                            ' on the two R vectors being in the same order.
                            pRow.Value(intDataFieldIndex) = arrData(intCounter)
                            intStartIndex = intCounter + 1
                            blnFound = True
                            Exit For
                        End If
                    Next intCounter
                    ' The wrap-around loop scans only the indices skipped by the first loop, so
                    ' each ID is compared at most once per feature.
                    If blnFound = False AndAlso intStartIndex <> 0 Then
                        For intCounter = 0 To intStartIndex - 1
                            If intUID = arrUIDs(intCounter) Then
                                pRow.Value(intDataFieldIndex) = arrData(intCounter)
                                intStartIndex = intCounter + 1
                                blnFound = True
                                Exit For
                            End If
                        Next intCounter
                    End If
                    If blnFound = True Then
                        ' Only matched rows are written back. An unmatched feature keeps the new
                        ' field's default value and gets one warning.
                        pCursor.UpdateRow(pRow)
                    Else
                        MsgLog.AddMessage("Failed to find matching UID: " & CStr(intUID), SEMessageType.mtWarning)
                    End If
                    pRow = pCursor.NextRow
                Loop
                ' This message is logged even when some IDs had no match.
                MsgLog.AddMessage("Writing complete", SEMessageType.mtMessage)

            Catch ex As Exception
                G_ERROR = True
                ' In debug mode the command returns after showing the error. Otherwise the
                ' exception propagates after Finally releases the row and cursor.
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw

            Finally
                ReleaseCOMObject(pRow)
                ReleaseCOMObject(pCursor)

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes an R numeric matrix to a new single-band raster at "out". When "reference" is given,
    ''' that raster's corner, cell size and spatial reference replace llx, lly, cellsize and prj.
    ''' The one cell size is used for both X and Y.
    ''' </summary>
    Friend Sub Cmd_Rwritedatatoraster()

        Dim dblCellSize As Double = 0, dblLLX As Double = 0, dblLLY As Double = 0
        Dim intCounter As Integer
        Dim pSR As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pReader As RTRasterReader
        Dim pWriter As RTRasterWriter
        Dim strOutput, strPixelType As String
        Dim strRMatrix As String = ""
        strOutput = ""
        pWriter = Nothing
        pReader = Nothing
        strPixelType = ""
        ' The spatial reference starts as G_SR, "prj" replaces it, and a reference raster replaces
        ' both.
        pSR = Utilities.G_SR
        Dim intMsg As Integer
        Dim strPrjFile As String
        Dim pSRF As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory3
        Dim intRow, intRows As Integer
        Dim pPixelBlock As IPixelBlock3
        Dim objPixels As Object
        Dim intCol As Integer
        Dim dblMatrix(,) As Double
        Dim intCols As Integer
        Dim pixelType As rstPixelType

        For intCounter = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(intCounter)
                Case "rmatrix" : strRMatrix = Arguments(intCounter)
                Case "reference"
                    ' The messages the reader gathered are copied into this command's log so they
                    ' appear with its output.
                    pReader = UICommandUtilities.GetRasterReader(MsgLog, Arguments(intCounter), True)
                    For intMsg = 0 To pReader.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(pReader.MsgLog.MessageText(intMsg), pReader.MsgLog.MessageType(intMsg))
                    Next intMsg
                Case "prj"
                    strPrjFile = ""
                    strPrjFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(intCounter), True)
                    If Not System.IO.File.Exists(strPrjFile) Then
                        MsgLog.AddMessage("Attempt to set default spatial reference failed (specified .prj file does not exist)", SEMessageType.mtError)
                        G_ERROR = True
                    Else
                        pSRF = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment
                        pSR = pSRF.CreateESRISpatialReferenceFromPRJFile(strPrjFile)
                        MsgLog.AddMessage("Set default spatial reference to " & pSR.Name, SEMessageType.mtInformation)
                    End If
                Case "out" : strOutput = UICommandUtilities.CheckFullPath(MsgLog, Arguments(intCounter), False)
                ' A non-numeric value makes CDbl throw here, which is before the Try below.
                Case "llx" : dblLLX = CDbl(Arguments(intCounter))
                Case "lly" : dblLLY = CDbl(Arguments(intCounter))
                Case "cellsize" : dblCellSize = CDbl(Arguments(intCounter))
                Case "pixeltype" : strPixelType = Arguments(intCounter)
                Case Else : MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(intCounter) & _
                    ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next intCounter

        If strOutput = "" Then MsgLog.AddMessage("The output raster data source has not been specified correctly.", SEMessageType.mtError) : G_ERROR = True
        If strRMatrix = "" Then MsgLog.AddMessage("The R data matrix has not been specified correctly.", SEMessageType.mtError) : G_ERROR = True

        If G_ERROR = False Then
            Try
                ' The array is passed to GetSymbol as 1 x 1, and the check below catches a result
                ' that is Nothing or empty.
                ReDim dblMatrix(0, 0)
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                'Retrieve the matrix from R
                If G_RI.GetSymbol(strRMatrix, dblMatrix, True) = False Then Exit Sub
                ' A False from GetSymbol above leaves the Try through Exit Sub, so Finally still
                ' resets the cursor. An empty result is logged here instead and sets G_ERROR.
                If dblMatrix Is Nothing OrElse dblMatrix.Length = 0 Then
                    MsgLog.AddMessage("The R data matrix could not be retrieved or does not exist.", SEMessageType.mtError)
                    System.Windows.Forms.Cursor.Current = Cursors.Default
                    G_ERROR = True
                    Exit Sub
                End If
                ' DoEvents lets the form repaint between the slow steps, because this runs on the
                ' UI thread.
                System.Windows.Forms.Application.DoEvents()

                'Use the reference raster properties if one was specified
                If pReader IsNot Nothing Then
                    dblLLX = pReader.XMin
                    dblLLY = pReader.YMin
                    dblCellSize = pReader.CellSizeX
                    pSR = pReader.SpatialReference
                End If

                ' Matrix dimension 0 becomes raster columns and dimension 1 becomes rows (the
                ' writer below takes rows first, the pixel array columns first). For example, a
                ' 3 x 4 R matrix gives a raster 4 rows high and 3 columns wide, m[i, j] in column
                ' i, row j.
                intRows = dblMatrix.GetUpperBound(0) + 1
                intCols = dblMatrix.GetUpperBound(1) + 1

                ' A missing or unrecognised pixel type falls back to double.
                Select Case strPixelType.ToLower
                    Case "double" : pixelType = rstPixelType.PT_DOUBLE
                    Case "long" : pixelType = rstPixelType.PT_LONG
                    Case "short" : pixelType = rstPixelType.PT_SHORT
                    Case "float" : pixelType = rstPixelType.PT_FLOAT
                    Case Else : pixelType = rstPixelType.PT_DOUBLE
                End Select

                'Create the output raster and write the data
                pWriter = New RTRasterWriter(MsgLog)
                ' The writer takes the column count before the row count, which matches the
                ' dimension swap described above.
                pWriter.OpenRasterDataset(strOutput, pixelType, 1, dblCellSize, dblCellSize, intCols, intRows, dblLLX, dblLLY, pSR)
                System.Windows.Forms.Application.DoEvents()

                pPixelBlock = pWriter.GetWriterWindow(0, False)
                ' The band's pixel array is copied out, filled from the matrix and assigned back
                ' before the block is written.
                objPixels = pPixelBlock.PixelData(0)
                For intRow = 0 To intRows - 1
                    For intCol = 0 To intCols - 1
                        ' The same indices are used on both sides, so matrix element [i, j] lands
                        ' at pixel array position [i, j], which is column i and row j.
                        objPixels(intRow, intCol) = dblMatrix(intRow, intCol)
                    Next intCol
                Next intRow
                pPixelBlock.PixelData(0) = objPixels
                pWriter.WriteWindowPixelBlock(pPixelBlock)
                System.Windows.Forms.Application.DoEvents()
                objPixels = Nothing

                ' Statistics and the histogram are computed while the writer is still open, before
                ' Close.
                pWriter.ComputeStatsAndHistogram(True)
                pWriter.Close()
                MsgLog.AddMessage("Writing complete", SEMessageType.mtMessage)

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw

            Finally
                System.Windows.Forms.Cursor.Current = Cursors.Default
                ' Finally resets the cursor and releases the writer's COM objects on success, on
                ' error and on Exit Sub alike.
                If pWriter IsNot Nothing Then pWriter.ReleaseCOMObjects()

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Takes no arguments and logs whatever text G_RI.ListObjects returns, marked as R output.
    ''' </summary>
    Friend Sub Cmd_rls()

        Dim strResult As String = ""

        strResult = G_RI.ListObjects
        MsgLog.AddMessage("ls: " & strResult, SEMessageType.mtROutput)

    End Sub

#End Region


    ''' <summary>
    ''' Runs a script file as one command string. Lines are trimmed, lines starting with "#" are
    ''' dropped, and the rest are joined with no separator before being passed to Interpret.
    ''' </summary>
    Friend Sub Cmd_run()

        Dim strInputFile As String = ""
        Dim blnResult As Boolean = True
        Dim intCounter As Integer

        For intCounter = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(intCounter)
                ' A file that cannot be found stops the parameter scan. The checks after the loop
                ' then log a second error for the same file.
                Case "in" : strInputFile = CheckFullPath(MsgLog, Arguments(intCounter), True)
                    If Not System.IO.File.Exists(strInputFile) Then
                        G_ERROR = True
                        MsgLog.AddMessage("The specified script file could not be found: " & strInputFile, SEMessageType.mtError) : Exit For
                    End If

                Case Else : MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(intCounter) & _
                    ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next intCounter

        If strInputFile = "" Then MsgLog.AddMessage("The input script file has not been specified.", SEMessageType.mtError) : G_ERROR = True
        ' This also catches an omitted "in", because File.Exists("") is False, so that case logs
        ' both errors.
        If Not System.IO.File.Exists(strInputFile) Then MsgLog.AddMessage("The specified input file could not be found.", SEMessageType.mtError) : G_ERROR = True

        If G_ERROR = False Then

            MsgLog.AddMessage("Running batch file: " & strInputFile & "<br>Start time: " & Now, SEMessageType.mtMessage)

            Dim fs As System.IO.FileStream = Nothing
            Dim sr As System.IO.StreamReader = Nothing
            ' Opening can still fail if the file disappears after the check above. The exception
            ' then goes to Catch.
            Try : fs = New System.IO.FileStream(strInputFile, System.IO.FileMode.Open) : sr = New System.IO.StreamReader(fs)

                Dim strBuffer As String = ""
                Dim strCommand As String = ""
                Dim strResult As String = ""
                Dim blnKeepGoing As Boolean = True

                Do Until sr.EndOfStream = True
                    strBuffer = sr.ReadLine.Trim
                    ' For example, the lines "abc", "# note" and "  def " produce "abcdef". Any
                    ' boundary between commands must therefore come from the text itself.
                    If strBuffer.StartsWith("#") = False Then strCommand = strCommand & strBuffer
                Loop
                ' Interpret starts a command list of its own: the list of a loop that called run is
                ' kept, and put back, so the loop goes on with its next command.
                Dim OuterExecs() As String = Me.Execs
                blnKeepGoing = Interpret(strCommand)
                Me.Execs = OuterExecs

                ' This message is logged whatever Interpret returned.
                MsgLog.AddMessage("Finished processing batch file: " & strInputFile & "<br>End time: " & Now, SEMessageType.mtMessage)

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw

            Finally
                ' The reader is closed before the stream it wraps.
                If sr Is Nothing = False Then sr.Close() : sr = Nothing
                If fs Is Nothing = False Then fs.Close() : fs = Nothing

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves the session log to the "out" folder and reloads the log view from there. Only "out" is
    ''' read, and other parameters are ignored without a warning. In silent mode the command does
    ''' nothing after the folder check.
    ''' </summary>
    Friend Sub Cmd_save()

        Dim strFolder As String = ""
        Dim intCounter As Integer
        Dim strSaveResult As String

        'Set up the parameters to the function.
        For intCounter = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(intCounter)
                Case "out" : strFolder = Arguments(intCounter)
            End Select
        Next intCounter

        If strFolder = "" Then G_ERROR = True : MsgLog.AddMessage("The new log folder has not been correctly specified.", SEMessageType.mtError)

        If G_ERROR = False Then
            If G_SILENT = False Then 'Not applicable to silent mode.
                ' SaveToNewFolder returns the page to load from the new folder, or "" when the
                ' move failed.
                strSaveResult = G_GUI_CMDFRM.OutputWriter.SaveToNewFolder(strFolder, MsgLog)

                'Announce result to the user.
                If strSaveResult <> "" Then
                    MsgLog.AddMessage("The log folder has been successfully changed.", SEMessageType.mtMessage)

                    'Load the new explanation file
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    G_GUI_CMDFRM.Navigate(strSaveResult)
                    ' Polls every 50 ms, so the counter reaches 200 after about 200 × 50 ms. It
                    ' then shows the message box and stops waiting, although the success message
                    ' above has already been logged.
                    intCounter = 0
                    Do Until G_GUI_CMDFRM.HasFinishedNavigating = True
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(50)
                        If intCounter = 200 Then '10 seconds of waiting
                            MsgBox("A problem was encountered re-loading the log. It appears to have been copied successfully but could not be reloaded. Please start a new session.", MsgBoxStyle.Critical)
                            Exit Do
                        End If
                        intCounter = intCounter + 1
                    Loop
                    System.Windows.Forms.Cursor.Current = Cursors.Arrow
                Else
                    MsgLog.AddMessage( _
                    "The log folder could not be changed. Please check that the new folder was specified correctly, and that you have write permissions to that folder.", _
                    SEMessageType.mtError)
                End If
            End If
        End If

    End Sub

End Class
End Namespace
