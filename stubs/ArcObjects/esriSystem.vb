' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.esriSystem): the types and members the program calls.
' Members not yet given their behaviour throw NotImplementedException (see README).

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeEngine = 10
        esriLicenseProductCodeArcServer = 30
        esriLicenseProductCodeArcView = 40
        esriLicenseProductCodeArcEditor = 50
        esriLicenseProductCodeArcInfo = 60
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 10
        esriLicenseNotLicensed = 20
        esriLicenseUnavailable = 30
        esriLicenseFailure = 40
        esriLicenseAlreadyInitialized = 50
        esriLicenseNotInitialized = 60
        esriLicenseCheckedOut = 70
        esriLicenseCheckedIn = 80
    End Enum

    Public Enum esriExtensionState
        esriESEnabled = 1
        esriESDisabled = 2
        esriESUnavailable = 4
    End Enum

    Public Interface IAoInitialize
        Function IsProductCodeAvailable(ProductCode As esriLicenseProductCode) As esriLicenseStatus
        Function Initialize(ProductCode As esriLicenseProductCode) As esriLicenseStatus
        Sub Shutdown()
    End Interface

    Public Interface ILicenseInformation
        Function GetLicenseProductName(ProductCode As esriLicenseProductCode) As String
    End Interface

    Public Interface IClone
        Function Clone() As IClone
        Function IsEqual(other As IClone) As Boolean
    End Interface

    Public Interface IStringArray
        Sub Add(s As String)
        Sub RemoveAll()
    End Interface

    Public Interface IDoubleArray
        Sub Add(d As Double)
    End Interface

    Public Interface IPropertySet
        Sub SetProperty(Name As String, Value As Object)
    End Interface

    Public Interface IExtensionConfig
        Property State() As esriExtensionState
    End Interface

    Public Interface IUID
        Property Value() As Object
    End Interface

    Public Interface IExtensionManager
        Function FindExtension(extensionRef As Object) As Object
    End Interface

    Public Interface IExtensionManagerAdmin
        Sub AddExtension(extensionCLSID As UID, initializationData As Object)
    End Interface

    Public Interface IName
        Function Open() As Object
    End Interface

    Public Class AoInitialize
        Implements IAoInitialize, ILicenseInformation
        Public Function IsProductCodeAvailable(ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
            Return esriLicenseStatus.esriLicenseUnavailable
        End Function
        Public Function Initialize(ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function
        Public Sub Shutdown() Implements IAoInitialize.Shutdown
        End Sub
        Public Function GetLicenseProductName(ProductCode As esriLicenseProductCode) As String Implements ILicenseInformation.GetLicenseProductName
            Return ProductCode.ToString()
        End Function
    End Class

    Public Class AoInitializeClass
        Inherits AoInitialize
    End Class

    Public Class UID
        Implements IUID
        Private Held As Object
        Public Property Value() As Object Implements IUID.Value
            Get
                Return Held
            End Get
            Set(newValue As Object)
                Held = newValue
            End Set
        End Property
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Class StrArray
        Implements IStringArray
        Friend ReadOnly Items As New List(Of String)
        Public Sub Add(s As String) Implements IStringArray.Add
            Items.Add(s)
        End Sub
        Public Sub RemoveAll() Implements IStringArray.RemoveAll
            Items.Clear()
        End Sub
    End Class

    Public Class DoubleArray
        Implements IDoubleArray
        Friend ReadOnly Items As New List(Of Double)
        Public Sub Add(d As Double) Implements IDoubleArray.Add
            Items.Add(d)
        End Sub
    End Class

    Public Class PropertySet
        Implements IPropertySet
        Private ReadOnly Held As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Sub SetProperty(Name As String, Value As Object) Implements IPropertySet.SetProperty
            Held(Name) = Value
        End Sub
        Friend Function GetProperty(name As String) As Object
            Dim v As Object = Nothing
            Held.TryGetValue(name, v)
            Return v
        End Function
    End Class

    Public Class PropertySetClass
        Inherits PropertySet
    End Class

    Public Class ExtensionManager
        Implements IExtensionManager, IExtensionManagerAdmin
        Public Function FindExtension(extensionRef As Object) As Object Implements IExtensionManager.FindExtension
            Throw NotYet()
        End Function
        Public Sub AddExtension(extensionCLSID As UID, initializationData As Object) Implements IExtensionManagerAdmin.AddExtension
            Throw NotYet()
        End Sub
    End Class

    Public Class ExtensionManagerClass
        Inherits ExtensionManager
    End Class

    Public Interface INamedSet
        ReadOnly Property ItemByName(Name As String) As Object
    End Interface
End Namespace
