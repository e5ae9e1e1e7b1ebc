' Opens, or creates where allowed, one feature class named by a path string, and wraps it for
' reading and editing through ArcObjects. OpenFeatureClass first calls ParseFullPath, which splits
' the path into directory, geodatabase, feature dataset and class name and records what already
' exists on disk. It then opens or builds the shapefile folder or geodatabase, and the class
' inside it. Once FeatureClass is set, WhereClause and UseSelectedFeaturesOnly choose which rows
' the cursor getters return, and each of them keeps the cached FeatureCount in step. Geodatabase
' edits go through StartEditing and StopEditing, and Close and ReleaseCOMObjects end the object's
' use.
Option Explicit On

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports System.Runtime.InteropServices

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Each OpenFeatureClass call clears FeatureClass and the parsed path state first, so a second
    ''' call replaces the class held from the first.
    ''' </summary>
    Friend Class UTFeatureClassInterface

#Region "Class private variables"

        ''' <summary>
        ''' Path parts set by ParseFullPath: the directory that holds the shapefile or geodatabase,
        ''' the class name without extension, the shapefile extension, the geodatabase name with
        ''' ".gdb" or ".mdb" removed, and the feature dataset name, which is empty when there is
        ''' none.
        ''' </summary>
        Private sDir As String
        Private sName As String
        Private sExt As String
        Private sGDBName As String
        Private sFDS As String

        ''' <summary>
        ''' ParseFullPath sets exactly one of the three source flags for each path. bWSExists and
        ''' bFCExists first record what was found on disk, and OpenFeatureClass raises bFCExists
        ''' when it finds the class.
        ''' </summary>
        Private bShapefile As Boolean
        Private bPGDB As Boolean
        Private bFileGDB As Boolean
        Private bWSExists As Boolean
        Private bFCExists As Boolean
        ''' <summary>
        ''' True only while an edit session started by StartEditing is open, so StopEditing closes
        ''' only sessions this instance began.
        ''' </summary>
        Private bEditing As Boolean = False
        Private bClosed As Boolean = False
        Private bLoadOnly As Boolean = False
        ''' <summary>
        ''' Cached row count returned by FeatureCount; it reflects the filter last used by
        ''' OpenFeatureClass, UpdateFCnt or a cursor getter.
        ''' </summary>
        Private FCnt As Integer = 0
        ''' <summary>
        ''' Filter state: a non-empty where clause sets bUseQF, and that takes precedence over the
        ''' selected-features option in UpdateFCnt and in both cursor getters.
        ''' </summary>
        Private bUseSelected As Boolean = False
        Private sWhereClause As String = ""
        Private bUseQF As Boolean = False
#End Region

#Region "Class public variables"

        ''' <summary>
        ''' Nothing until OpenFeatureClass opens or creates a class. The filtering properties and
        ''' cursor getters dereference it, so they need a successful open first.
        ''' </summary>
        Friend FeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Friend MsgLog As UTMessageLog = New UTMessageLog
        ''' <summary>
        ''' Holds the last non-zero status set by this instance, and nothing here resets it to 0, so
        ''' an earlier failure survives later successful calls. The codes are: 1 for a missing
        ''' source with OpenOnly, 2 for a directory that could not be made, 3 for a wrong geometry
        ''' type, 10 for no spatial reference, and 100 for an exception.
        ''' </summary>
        Friend ErrorStatus As Integer = 0
        ''' <summary>
        ''' Assigned by callers and read only when UseSelectedFeaturesOnly is True; it must
        ''' implement IFeatureSelection, because UpdateFCnt and the cursor getters cast it to that.
        ''' </summary>
        Friend FeatureLayer As IFeatureLayer

#End Region

#Region "Private Com objects to automatically release"

        ''' <summary>
        ''' COM references are kept as fields so that ReleaseCOMObjects can hand them to the release
        ''' helper together; most are assigned only by OpenFeatureClass.
        ''' </summary>
        Private pFCur As IFeatureCursor
        Private pF As IFeature
        Private pWSF As IWorkspaceFactory
        Private pWS As IWorkspace
        Private pFWS As IFeatureWorkspace = Nothing
        Private pWSN As IName
        Private pPropertySet As IPropertySet
        Private pGeomType As esriGeometryType
        ''' <summary>
        ''' The spatial reference used to create datasets and classes; for an existing class,
        ''' OpenFeatureClass replaces it with the class's own.
        ''' </summary>
        Private pSR As ISpatialReference = Nothing
        ''' <summary>
        ''' Assigned only for geodatabases and left unset for shapefile workspaces, which is why
        ''' StartEditing and StopEditing test bShapefile first.
        ''' </summary>
        Private pWSEdit As IWorkspaceEdit
        Private pEnumDSName As IEnumDatasetName
        Private pFDSName2 As IFeatureDatasetName2
        Private pDSName As IDatasetName
        Private pFeatureClassLoad As IFeatureClassLoad
        Private pDS As IDataset
        Private pQF As IQueryFilter
        Private pFDS As IFeatureDataset
        Private pFCC As IFeatureClassContainer
        Private pSchLock As ISchemaLock

#End Region

#Region "Class private methods and properties"

#Region "Class constructor and destructors"

        Friend Sub New()

        End Sub

#End Region

#Region "Class properties"

        ''' <summary>
        ''' Returns the cached count rather than a fresh query; the value changes only when
        ''' OpenFeatureClass, WhereClause, UseSelectedFeaturesOnly or a cursor getter recounts.
        ''' </summary>
        Friend ReadOnly Property FeatureCount() As Integer
            Get
                FeatureCount = FCnt
            End Get
        End Property

        ''' <summary>
        ''' Stays UNKNOWN until OpenFeatureClass picks a branch, then records the kind of source
        ''' that was opened or created.
        ''' </summary>
        Friend FeatureDatasetType As SE_FEATUREDATASOURCETYPE = SE_FEATUREDATASOURCETYPE.UNKNOWN

        ''' <summary>
        ''' After OpenFeatureClass this is the existing class's own spatial reference, or the one
        ''' passed in when the class was created.
        ''' </summary>
        Friend ReadOnly Property SpatialReference() As ISpatialReference
            Get
                SpatialReference = pSR
            End Get
        End Property


#End Region

#End Region

#Region "Class public methods and properties"

#Region "Opening feature classes"

        ''' <summary>
        ''' Returns 0 on success and a status code otherwise (1, 2, 3, 10 or 11); an exception sets
        ''' ErrorStatus to 100. An existing class is opened and checked against GeometryType, where
        ''' esriGeometryAny accepts any type. A missing class is created unless OpenOnly is True.
        ''' Paths follow ParseFullPath: "dir\name.shp" for a shapefile, and "dir\db.gdb!name" or
        ''' "dir\db.gdb!dataset!name" for a geodatabase class. A created class has only an object ID
        ''' field and a Shape field.
        ''' </summary>
        Friend Function OpenFeatureClass(ByVal sFullPath As String, ByVal GeometryType As esriGeometryType, ByVal SpatialReference As ISpatialReference, Optional ByVal OpenOnly As Boolean = False) As Integer
            Dim IGeoDS As IGeoDataset
            Dim IFC As IFeatureClass
            Dim IDS As IDataset
            Dim IEFC As IEnumFeatureClass
            Dim Flds As IFields
            Dim FldsEd As IFieldsEdit
            Dim Fld As IFieldEdit
            Dim GeomDef As IGeometryDefEdit
            Dim AvgNumPoints As Long
            Dim pUID As UID

            Try
                ' Cleared first so that a class left from an earlier call is not mistaken for the
                ' result of this one.
                FeatureClass = Nothing
                Call ParseFullPath(sFullPath)
                ' Stored before anything is opened so the creation branches can use it; an
                ' existing class overwrites it further down.
                pSR = SpatialReference
                'first try to open if the workspace exists
                If bWSExists = True Then
                    If bShapefile = True Then
                        'open the shapefile workspace
                        FeatureDatasetType = SE_FEATUREDATASOURCETYPE.SHAPEFILE
                        pWSF = New ShapefileWorkspaceFactory
                        ' A shapefile workspace is the directory itself, and the class is opened
                        ' by the file name without its extension.
                        pWS = pWSF.OpenFromFile(sDir, 0)
                        pFWS = pWS
                        If bFCExists = True Then
                            FeatureClass = pFWS.OpenFeatureClass(sName)
                        End If

                    ElseIf bPGDB = True Then
                        'open the personal geodatabase
                        FeatureDatasetType = SE_FEATUREDATASOURCETYPE.PERSONALGEODATABASE
                        pWSF = New AccessWorkspaceFactory
                        pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".mdb", 0)
                        pFWS = pWS
                        pWSEdit = pFWS

                        ' A class directly in the geodatabase root. A failed open is swallowed and
                        ' leaves FeatureClass Nothing, so the create branch below builds the class
                        ' instead.
                        If sFDS = "" Then
                            Try
                                FeatureClass = pFWS.OpenFeatureClass(sName)
                            Catch ex As Exception
                            End Try
                            If FeatureClass Is Nothing Then
                                'Not found
                            Else
                                bFCExists = True
                            End If
                        Else
                            Try
                                ' When the feature dataset cannot be opened it is created here,
                                ' which needs a defined spatial reference; without one the call
                                ' stops with status 10.
                                pFDS = pFWS.OpenFeatureDataset(sFDS)
                            Catch ex As Exception
                                If pSR Is Nothing OrElse TypeOf pSR Is UnknownCoordinateSystemClass Then
                                    MsgLog.AddMessage("The spatial reference has not been defined. Feature datasets in geodatabases cannot be automatically created without a defined spatial reference. Create the geodatabase structure first yourself, or see the setspatialreference command to set a default spatial reference in GME.", SEMessageType.mtError)
                                    ErrorStatus = 10
                                    OpenFeatureClass = ErrorStatus
                                    Exit Function
                                End If
                                pFDS = pFWS.CreateFeatureDataset(sFDS, pSR)
                            End Try

                            pFCC = pFDS

                            ' Walks the dataset's classes, comparing each dataset name with sName.
                            ' When none matches, FeatureClass stays Nothing and bFCExists stays
                            ' False, so the class is later created inside pFDS.
                            IEFC = pFCC.Classes
                            IFC = IEFC.Next
                            While Not IFC Is Nothing
                                IDS = IFC
                                If sName = IDS.Name Then
                                    bFCExists = True
                                    FeatureClass = IFC
                                    Exit While
                                End If
                                IFC = IEFC.Next
                            End While
                            IDS = Nothing
                            IEFC = Nothing
                        End If

                    ElseIf bFileGDB = True Then
                        'open the file geodatabase
                        FeatureDatasetType = SE_FEATUREDATASOURCETYPE.FILEGEODATABASE
                        ' Follows the same steps as the personal geodatabase branch above, with
                        ' the "name.gdb" folder as the workspace.
                        pWSF = New FileGDBWorkspaceFactory
                        pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".gdb", 0)
                        pFWS = pWS
                        pWSEdit = pFWS

                        If sFDS = "" Then
                            Try
                                FeatureClass = pFWS.OpenFeatureClass(sName)
                            Catch ex As Exception
                            End Try
                            If FeatureClass Is Nothing Then
                                'Not found
                            Else
                                bFCExists = True
                            End If
                        Else
                            Try
                                pFDS = pFWS.OpenFeatureDataset(sFDS)
                            Catch ex As Exception
                                If pSR Is Nothing OrElse TypeOf pSR Is UnknownCoordinateSystemClass Then
                                    MsgLog.AddMessage("The spatial reference has not been defined. Feature datasets in geodatabases cannot be automatically created without a defined spatial reference. Create the geodatabase structure first yourself, or see the setspatialreference command to set a default spatial reference in GME.", SEMessageType.mtError)
                                    ErrorStatus = 10
                                    OpenFeatureClass = ErrorStatus
                                    Exit Function
                                End If
                                pFDS = pFWS.CreateFeatureDataset(sFDS, pSR)
                            End Try

                            pFCC = pFDS

                            IEFC = pFCC.Classes
                            IFC = IEFC.Next
                            While Not IFC Is Nothing
                                IDS = IFC
                                If sName = IDS.Name Then
                                    bFCExists = True
                                    FeatureClass = IFC
                                    Exit While
                                End If
                                IFC = IEFC.Next
                            End While
                            IDS = Nothing
                            IEFC = Nothing
                        End If
                    End If
                Else
                    'Workspace is not found
                    If OpenOnly = True Then
                        ' With OpenOnly, a missing shapefile folder or geodatabase is an error and
                        ' nothing is created.
                        ErrorStatus = 1
                        MsgLog.AddMessage("The specified workspace does not exist. Cannot open dataset: " & sFullPath, SEMessageType.mtError)
                        OpenFeatureClass = ErrorStatus
                        Exit Function
                    Else
                        'create workspace when possible
                        If bShapefile = True Then
                            'createa shapefile
                            FeatureDatasetType = SE_FEATUREDATASOURCETYPE.SHAPEFILE
                            ' CreateDirectory does nothing when the folder already exists. This
                            ' branch therefore also handles a shapefile path given without an
                            ' extension, because ParseFullPath never sets bWSExists for such a
                            ' path.
                            System.IO.Directory.CreateDirectory(sDir)
                            If System.IO.Directory.Exists(sDir) = False Then
                                ErrorStatus = 2
                                MsgLog.AddMessage("Could not automatically create this directory: " & sDir, SEMessageType.mtError)
                                OpenFeatureClass = ErrorStatus
                                Exit Function
                            Else
                                pWSF = New ShapefileWorkspaceFactory
                                pFWS = pWSF.OpenFromFile(sDir, 0)
                            End If

                        Else
                            'createa geodatabase
                            If System.IO.Directory.Exists(sDir) = False Then
                                ' The parent folder has to exist before the workspace factory can
                                ' create the geodatabase inside it.
                                System.IO.Directory.CreateDirectory(sDir)
                                If System.IO.Directory.Exists(sDir) = False Then
                                    ErrorStatus = 2
                                    MsgLog.AddMessage("Could not automatically create this directory: " & sDir, SEMessageType.mtError)
                                    OpenFeatureClass = ErrorStatus
                                    Exit Function
                                End If
                            End If
                            'Cannot create feature class first, need to create the geodatabase first
                            'File geodatabase is supported
                            If pSR Is Nothing OrElse TypeOf pSR Is UnknownCoordinateSystemClass Then
                                ' Checked before the geodatabase is created, so a missing spatial
                                ' reference leaves no new geodatabase behind.
                                MsgLog.AddMessage("The spatial reference has not been defined. Feature classes in geodatabases cannot be automatically created without a defined spatial reference. Create the geodatabase structure first yourself, or see the setspatialreference command to set a default spatial reference in GME.", SEMessageType.mtError)
                                ErrorStatus = 10
                                OpenFeatureClass = ErrorStatus
                                Exit Function
                            End If
                            ' Any missing geodatabase is created as a file geodatabase, including
                            ' one whose name ended in ".mdb". The workspace is then opened from
                            ' "dir\name.gdb".
                            FeatureDatasetType = SE_FEATUREDATASOURCETYPE.FILEGEODATABASE
                            pPropertySet = New PropertySet
                            pWSF = New FileGDBWorkspaceFactory
                            ' Create builds the geodatabase from sDir and the bare name. The
                            ' returned name object is only kept for ReleaseCOMObjects, and the
                            ' workspace is opened again by its path.
                            pWSN = pWSF.Create(sDir, sGDBName, pPropertySet, 0)
                            pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".gdb", 0)
                            pFWS = pWS
                            pWSEdit = pFWS

                            ' A feature dataset named in the path is created in the new
                            ' geodatabase so the class can be created inside it further down.
                            If sFDS <> "" Then
                                pFDS = pFWS.CreateFeatureDataset(sFDS, pSR)
                            End If

                        End If
                    End If
                End If

                ' bFCExists is True either because ParseFullPath found the .shp file or because an
                ' open above succeeded.
                If bFCExists = True Then
                    'feature class exists, get its properties
                    pGeomType = FeatureClass.Fields.Field(FeatureClass.FindField(FeatureClass.ShapeFieldName)).GeometryDef.GeometryType
                    ' This first count has no filter; later WhereClause or selection settings
                    ' recount it.
                    FCnt = FeatureClass.FeatureCount(Nothing)
                    IGeoDS = FeatureClass
                    ' The class's own spatial reference replaces the one passed in, so
                    ' SpatialReference reports what the data actually uses.
                    pSR = IGeoDS.SpatialReference

                    'If the passed geometry is of the correct type, return an object reference
                    If GeometryType <> esriGeometryType.esriGeometryAny AndAlso pGeomType <> GeometryType Then
                        ' On a mismatch the call returns status 3, while FeatureClass still points
                        ' at the opened class.
                        ErrorStatus = 3
                        MsgLog.AddMessage("Specified feature dataset is of the wrong type: " & sFullPath & ". Should be: " & GeometryType.ToString, SEMessageType.mtError)
                        OpenFeatureClass = ErrorStatus
                        Exit Function
                    End If

                    OpenFeatureClass = 0
                    Exit Function

                ElseIf OpenOnly = True Then
                    ' Reached when the workspace exists but the class does not.
                    ErrorStatus = 1
                    MsgLog.AddMessage("The specified data source does not exist. Cannot open: " & sFullPath, SEMessageType.mtError)
                    OpenFeatureClass = ErrorStatus
                    Exit Function

                Else
                    'create the feature class
                    FCnt = 0
                    'Create the feature class fields
                    Flds = New Fields
                    ' FieldCount has to be set before fields are assigned by index. The new class
                    ' gets exactly two fields: the object ID at index 0 and Shape at index 1.
                    FldsEd = Flds
                    FldsEd.FieldCount = 2
                    Fld = New Field
                    ' Shapefiles get an ID field named "OID" and no class IDs. Geodatabases get
                    ' "OBJECTID", a simple-feature class ID and an average point count.
                    If bShapefile Then
                        With Fld
                            .Name = "OID"
                            .Type = esriFieldType.esriFieldTypeOID
                            .AliasName = "Object ID"
                            .IsNullable = False
                        End With
                        FldsEd.Field(0) = Fld

                        GeomDef = New GeometryDef
                        With GeomDef
                            .GeometryType = GeometryType
                            .HasM = False
                            .HasZ = False
                            .SpatialReference = pSR
                        End With

                        Fld = New Field
                        With Fld
                            .Name = "Shape"
                            .Type = esriFieldType.esriFieldTypeGeometry
                            .IsNullable = True
                            .Editable = True
                            .AliasName = "Shape"
                            .GeometryDef = GeomDef
                        End With

                        FldsEd.Field(1) = Fld
                        'Create the shapefile feature class
                        FeatureClass = pFWS.CreateFeatureClass(sName, FldsEd, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
                        OpenFeatureClass = 0
                        Exit Function
                    Else

                        'Make sure the name is valid
                        If IsValidGeodatabaseFeatureClassName(sName) = False Then
                            ' The name is checked before any geodatabase field is built; status 11
                            ' is returned without setting ErrorStatus.
                            MsgLog.AddMessage("The specified geodatabase feature class name is not valid. The name must not contain special characters, punctuation symbols, mathematical symbols or spaces, and should not start with a number. Underscores are allowed.", SEMessageType.mtError)
                            OpenFeatureClass = 11
                            Exit Function
                        End If
                        With Fld
                            .Name = "OBJECTID"
                            .Type = esriFieldType.esriFieldTypeOID
                            .AliasName = "Object ID"
                            .IsNullable = False
                        End With
                        FldsEd.Field(0) = Fld

                        ' Average point count hint for the geometry definition: 1 for points, 2
                        ' for polylines, 4 for polygons, and 1 for any other type, such as
                        ' esriGeometryAny.
                        AvgNumPoints = 1
                        Select Case GeometryType
                            Case esriGeometryType.esriGeometryPoint
                                AvgNumPoints = 1
                            Case esriGeometryType.esriGeometryPolyline
                                AvgNumPoints = 2
                            Case esriGeometryType.esriGeometryPolygon
                                AvgNumPoints = 4
                        End Select

                        GeomDef = New GeometryDef
                        With GeomDef
                            .AvgNumPoints = AvgNumPoints
                            .GeometryType = GeometryType
                            .HasM = False
                            .HasZ = False
                            .SpatialReference = pSR
                        End With

                        Fld = New Field
                        With Fld
                            .Name = "Shape"
                            .Type = esriFieldType.esriFieldTypeGeometry
                            .IsNullable = True
                            .Editable = True
                            .AliasName = "Shape"
                            .GeometryDef = GeomDef
                        End With

                        FldsEd.Field(1) = Fld
                        Flds = FldsEd

                        pUID = New UID
                        ' ProgID of the simple feature behaviour, given to CreateFeatureClass as
                        ' the new class's CLSID.
                        pUID.Value = "esriGeoDatabase.Feature"

                        ' When the path names a feature dataset, the class is created inside pFDS,
                        ' which was opened or created above; otherwise it goes in the workspace
                        ' root.
                        If sFDS = "" Then
                            FeatureClass = pFWS.CreateFeatureClass(sName, Flds, pUID, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
                        Else
                            FeatureClass = pFDS.CreateFeatureClass(sName, Flds, pUID, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
                        End If

                        OpenFeatureClass = 0
                        Exit Function
                    End If
                End If

            Catch ex As Exception
                ' Any failure above ends here: status 100 and the global G_ERROR flag are set.
                ' With G_DEBUG the error is only shown; otherwise it is rethrown to the caller.
                ErrorStatus = 100
                G_ERROR = True
                If G_DEBUG = True Then
                    Call ShowErrorMessage(ex)
                Else
                    Throw
                End If
            End Try
        End Function
#End Region

#Region "Valid name checker"
        ''' <summary>
        ''' Returns True only for a non-empty name made of letters, digits and underscores that does
        ''' not start with a digit. For example, "road_1" passes, "1road" fails on its leading
        ''' digit, "road-1" fails on the hyphen, and "road 1" fails on the space.
        ''' Char.IsLetterOrDigit accepts any Unicode letter or digit, not only ASCII ones.
        ''' </summary>
        Friend Function IsValidGeodatabaseFeatureClassName(ByVal Name As String) As Boolean
            Dim bValid As Boolean = True
            If Name = "" Then
                Return False
            End If

            ' Any space rejects the name. Otherwise the first listed character found rejects it,
            ' as does a leading digit or any other character that is not a letter, digit or underscore.
            If Name.Contains(" ") = False Then
                If Name.Contains(".") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("!") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("%") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("*") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("#") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("""") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("$") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("&") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("(") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains(")") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("+") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("-") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("/") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                If Name.Contains("\") = True Then
                    bValid = False
                    GoTo FINISH
                End If
                ' Indexing Name(0) is possible here because an empty name has already returned
                ' False.
                If Char.IsDigit(Name(0)) = True Then
                    bValid = False
                    GoTo FINISH
                End If
                For Each c As Char In Name
                    If Not (Char.IsLetterOrDigit(c) OrElse c = "_"c) Then
                        bValid = False
                        GoTo FINISH
                    End If
                Next
            Else
                bValid = False
            End If

FINISH:
            Return bValid
        End Function

#End Region

#Region "Selected/where filtering"

        ''' <summary>
        ''' Turning the option on recounts FCnt from the layer's selection. Turning it off does not
        ''' recount, so FeatureCount keeps the selection count until the next WhereClause assignment
        ''' or cursor request.
        ''' </summary>
        Friend Property UseSelectedFeaturesOnly() As Boolean
            Get
                Return bUseSelected
            End Get
            Set(ByVal Value As Boolean)
                bUseSelected = Value
                If bUseSelected = True Then
                    UpdateFCnt()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Nothing when no where clause is set; otherwise the filter built by the WhereClause
        ''' setter.
        ''' </summary>
        Friend ReadOnly Property QueryFilter() As IQueryFilter
            Get
                QueryFilter = pQF
            End Get
        End Property

        ''' <summary>
        ''' An empty string removes the filter, and any other value builds a new QueryFilter. Either
        ''' way the count is refreshed at once, so FeatureClass must already be open.
        ''' </summary>
        Friend Property WhereClause() As String
            Get
                WhereClause = sWhereClause
            End Get
            Set(ByVal Value As String)
                sWhereClause = Value
                If sWhereClause = "" Then
                    pQF = Nothing
                    bUseQF = False
                Else
                    pQF = New QueryFilter
                    pQF.WhereClause = sWhereClause
                    bUseQF = True
                End If
                Call UpdateFCnt()
            End Set
        End Property

        ''' <summary>
        ''' Recounts in this order of precedence: a where clause first, then the layer selection
        ''' when UseSelectedFeaturesOnly is on and FeatureLayer is set, and otherwise every feature
        ''' in the class. For example, with WhereClause "TYPE = 1" and the selection option on, the
        ''' count comes from the where clause and the selection is ignored.
        ''' </summary>
        Private Sub UpdateFCnt()
            If bUseQF = True Then
                FCnt = FeatureClass.FeatureCount(pQF)
            Else
                'slight problem with selected feature counts in layers. GetFeatureCursor should be called before
                'AND the cursor should not be recycled, i.e., while in an update loop
                If bUseSelected = True And Not FeatureLayer Is Nothing Then
                    Dim pFS As IFeatureSelection = FeatureLayer
                    FCnt = pFS.SelectionSet.Count
                Else
                    FCnt = FeatureClass.FeatureCount(Nothing)
                End If
            End If
        End Sub

