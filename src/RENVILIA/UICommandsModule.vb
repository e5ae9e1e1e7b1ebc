' Collects the distinct category names found in the semicolon-separated Category text of every
' command definition into the module-wide G_CategoryList array, then sorts them.
Imports System.Windows.Forms
Imports System.Reflection

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem

Namespace RENVILIA
Partial Module UICommandsModule

    Friend G_CommandArray() As UICommandDefinition
    Friend G_CategoryList() As String

    Friend Sub CreateCategoryList()
        ' Seeds the list from the first command, so G_CommandArray must hold at least one entry;
        ' that entry's names are added without a duplicate check.
        G_CategoryList = Split(G_CommandArray(0).Category, ";")
        For i As Integer = 1 To G_CommandArray.GetUpperBound(0)
            Dim parts() As String = Split(G_CommandArray(i).Category, ";")
            For j As Integer = 0 To parts.GetUpperBound(0)
                Dim found As Boolean = False
                ' A linear search through the names collected so far; for example, after "A;B" the
                ' entry "B;C" adds only C.
                For k As Integer = 0 To G_CategoryList.GetUpperBound(0)
                    If parts(j) = G_CategoryList(k) Then
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    ' Grows the array by one slot for each new name.
                    ReDim Preserve G_CategoryList(0 To G_CategoryList.GetUpperBound(0) + 1)
                    G_CategoryList(G_CategoryList.GetUpperBound(0)) = parts(j)
                End If
            Next
        Next i
        ' Sorting happens only after every name is collected, so the search above runs over
        ' unsorted data.
        Array.Sort(G_CategoryList)
    End Sub

End Module
End Namespace
