' Finds or creates an attribute field on the feature class held by the UTFeatureClassInterface and
' returns its index, or -1 when it cannot. GetFieldIndex first maps the requested type to one the
' table can hold or rejects it, and gives reserved ID names a prefix. It then looks the name up:
' an absent field is added, and a field with the same name but another type is replaced by a new
' field whose free name comes from GetNewFieldName. The FeatureClassInterface property must be set
' before either method runs, and problems are reported through the shared UTMessageLog.
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' A generic field manager class.
    ''' </summary>
    Friend Class UTFieldManager

        Private MsgLog As UTMessageLog
        ''' <summary>
        ''' Set only through the write-only FeatureClassInterface property. GetFieldIndex checks it
        ''' for Nothing, but GetNewFieldName uses FCI.FeatureClass directly and so depends on it
        ''' already being set.
        ''' </summary>
        Private FCI As UTFeatureClassInterface

        Friend Sub New(ByRef MessageLog As UTMessageLog)
            MsgLog = MessageLog
        End Sub

        Friend WriteOnly Property FeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                FCI = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the index of a field named Prefix + Name of the mapped type, creating it when
        ''' needed. The result is -1 when no interface or feature class is set, when the type is
        ''' rejected, or when a shapefile/dBASE name would be too long. FldLength is used only when
        ''' the mapped type is String.
        ''' </summary>
        Friend Function GetFieldIndex(ByVal Name As String, ByVal FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, Optional ByVal Prefix As String = "", Optional ByVal FldLength As Integer = 30) As Integer
            Dim lFldIndex As Integer = -1
            Dim sNewFldName As String = ""

            If FCI Is Nothing Then Return -1
            If FCI.FeatureClass Is Nothing Then Return -1
            'We have to check the requested fieldtype and make sure that it is a compatible type.
            Select Case FieldType
                ' BLOB, Geometry, Raster and XML are refused with an error message and -1. Types
                ' not listed in this Select pass through unchanged.
                Case esriFieldType.esriFieldTypeBlob
                    MsgLog.AddMessage("Fields of type BLOB are not supported by this command.", SEMessageType.mtError)
                    Return -1
                Case esriFieldType.esriFieldTypeDate
                    FieldType = esriFieldType.esriFieldTypeDate
                Case esriFieldType.esriFieldTypeGeometry
                    MsgLog.AddMessage("Fields of type GEOMETRY are not supported by this command.", SEMessageType.mtError)
                    Return -1
                ' GlobalID and GUID are stored as String and OID as Integer, so a request for a
                ' GUID field matches or creates a String field. The later type comparison uses
                ' this mapped type.
                Case esriFieldType.esriFieldTypeGlobalID
                    FieldType = esriFieldType.esriFieldTypeString
                Case esriFieldType.esriFieldTypeGUID
                    FieldType = esriFieldType.esriFieldTypeString
                Case esriFieldType.esriFieldTypeOID
                    FieldType = esriFieldType.esriFieldTypeInteger
                Case esriFieldType.esriFieldTypeRaster
                    MsgLog.AddMessage("Fields of type RASTER are not supported by this command.", SEMessageType.mtError)
                    Return -1
                Case esriFieldType.esriFieldTypeXML
                    MsgLog.AddMessage("Fields of type XML are not supported by this command.", SEMessageType.mtError)
                    Return -1
            End Select
            ' The check ignores case, so "fid" or "Id" also get the prefix. A caller-supplied
            ' prefix is kept, and "REF" is used only when none was given, which turns "OID" into
            ' "REFOID".
            If Name.ToUpper = "OID" Or Name.ToUpper = "ID" Or Name.ToUpper = "FID" Then
                If Prefix = "" Then Prefix = "REF"
                MsgLog.AddMessage("It is strongly recommended that you do not use the fields OID, FID or ID as unique ID fields as they can be changed without warning and may already exist in output attribute tables. Please consider creating your own long integer unique ID field.", SEMessageType.mtWarning)
                MsgLog.AddMessage("The prefix " & Prefix & _
                                 " will be appended to the field name because it is a reserved field name.", _
                                 SEMessageType.mtWarning)
            End If

            ' Three outcomes follow. If the name is missing, the field is added. If it exists with
            ' another type, a renamed field is added. If it exists with the same type, its index
            ' is returned unchanged.
            lFldIndex = FCI.FeatureClass.FindField(Prefix + Name)
            If lFldIndex = -1 Then
                ' Shapefile, dBASE and unknown sources get the 10-character name limit. For
                ' example, prefix "REF" with name "POPULATION" makes 13 characters, so the call
                ' sets G_ERROR and returns -1 without adding anything.
                If FCI.FeatureDatasetType = Initialization.SE_FEATUREDATASOURCETYPE.SHAPEFILE Or _
                    FCI.FeatureDatasetType = Initialization.SE_FEATUREDATASOURCETYPE.UNKNOWN Or FCI.FeatureDatasetType = Initialization.SE_FEATUREDATASOURCETYPE.DBASE Then
                    'Make sure that the name is not too long.
                    If Prefix.Length + Name.Length > 10 Then
                        MsgLog.AddMessage("The field name is too long for this data source format. Please ensure that the prefix plus suffix combination result in a field name no longer than 10 characters for shapefile or DBF formats.", SEMessageType.mtError)
                        G_ERROR = True
                        Return -1
                    End If
                End If
                ' Only String fields receive a length (30 by default). Other types are added with
                ' length 0.
                If FieldType = esriFieldType.esriFieldTypeString Then
                    lFldIndex = AddNewField((Prefix + Name), FCI, FieldType, FldLength, 0)
                Else
                    lFldIndex = AddNewField((Prefix + Name), FCI, FieldType, 0, 0)
                End If
            ElseIf FCI.FeatureClass.Fields.Field(lFldIndex).Type <> FieldType Then
                'The field already exists but the field is of the wrong type

                'We have to find a new field name that does not already exist or create a new field
                sNewFldName = GetNewFieldName((Prefix + Name))
                If FCI.FeatureDatasetType = Initialization.SE_FEATUREDATASOURCETYPE.SHAPEFILE Or FCI.FeatureDatasetType = Initialization.SE_FEATUREDATASOURCETYPE.UNKNOWN Or FCI.FeatureDatasetType = Initialization.SE_FEATUREDATASOURCETYPE.DBASE Then
                    'Make sure that the name is not too long.
                    If sNewFldName.Length > 10 Then
                        MsgLog.AddMessage("The field name is too long for this data source format. Please ensure that the prefix plus suffix combination result in a field name no longer than 10 characters for shapefile or DBF formats.", SEMessageType.mtError)
                        G_ERROR = True
                        Return -1
                    End If
                End If
                If FieldType = esriFieldType.esriFieldTypeString Then
                    lFldIndex = AddNewField(sNewFldName, FCI, FieldType, FldLength, 0)
                Else
                    lFldIndex = AddNewField(sNewFldName, FCI, FieldType, 0, 0)
                End If
                ' This is logged at error level even though a usable field index is returned.
                MsgLog.AddMessage("The specified field already exists in the attribute table but is of the wrong field type. A new field (" & _
                                  sNewFldName & ") of the correct type has been created instead.", SEMessageType.mtError)
            End If

            Return lFldIndex
        End Function

        ''' <summary>
        ''' Returns Prefix itself when no field has that name. Otherwise it returns the first free
        ''' "base_n", trying n = 1, 2, 3 and so on. The cut lengths of 8, 7 and 6 keep long names
        ''' within 10 characters: "POPULATION" gives "POPULATI_1", then "POPULAT_10", then
        ''' "POPULA_100".
        ''' </summary>
        Friend Function GetNewFieldName(ByVal Prefix As String) As String
            'We have to find a new field name that does not already exist or create a new field.

            Dim lNewFldIndex As Integer
            Dim sNewFldName As String = ""
            Dim iCount As Integer = 1
            Dim iPreLength As Integer = 0
            lNewFldIndex = FCI.FeatureClass.FindField(Prefix)
            If lNewFldIndex = -1 Then
                sNewFldName = Prefix
            Else
                ' A Prefix longer than 8 characters is cut to 8 characters before the suffix is
                ' added, and one of 8 or fewer is kept whole. For example,
                ' if POP is taken the result is POP_1, then POP_2.
                iPreLength = 8
                ' An iPreLength of 0 means the whole Prefix is used as the base.
                If Prefix.Length <= iPreLength Then iPreLength = 0
                Do
                    If iPreLength > 0 Then
                        sNewFldName = Prefix.Substring(0, iPreLength)
                    Else
                        sNewFldName = Prefix
                    End If
                    lNewFldIndex = FCI.FeatureClass.FindField(sNewFldName & "_" & iCount)
                    If lNewFldIndex = -1 Then
                        sNewFldName = sNewFldName & "_" & iCount
                        Exit Do
                    Else
                        iCount = iCount + 1
                        ' Once the suffix reaches two digits, and again at three, one fewer
                        ' character of the base is kept.
                        If iCount = 10 Then
                            ' When the base is cut again, names tried earlier with a longer base
                            ' are not retried. The search continues from the current count.
                            iPreLength = 7
                            If Prefix.Length <= iPreLength Then iPreLength = 0
                        End If
                        If iCount = 100 Then
                            iPreLength = 6
                            If Prefix.Length <= iPreLength Then iPreLength = 0
                        End If
                    End If
                Loop
            End If
            Return sNewFldName
        End Function

    End Class
End Namespace