#End Region

#Region "Workspace parser"

        ''' <summary>
        ''' Splits a path and inspects the disk, setting the path fields and flags. Everything after
        ''' the last "\" or "/" is the name part; a "!" at index 1 or later marks a geodatabase, and
        ''' a second "!" marks a feature dataset. For example, "D:\work\roads.gdb!transport!lines"
        ''' gives sDir "D:\work", sGDBName "roads", sFDS "transport", sName "lines" and bFileGDB,
        ''' with bWSExists True when the folder "D:\work\roads.gdb" exists.
        ''' </summary>
        Private Sub ParseFullPath(ByVal sFullpath As String)

            ' Every field is reset so nothing from an earlier path carries over.
            sDir = ""
            sName = ""
            sExt = ""
            sGDBName = ""
            sFDS = ""
            bWSExists = False
            bFCExists = False
            bShapefile = False
            bPGDB = False
            bFileGDB = False

            'get the directory
            sDir = sFullpath.Substring(0, sFullpath.LastIndexOfAny("\/".ToCharArray))
            ' The path must contain a backslash or "/". Without one, LastIndexOfAny returns -1 and
            ' the Substring above throws.
            sName = sFullpath.Substring(sFullpath.LastIndexOfAny("\/".ToCharArray) + 1)

            ' Because the test is "> 0", a name that begins with "!" is not treated as a
            ' geodatabase and falls through to the shapefile branch.
            If sName.IndexOf("!") > 0 Then
                'this is a geodatabase
                sGDBName = sName.Substring(0, sName.IndexOf("!"))
                sName = sName.Substring(sName.IndexOf("!") + 1)
                ' Only two levels are split off; any further "!" stays inside sName.
                If sName.IndexOf("!") > 0 Then
                    'this is a geodatabase feature dataset
                    sFDS = sName.Substring(0, sName.IndexOf("!"))
                    sName = sName.Substring(sName.IndexOf("!") + 1)
                End If

                If sGDBName.EndsWith(".gdb") Then
                    'this is a file geodatabase
                    bFileGDB = True
                    ' The four-character extension is removed so later code can append ".gdb" or
                    ' ".mdb" itself. EndsWith is case-sensitive here, so a name like "Roads.GDB"
                    ' goes to the branch without an extension instead.
                    sGDBName = sGDBName.Substring(0, sGDBName.Length - 4)

                    If System.IO.Directory.Exists(sDir & "\" & sGDBName & ".gdb") = True Then
                        bWSExists = True
                    End If
                ElseIf sGDBName.EndsWith(".mdb") Then
                    'this is a personal geodatabase
                    bPGDB = True
                    sGDBName = sGDBName.Substring(0, sGDBName.Length - 4)
                    If System.IO.File.Exists(sDir & "\" & sGDBName & ".mdb") = True Then
                        bWSExists = True
                    End If
                Else
                    'Is the file name given without extensions? If yes, what type of gdb is it?
                    If System.IO.File.Exists(sDir & "\" & sGDBName & ".mdb") = True Then
                        ' With no extension, a personal geodatabase is chosen only when a matching
                        ' ".mdb" file exists; otherwise a file geodatabase is assumed, whether or
                        ' not it exists.
                        bPGDB = True
                        bWSExists = True
                    Else
                        bFileGDB = True
                        If System.IO.Directory.Exists(sDir & "\" & sGDBName & ".gdb") = True Then
                            bWSExists = True
                        End If
                    End If
                End If
            Else

                ' Only when the name has an extension is it stripped and are the existence flags
                ' set, and the file test always looks for ".shp", whatever sExt holds. For
                ' example, "D:\work\wells.shp" gives sName "wells", and bFCExists is True when
                ' that file exists.
                bShapefile = True
                If sName.LastIndexOf(".") > 0 Then
                    sExt = sName.Substring(sName.LastIndexOf(".") + 1)
                    sName = sName.Substring(0, sName.LastIndexOf("."))
                    If System.IO.Directory.Exists(sDir) = True Then
                        bWSExists = True
                    End If
                    If System.IO.File.Exists(sDir & "\" & sName & ".shp") = True Then
                        bFCExists = True
                    End If
                End If
            End If
        End Sub

#End Region

#Region "Edit session managers, load only methods, RWEM"

        ''' <summary>
        ''' Acts only on geodatabases, and needs pWSEdit from OpenFeatureClass. It opens a session
        ''' without undo and redo, plus one edit operation. If the workspace is already being edited
        ''' it does nothing, so bEditing stays False and StopEditing later leaves that session
        ''' alone.
        ''' </summary>
        Friend Sub StartEditing()
            If bShapefile = False AndAlso pWSEdit.IsBeingEdited = False Then
                pWSEdit.StartEditing(False)
                pWSEdit.StartEditOperation()
                bEditing = True
            End If
        End Sub

        Friend Sub StartLoadOnlyMode()
        End Sub
        Friend Sub StopLoadOnlyMode()
        End Sub
        ''' <summary>
        ''' Ends the edit operation and then the session, saving the edits, but only for a session
        ''' this instance started. Errors are shown through ShowErrorMessage and not rethrown, so a
        ''' failed save raises no exception for the caller.
        ''' </summary>
        Friend Sub StopEditing()
            Try
                If bShapefile = False Then
                    If bEditing = True AndAlso Not pWSEdit Is Nothing Then
                        pWSEdit.StopEditOperation()
                        If pWSEdit.IsBeingEdited = True Then
                            pWSEdit.StopEditing(True)
                        End If
                        bEditing = False
                    End If
                End If
            Catch ex As Exception
                Call ShowErrorMessage(ex)
            End Try
        End Sub

