' Performs field-level edits on the table held by a UTTableInterface: renaming a field by copying
' it into a new field and deleting the original, deleting a field, and writing into each row the
' name of the field that holds the largest and/or smallest value among a chosen group of fields.
' Callers set InputTableInterface first, and before FindField they set either the prefix or the
' name array, plus the output type if needed. The properties only store values in private fields
' that the three methods share. Each method checks its inputs, logs a message and returns False on
' failure. Row work runs through an update cursor inside the interface's editing calls, reports
' progress, and stops early when the global cancel flag is set.
Option Explicit On
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
    Friend Class TTFieldOps : Inherits BTProgressMonitor

        ''' <summary>
        ''' Target table wrapper. It stays Nothing until a non-Nothing value is assigned, and while
        ''' it is missing every method sets ErrorCode to 1 and returns False.
        ''' </summary>
        Private TI As UTTableInterface
        ''' <summary>
        ''' The two flags record which way of choosing fields was set, not whether the value is
        ''' usable. They are set even for an empty prefix or a Nothing array and are never cleared,
        ''' so FindField rejects an instance on which both setters were called.
        ''' </summary>
        Private sFFPrefix As String = "", sFFFields As String() = Nothing, bFFPrefix As Boolean = False, bFFFields As Boolean = False
        ''' <summary>
        ''' Type used when FindField creates its output fields. It defaults to integer.
        ''' </summary>
        Private OFldType As ESRI.ArcGIS.Geodatabase.esriFieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger

        Friend WriteOnly Property InputTableInterface() As UTTableInterface
            Set(ByVal Value As UTTableInterface)
                ' A Nothing value is ignored, so an earlier table stays in place.
                If Not (Value Is Nothing) Then TI = Value
            End Set
        End Property

        Friend WriteOnly Property FindFieldPrefix() As String
            Set(ByVal Value As String)
                sFFPrefix = Value : bFFPrefix = True
            End Set
        End Property
        Friend WriteOnly Property FindFieldFieldNameArray() As String()
            Set(ByVal Value As String())
                sFFFields = Value : bFFFields = True
            End Set
        End Property
        Friend WriteOnly Property OutputFieldType() As ESRI.ArcGIS.Geodatabase.esriFieldType
            Set(ByVal Value As ESRI.ArcGIS.Geodatabase.esriFieldType)
                OFldType = Value
            End Set
        End Property

        ''' <summary>
        ''' Renames sInFld to sOutFld in three steps: add sOutFld with the same type (and, for
        ''' strings, the same length), copy each row's value across through an update cursor, then
        ''' delete sInFld and confirm by lookup that it is gone. The copy comes before the delete,
        ''' so the data still exist in the original field if creating or filling the new one fails.
        ''' Returns True only when all three steps finish.
        ''' </summary>
        Friend Function RenameField(ByVal sInFld As String, ByVal sOutFld As String) As Boolean

            If (TI Is Nothing OrElse TI.Table Is Nothing) Then
                ErrorCode = 1
                MsgLog.AddMessage("The input table has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If

            ' Empty names and identical names are refused before the table is touched, so no field
            ' is created on bad input.
            If (sInFld = "") Then
                MsgLog.AddMessage("The input field has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If
            If (sOutFld = "") Then
                MsgLog.AddMessage("The output field has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If
            If (sInFld = sOutFld) Then
                MsgLog.AddMessage("The input and output field names are identical.", SEMessageType.mtError)
                Return False
            End If

            ' FindField returns -1 for a missing name. Blob, geometry, global ID, GUID, object ID,
            ' raster and XML fields are refused, so only simple value types reach the copy loop.
            Dim lInFld As Integer = TI.Table.FindField(sInFld)
            If (lInFld = -1) Then
                MsgLog.AddMessage("The input field could not be found.", SEMessageType.mtError)
                Return False
            ElseIf ((TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeBlob) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeGeometry) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeGlobalID) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeGUID) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeOID) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeRaster) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeXML)) Then
                MsgLog.AddMessage("Fields of this type cannot be renamed by this tool (" & TI.Table.Fields.Field(lInFld).Type.ToString() & "). Only simple data types are supported.", SEMessageType.mtError)
                Return False
            End If

            ' The output name must not exist yet, so an existing field is never overwritten. A -1
            ' from AddNewField is treated as a failure to edit the table.
            Dim lOutFld As Integer = TI.Table.FindField(sOutFld)

            If (lOutFld = -1) Then
                ' Only string fields carry their length over to the new field; for other types a
                ' length of 0 is passed.
                If (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeString) Then
                    lOutFld = Utilities.AddNewField(sOutFld, TI.Table, TI.Table.Fields.Field(lInFld).Type, TI.Table.Fields.Field(lInFld).Length, 0)
                Else
                    lOutFld = Utilities.AddNewField(sOutFld, TI.Table, TI.Table.Fields.Field(lInFld).Type, 0, 0)
                End If
                If (lOutFld = -1) Then
                    MsgLog.AddMessage("Could not edit this table. You may not have sufficient priveleges, or the table may be locked by another user or process.", SEMessageType.mtError)
                    Return False
                End If
            Else
                MsgLog.AddMessage("The specified output field already exists.", SEMessageType.mtError)
                Return False
            End If

            Dim lNumRecs As Integer
            Dim iCnt As Integer, uCursor As ICursor = Nothing
            Dim uRow As IRow

            Try
                StatusMessage = "Copying records..."
                ' lNumRecs only serves as the divisor for the progress percentage. For example,
                ' row 3 of 8 reports Int(37.5) = 37. An empty table never enters the loop, so the
                ' division is not reached.
                lNumRecs = TI.RowCount
                uCursor = TI.GetUpdateCursor("")
                TI.StartEditing()

                uRow = uCursor.NextRow
                iCnt = 1
                While Not uRow Is Nothing
                    InformProgress(Int(iCnt * 100 / lNumRecs))
                    ' The value object is assigned unchanged; both fields share the same type.
                    uRow.Value(lOutFld) = uRow.Value(lInFld)
                    uCursor.UpdateRow(uRow)
                    ' Each row is released before the next one is fetched, so only one row object
                    ' is held at a time.
                    ReleaseCOMObject(uRow)
                    uRow = uCursor.NextRow
                    iCnt += 1
                    If (G_CANCEL_ALL_PROCESSING) Then Exit While
                End While
                ReleaseCOMObject(uCursor)

                ' Editing is stopped before the cancel check, so a cancelled run keeps the rows
                ' already copied.
                TI.StopEditing()

                ' On cancel the method returns before the delete step, leaving both the original
                ' field and the partly filled new field in the table.
                If (G_CANCEL_ALL_PROCESSING) Then Return False

                ' Deletion is confirmed by looking the name up again; if the name is still found,
                ' the delete is reported as failed.
                TI.Table.DeleteField(TI.Table.Fields.Field(lInFld))
                lInFld = TI.Table.FindField(sInFld)

                If (lInFld <> -1) Then
                    MsgLog.AddMessage("The field could not be deleted.", SEMessageType.mtError)
                    Return False
                End If

                Return True

            Catch thrownException As Exception
                G_ERROR = True
                ' In debug mode the exception is shown and swallowed, and the function ends with
                ' its default return value, False. Otherwise the exception is rethrown to the
                ' caller after G_ERROR is set.
                If (G_DEBUG) Then ShowErrorMessage(thrownException) Else Throw
            Finally
                ' Runs on every exit, including the early returns inside the Try. It releases the
                ' cursor and resets the status text and progress.
                ReleaseCOMObject(uCursor)
                StatusMessage = ""
                InformProgress(0)
            End Try

        End Function
        ''' <summary>
        ''' Deletes one field and confirms by lookup that it is gone. The type check is narrower
        ''' than in RenameField: blob, raster and XML fields may be deleted here, while geometry,
        ''' global ID, GUID and object ID fields are refused. No editing session or cursor is
        ''' opened.
        ''' </summary>
        Friend Function DeleteField(ByVal sInFld As String) As Boolean

            If (TI Is Nothing OrElse TI.Table Is Nothing) Then
                ErrorCode = 1
                MsgLog.AddMessage("The input table has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If

            If (sInFld = "") Then
                MsgLog.AddMessage("The input field has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If

            Dim lInFld As Integer = TI.Table.FindField(sInFld)
            If (lInFld = -1) Then
                MsgLog.AddMessage("The input field could not be found.", SEMessageType.mtError)
                Return False
            ElseIf ((TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeGeometry) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeGlobalID) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeGUID) OrElse _
                    (TI.Table.Fields.Field(lInFld).Type = esriFieldType.esriFieldTypeOID)) Then
                MsgLog.AddMessage("Fields of this type cannot be deleted by this tool (" & TI.Table.Fields.Field(lInFld).Type.ToString() & "). Only simple data types are supported.", SEMessageType.mtError)
                Return False
            End If

            Try
                StatusMessage = "Deleting..."
                TI.Table.DeleteField(TI.Table.Fields.Field(lInFld))
                lInFld = TI.Table.FindField(sInFld)

                If (lInFld <> -1) Then
                    MsgLog.AddMessage("The field could not be deleted.", SEMessageType.mtError)
                    Return False
                End If

                Return True

            Catch thrownException As Exception
                G_ERROR = True
                If (G_DEBUG) Then ShowErrorMessage(thrownException) Else Throw
            Finally
                StatusMessage = ""
                InformProgress(0)
            End Try

        End Function
        ''' <summary>
        ''' For each row, stores the name of the searched field with the largest and/or smallest
        ''' value. Exactly one of the prefix or the name array must be set, and the output fields
        ''' must not already exist. RemovePrefixLength strips that many leading characters from the
        ''' stored name; for example, 4 turns VAR_pine into pine. A length greater than the name's
        ''' length makes Substring throw.
        ''' </summary>
        Friend Function FindField(ByVal bMax As Boolean, ByVal bMin As Boolean, ByVal sOutFldMax As String, ByVal sOutFldMin As String, Optional ByVal RemovePrefixLength As Integer = 0) As Boolean

            'finds the name of the field containing the maximum or minimum value in a multi-field table.
            'the fields to search are given by a field name prefix or by a field name array.

            If (TI Is Nothing OrElse TI.Table Is Nothing) Then
                ErrorCode = 1
                MsgLog.AddMessage("The input table has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If
            ' All of these checks run before any field is created, so a rejected call leaves the
            ' table unchanged.
            If (Not bFFPrefix And Not bFFFields) Then
                MsgLog.AddMessage("The fields to search have not been correctly specified.", SEMessageType.mtError)
                Return False
            End If
            If (bFFPrefix And bFFFields) Then
                MsgLog.AddMessage("Fields cannot be searched using both the prefix and field name array options.", SEMessageType.mtError)
                Return False
            End If
            If (Not bMax And Not bMin) Then
                MsgLog.AddMessage("The search operation (maximum and/or minimum) has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If
            If (bFFPrefix And sFFPrefix = "") Then
                MsgLog.AddMessage("The field name prefix as not been specified correctly.", SEMessageType.mtError)
                Return False
            End If
            If (bFFFields And (sFFFields Is Nothing OrElse sFFFields.Length = 0)) Then
                MsgLog.AddMessage("The field name array as not been specified correctly.", SEMessageType.mtError)
                Return False
            End If
            If (bMin And sOutFldMin = "") Then
                MsgLog.AddMessage("The output minimum field has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If
            If (bMax And sOutFldMax = "") Then
                MsgLog.AddMessage("The output maximum field has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If

            Dim lNumRecs As Integer
            Dim dTstValue As Double, dMinValue As Double, dMaxValue As Double

            Dim iFldIDs As Integer() = Nothing, lNumFlds As Integer, i As Integer, j As Integer, lMinFld As Integer, lMaxFld As Integer
            Dim lMinPos As Integer, lMaxPos As Integer
            Dim iCnt As Integer, uCursor As ICursor = Nothing, uRow As IRow, sTmp As String
            Dim bEditing As Boolean = False

            Dim sVname As String = ""
            sTmp = ""

            Try
                StatusMessage = "Processing records..."

                If (bFFPrefix) Then

                    ' Sized to hold every field index. Only the first lNumFlds entries are filled
                    ' and read later.
                    ReDim iFldIDs(TI.Table.Fields.FieldCount - 1)

                    sTmp = "Searched fields: "
                    For i = 0 To TI.Table.Fields.FieldCount - 1
                        ' StartsWith uses the default case-sensitive, culture-sensitive
                        ' comparison, unlike the case-insensitive match in the array branch below.
                        If (TI.Table.Fields.Field(i).Name.StartsWith(sFFPrefix)) Then
                            iFldIDs(lNumFlds) = i
                            lNumFlds += 1 : sTmp &= TI.Table.Fields.Field(i).Name & ", "
                        End If
                    Next
                    If (lNumFlds = 0) Then
                        MsgLog.AddMessage("No fields were found that matched the specified prefix.", SEMessageType.mtError)
                        Return False
                    End If
                    ' Drops the trailing comma and space from the list of matched names before
                    ' logging it.
                    MsgLog.AddMessage(sTmp.Substring(0, sTmp.Length - 2), SEMessageType.mtPlainText)

                ElseIf (bFFFields) Then

                    ' Names are matched without regard to case by comparing their upper-case
                    ' forms. iFldIDs then holds table indices in the order the names appear in the
                    ' array.
                    ReDim iFldIDs(sFFFields.GetUpperBound(0))
                    For i = 0 To sFFFields.GetUpperBound(0)
                        For j = 0 To TI.Table.Fields.FieldCount - 1
                            If (TI.Table.Fields.Field(j).Name.ToUpper() = sFFFields(i).ToUpper()) Then
                                iFldIDs(lNumFlds) = j : lNumFlds += 1
                            End If
                        Next
                    Next

                    If (lNumFlds = 0) Then
                        MsgLog.AddMessage("No fields were found that matched the specified field names.", SEMessageType.mtError)
                        Return False
                    End If

                    ' Missing names only raise a warning, and the search goes on over the fields
                    ' that were found. For example, if 3 of 5 names are found, 3 fields are
                    ' compared.
                    If (lNumFlds < sFFFields.Length) Then
                        MsgLog.AddMessage("Some of the specified fields could not be found. Processing will be based on the fields that could be found.", SEMessageType.mtWarning)
                    End If

                End If

                If (bMin) Then
                    lMinFld = TI.Table.FindField(sOutFldMin)
                    If (lMinFld = -1) Then
                        ' For the string type the minimum field gets length 25. The maximum field
                        ' below is created with length 0 whatever the type.
                        If (OFldType = esriFieldType.esriFieldTypeString) Then
                            lMinFld = Utilities.AddNewField(sOutFldMin, TI.Table, OFldType, 25, 0)
                        Else
                            lMinFld = Utilities.AddNewField(sOutFldMin, TI.Table, OFldType, 0, 0)
                        End If
                        If (lMinFld = -1) Then
                            MsgLog.AddMessage("Could not edit this table. You may not have sufficient priveleges, or the table may be locked by another user or process.", SEMessageType.mtError)
                            Return False
                        End If
                    Else
                        MsgLog.AddMessage("The specified minimum output field already exists.", SEMessageType.mtError)
                        Return False
                    End If
                End If

                If (bMax) Then
                    lMaxFld = TI.Table.FindField(sOutFldMax)
                    If (lMaxFld = -1) Then
                        lMaxFld = Utilities.AddNewField(sOutFldMax, TI.Table, OFldType, 0, 0)
                        If (lMaxFld = -1) Then
                            MsgLog.AddMessage("Could not edit this table. You may not have sufficient priveleges, or the table may be locked by another user or process.", SEMessageType.mtError)
                            Return False
                        End If
                    Else
                        MsgLog.AddMessage("The specified maximum output field already exists.", SEMessageType.mtError)
                        Return False
                    End If
                End If

                lNumRecs = TI.RowCount
                uCursor = TI.GetUpdateCursor("")
                TI.StartEditing()
                ' bEditing marks that StopEditing is still owed, so the Finally block ends the
                ' session if an exception occurs inside the loop.
                bEditing = True

                uRow = uCursor.NextRow
                iCnt = 1

                While Not uRow Is Nothing

                    InformProgress(Int(iCnt * 100 / lNumRecs))

                    ' Both extremes start at the first searched field, and the comparisons are
                    ' strict, so on a tie the earliest field in iFldIDs wins. For example, values
                    ' 3, 7, 7, 1 put the maximum at position 1 and the minimum at position 3.
                    dMinValue = CDbl(uRow.Value(iFldIDs(0)))
                    lMinPos = 0
                    dMaxValue = CDbl(uRow.Value(iFldIDs(0)))
                    lMaxPos = 0

                    For i = 1 To lNumFlds - 1

                        ' Each value must be convertible by CDbl; a value it cannot convert raises
                        ' an exception that goes to the Catch block.
                        dTstValue = CDbl(uRow.Value(iFldIDs(i)))

                        If (dTstValue < dMinValue) Then dMinValue = dTstValue : lMinPos = i
                        If (dTstValue > dMaxValue) Then dMaxValue = dTstValue : lMaxPos = i

                    Next

                    If (bMin) Then
                        ' The stored value is a field name, not the extreme value itself. lMinPos
                        ' indexes into iFldIDs, which maps it to the table field.
                        sVname = TI.Table.Fields.Field(iFldIDs(lMinPos)).Name
                        If (RemovePrefixLength > 0) Then sVname = sVname.Substring(RemovePrefixLength)
                        uRow.Value(lMinFld) = sVname
                    End If

                    If (bMax) Then
                        sVname = TI.Table.Fields.Field(iFldIDs(lMaxPos)).Name
                        If (RemovePrefixLength > 0) Then sVname = sVname.Substring(RemovePrefixLength)
                        uRow.Value(lMaxFld) = sVname
                    End If

                    uCursor.UpdateRow(uRow)
                    ReleaseCOMObject(uRow)

                    uRow = uCursor.NextRow
                    iCnt += 1

                    If (G_CANCEL_ALL_PROCESSING) Then Exit While

                End While
                ReleaseCOMObject(uCursor)

                TI.StopEditing()
                bEditing = False

                ' Also reached when the loop ended through cancellation; in that case the rows
                ' already processed keep their new values.
                Return True

            Catch thrownException As Exception
                G_ERROR = True
                If (G_DEBUG) Then ShowErrorMessage(thrownException) Else Throw
            Finally
                ReleaseCOMObject(uCursor)
                ' Ends the editing session only when the normal path has not already done so.
                If (bEditing) Then TI.StopEditing()
                StatusMessage = ""
                InformProgress(0)
            End Try

        End Function

    End Class
End Namespace
