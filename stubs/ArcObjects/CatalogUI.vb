' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.CatalogUI): the catalog dialog, as WinForms file dialogs
' answering with the path chosen.

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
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
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface IGxDialog
        Property AllowMultiSelect() As Boolean
        Property ButtonCaption() As String
        Property Title() As String
        Property ObjectFilter() As IGxObjectFilter
        Function DoModalOpen(parentWindow As Integer, ByRef Selection As IEnumGxObject) As Boolean
        Function DoModalSave(parentWindow As Integer) As Boolean
        ReadOnly Property FinalLocation() As IGxObject
        Property Name() As String
    End Interface

    ''' <summary>
    ''' DoModalOpen shows an open file dialog offering what the object filter offers and answers with
    ''' the files chosen as datasets; DoModalSave shows a save file dialog and answers with the folder
    ''' chosen (FinalLocation) and the name typed (Name). Both return False when the dialog is cancelled.
    ''' </summary>
    Public Class GxDialog
        Implements IGxDialog
        Public Property AllowMultiSelect() As Boolean Implements IGxDialog.AllowMultiSelect
        Public Property ButtonCaption() As String Implements IGxDialog.ButtonCaption
        Public Property Title() As String Implements IGxDialog.Title
        Public Property ObjectFilter() As IGxObjectFilter Implements IGxDialog.ObjectFilter
        Public Property Name() As String Implements IGxDialog.Name
        Private Location As IGxObject

        Public Function DoModalOpen(parentWindow As Integer, ByRef Selection As IEnumGxObject) As Boolean Implements IGxDialog.DoModalOpen
            Using d As New System.Windows.Forms.OpenFileDialog With {.Title = Title, .Multiselect = AllowMultiSelect, .Filter = GxFilters.FileFilter(ObjectFilter)}
                If d.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
                Selection = New EnumGxObject(d.FileNames.Select(Function(f) DirectCast(New GxDataset(f), IGxObject)))
                Return True
            End Using
        End Function
        Public Function DoModalSave(parentWindow As Integer) As Boolean Implements IGxDialog.DoModalSave
            Using d As New System.Windows.Forms.SaveFileDialog With {.Title = Title, .FileName = Name, .Filter = GxFilters.FileFilter(ObjectFilter), .OverwritePrompt = False}
                If d.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
                Location = New GxFolder With {.Folder = System.IO.Path.GetDirectoryName(d.FileName)}
                Name = System.IO.Path.GetFileName(d.FileName)
                Return True
            End Using
        End Function
        Public ReadOnly Property FinalLocation() As IGxObject Implements IGxDialog.FinalLocation
            Get
                Return Location
            End Get
        End Property
    End Class

    Public Class GxDialogClass
        Inherits GxDialog
    End Class
End Namespace