#End Region

#Region "Cursor getters"

        ''' <summary>
        ''' Returns a non-recycling cursor, so each feature it yields is a separate object, and sets
        ''' FCnt to match the rows the cursor covers. Rows are chosen in this order: a where clause,
        ''' then the layer selection, then the optional spatial filter alone. While a selection is
        ''' in use pSF is ignored; with a where clause, pSF is used but its WhereClause is
        ''' overwritten, which changes the caller's filter object.
        ''' </summary>
        Friend Function GetFeatureCursor(Optional ByVal pSF As ISpatialFilter = Nothing) As IFeatureCursor

            Dim pFS As IFeatureSelection

            GetFeatureCursor = Nothing
            If bUseQF = False Then
                If bUseSelected = True And Not FeatureLayer Is Nothing Then
                    pFS = FeatureLayer
                    ' The selection set hands back the cursor through its output argument, so the
                    ' function result is filled inside this call.
                    pFS.SelectionSet.Search(Nothing, False, GetFeatureCursor)
                    FCnt = pFS.SelectionSet.Count
                Else
                    If pSF Is Nothing Then
                        FCnt = FeatureClass.FeatureCount(Nothing)
                        GetFeatureCursor = FeatureClass.Search(Nothing, False)
                    Else
                        FCnt = FeatureClass.FeatureCount(pSF)
                        GetFeatureCursor = FeatureClass.Search(pSF, False)
                    End If
                End If
            Else
                If pSF Is Nothing Then
                    FCnt = FeatureClass.FeatureCount(pQF)
                    GetFeatureCursor = FeatureClass.Search(pQF, False)
                Else
                    pSF.WhereClause = pQF.WhereClause
                    FCnt = FeatureClass.FeatureCount(pSF)
                    GetFeatureCursor = FeatureClass.Search(pSF, False)
                End If
            End If

        End Function

        ''' <summary>
        ''' Chooses rows and updates FCnt the same way as GetFeatureCursor, but returns an update
        ''' cursor. For a selection it goes through ISelectionSet2, whose Update method hands back
        ''' the cursor through its output argument.
        ''' </summary>
        Friend Function GetUpdateCursor(Optional ByVal pSF As ISpatialFilter = Nothing) As IFeatureCursor

            Dim pFS2 As ISelectionSet2
            Dim pFS As IFeatureSelection
            GetUpdateCursor = Nothing

            If bUseQF = False Then
                If bUseSelected = True And Not FeatureLayer Is Nothing Then
                    pFS = FeatureLayer
                    pFS2 = pFS.SelectionSet
                    pFS2.Update(Nothing, False, GetUpdateCursor)
                    FCnt = pFS2.Count
                Else
                    If pSF Is Nothing Then
                        FCnt = FeatureClass.FeatureCount(Nothing)
                        GetUpdateCursor = FeatureClass.Update(Nothing, False)
                    Else
                        FCnt = FeatureClass.FeatureCount(pSF)
                        GetUpdateCursor = FeatureClass.Update(pSF, False)
                    End If
                End If
            Else
                If pSF Is Nothing Then
                    FCnt = FeatureClass.FeatureCount(pQF)
                    GetUpdateCursor = FeatureClass.Update(pQF, False)
                Else
                    pSF.WhereClause = pQF.WhereClause
                    FCnt = FeatureClass.FeatureCount(pSF)
                    GetUpdateCursor = FeatureClass.Update(pSF, False)
                End If
            End If

        End Function


