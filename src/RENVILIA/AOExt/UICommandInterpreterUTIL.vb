' Holds two utility commands that share the interpreter's parameter parsing and the G_ERROR flag.
' Cmd_exportcsv writes a table's non-geometry fields to a new delimited text file, using
' G_DELIMITER and honouring G_CANCEL_ALL_PROCESSING. It writes either one line per record or, when
' transposed, one line per field. Cmd_importhadisst passes an input folder and an output folder to
' UTImportMETHadiSST and relays that object's messages and its import count.
Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.AOAnalysis
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Utilities commands"

    ''' <summary>
    ''' Parameters are "in" (table), "out" (new file) and "transpose". Rows come from an unfiltered
    ''' cursor, and the inner Finally releases the stream and cursor.
    ''' </summary>
    Private Sub Cmd_exportcsv()

        Dim i As Integer, j As Integer
        ' TableInt starts as a fresh object, so a missing "in" is caught by the Table Is Nothing
        ' test further down.
        Dim TableInt As UTTableInterface = New UTTableInterface
        Dim sFile As String = ""
        Dim bTranspose As Boolean = False
        Dim strmOutput As FileStream
        Dim curCursor As ICursor
        Dim currRow As IRow
        Dim sComma As String
        Dim strmWriter As StreamWriter
        Dim sValues() As String

        Try

            'Get the parameters
            For i = 0 To Parameters.GetUpperBound(0)

                Select Case Parameters(i)

                    Case "in"
                        TableInt = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), False, True)
                        If TableInt Is Nothing OrElse TableInt.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Specified table data source could not be found", SEMessageType.mtError)
                            Return
                        End If

                    Case "out"
                        sFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)

                    Case "transpose"
                        If Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t") Then
                            bTranspose = True
                        Else
                            bTranspose = False
                        End If

                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)

                End Select

            Next i

            If sFile = "" Then
                MsgLog.AddMessage("The output file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            If TableInt.Table Is Nothing Then
                MsgLog.AddMessage("The input table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            ' An existing file is refused rather than overwritten. FileMode.CreateNew also throws
            ' if the file appears between this check and the open.
            If File.Exists(sFile) Then
                MsgLog.AddMessage("The output file already exists.", SEMessageType.mtError)
                G_ERROR = True
            End If

            If Not G_ERROR Then

                curCursor = Nothing : currRow = Nothing
                strmWriter = Nothing : strmOutput = Nothing

                Dim sLine As String = ""

                Try

                    strmOutput = New FileStream(sFile, FileMode.CreateNew)
                    strmWriter = New StreamWriter(strmOutput)

                    curCursor = TableInt.GetCursor("")
                    currRow = curCursor.NextRow

                    j = 0

                    If Not bTranspose Then

                        'populate header
                        For i = 0 To TableInt.Table.Fields.FieldCount - 1
                            ' Within the esriFieldType enumeration, values below Geometry are the
                            ' small integer, integer, single, double, string, date and OID types.
                            ' Geometry, blob, raster, GUID, GlobalID and XML fields are therefore
                            ' left out.
                            If TableInt.Table.Fields.Field(i).Type < esriFieldType.esriFieldTypeGeometry Then
                                sLine = sLine & TableInt.Table.Fields.Field(i).Name & G_DELIMITER
                            End If
                        Next i
                        ' This removes the trailing delimiter: with a comma delimiter, "ID,NAME,"
                        ' becomes "ID,NAME". If no field qualifies, the line is empty and
                        ' Substring throws.
                        sLine = sLine.Substring(0, sLine.Length - G_DELIMITER.Length)

                        strmWriter.WriteLine(sLine)

                        While Not currRow Is Nothing

                            sLine = ""

                            For i = 0 To TableInt.Table.Fields.FieldCount - 1
                                If TableInt.Table.Fields.Field(i).Type < esriFieldType.esriFieldTypeGeometry Then
                                    sLine = sLine & currRow.Value(i) & G_DELIMITER
                                End If
                            Next i

                            sLine = sLine.Substring(0, sLine.Length - G_DELIMITER.Length)
                            strmWriter.WriteLine(sLine)

                            ' j counts the records written. That count is reported at the end.
                            j = j + 1
                            currRow = curCursor.NextRow

                            ' Cancellation is checked after each record. Records already written
                            ' stay in the file.
                            If G_CANCEL_ALL_PROCESSING Then Exit While

                        End While

                    Else

                        ' There is one slot per field index. Skipped field types leave their slot
                        ' as Nothing, which the later test against "" treats as empty, so those
                        ' slots produce no line.
                        ReDim sValues(TableInt.Table.Fields.FieldCount)

                        For i = 0 To TableInt.Table.Fields.FieldCount - 1
                            If TableInt.Table.Fields.Field(i).Type < esriFieldType.esriFieldTypeGeometry Then
                                sValues(i) = TableInt.Table.Fields.Field(i).Name & G_DELIMITER
                            End If
                        Next i

                        While Not currRow Is Nothing

                            For i = 0 To TableInt.Table.Fields.FieldCount - 1
                                If TableInt.Table.Fields.Field(i).Type < esriFieldType.esriFieldTypeGeometry Then
                                    ' Each record appends one column to every field's line. With
                                    ' fields ID and NAME and two records, the output is "ID,1,2"
                                    ' and "NAME,a,b".
                                    sValues(i) = sValues(i) & currRow.Value(i) & G_DELIMITER
                                End If
                            Next i

                            j = j + 1
                            currRow = curCursor.NextRow

                            If G_CANCEL_ALL_PROCESSING Then Exit While

                        End While

                        ' On cancellation in transposed mode, nothing is written, because lines
                        ' are only assembled once every record has been read.
                        If Not G_CANCEL_ALL_PROCESSING Then

                            For i = 0 To TableInt.Table.Fields.FieldCount - 1
                                If sValues(i) <> "" Then strmWriter.WriteLine(sValues(i).Substring(0, sValues(i).Length - G_DELIMITER.Length))
                            Next i
                        End If

                    End If

                    strmWriter.Close()
                    ' Clearing the references after closing stops the Finally block from closing
                    ' them a second time.
                    strmWriter = Nothing
                    strmOutput.Close()
                    strmOutput = Nothing

                    MsgLog.AddMessage(j & " records exported.", SEMessageType.mtMessage)


                Catch ex As Exception

                    G_ERROR = True
                    If G_DEBUG Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If

                Finally
                    ' The writer, stream, cursor and row are released even when writing throws.
                    If strmWriter IsNot Nothing Then strmWriter.Close()
                    If strmOutput IsNot Nothing Then strmOutput.Close()
                    ReleaseCOMObject(currRow)
                    ReleaseCOMObject(curCursor)
                End Try

            End If

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If

        Finally
            ' Releases the table interface on every exit path, including the early Return during
            ' parameter parsing.
            If TableInt IsNot Nothing Then TableInt.ReleaseCOMObjects()
            TableInt = Nothing
        End Try

    End Sub

#End Region

#Region "Data import"

    ''' <summary>
    ''' Imports data from the "in" folder into the "out" folder through UTImportMETHadiSST. Only the
    ''' input folder's existence is checked here.
    ''' </summary>
    Private Sub Cmd_importhadisst()

        Dim i As Integer, j As Integer
        Dim sIn As String = "", sOut As String = ""
        Dim HADI As UTImportMETHadiSST

        'Get the parameters
        For i = 0 To Parameters.GetUpperBound(0)

            Select Case Parameters(i)

                Case "in"
                    sIn = Arguments(i)

                Case "out"
                    sOut = Arguments(i)

                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)

            End Select

        Next i

        If sIn = "" Then
            MsgLog.AddMessage("The input folder has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If

        ' Directory.Exists is False for an empty path, so a missing "in" logs both error messages.
        If Not Directory.Exists(sIn) Then
            MsgLog.AddMessage("The input folder does not exist.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If sOut = "" Then
            MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If Not G_ERROR Then

            HADI = New UTImportMETHadiSST
            HADI.OutputFolder = sOut

            ' The loop variable i is reused to hold the value ImportHDF returns, which is reported
            ' below as the number of rasters imported.
            i = HADI.ImportHDF(sIn)

            For j = 0 To HADI.MsgLog.MessageCount - 1
                MsgLog.AddMessage(HADI.MsgLog.MessageText(j), HADI.MsgLog.MessageType(j))
                ' Any error message from the importer sets G_ERROR. The count is still reported
                ' afterwards.
                If HADI.MsgLog.MessageType(j) = SEMessageType.mtError Then G_ERROR = True
            Next

            MsgLog.AddMessage("Number of rasters imported: " & i, SEMessageType.mtMessage)

            HADI = Nothing

        End If

    End Sub

#End Region

End Class
End Namespace