#End Region

#Region "Closing/releasing; general COM object releaser"

        ''' <summary>
        ''' Stops any session this instance started and drops the workspace references without
        ''' releasing them; bClosed records the call. COM release is left to ReleaseCOMObjects.
        ''' </summary>
        Friend Sub Close()
            StopEditing()
            pWSEdit = Nothing
            If Not pFWS Is Nothing Then
                pFWS = Nothing
            End If
            bClosed = True
        End Sub

        ''' <summary>
        ''' Passes the stored COM references, including FeatureClass and the caller-assigned
        ''' FeatureLayer, to the shared ReleaseCOMObject helper one by one.
        ''' </summary>
        Friend Sub ReleaseCOMObjects()
            ReleaseCOMObject(pSchLock)
            ReleaseCOMObject(FeatureClass)
            ReleaseCOMObject(FeatureLayer)
            ReleaseCOMObject(pFCur)
            ReleaseCOMObject(pF)
            ReleaseCOMObject(pWSF)
            ReleaseCOMObject(pWS)
            ReleaseCOMObject(pFWS)
            ReleaseCOMObject(pWSN)
            ReleaseCOMObject(pPropertySet)
            ReleaseCOMObject(pWSEdit)
            ReleaseCOMObject(pEnumDSName)
            ReleaseCOMObject(pDSName)
            ReleaseCOMObject(pFeatureClassLoad)
            ReleaseCOMObject(pDS)
            ReleaseCOMObject(pQF)
            ReleaseCOMObject(pFDS)
            ReleaseCOMObject(pFCC)

        End Sub


#End Region

#End Region

    End Class
End Namespace
