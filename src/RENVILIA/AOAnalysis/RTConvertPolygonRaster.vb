' Burns polygon features into a single-band raster, either a new one sized from the feature class
' extent or an existing one held by an RTRasterWriter. Calculate walks the features with a cursor.
' For each shape it turns the envelope into an inclusive window of cell indices (CMin, CMax, RMin,
' RMax), reads that pixel block, and calls CalculatePolygonOverLapWindow to fill bInsidePoly with
' the cells whose centres fall inside the polygon. Flagged cells receive 1, a field value or a
' string code, either written over the old value or combined with it by add, subtract, multiply or
' divide, and the block is then written back. The input, the output path and cell size (or
' RasterToUpdate) and the operation must be set before Calculate, and errors and cancels travel
' through G_ERROR and G_CANCEL_ALL_PROCESSING.
#Region " Imports "

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

#End Region

Namespace RENVILIA.AOAnalysis

''' <summary>
''' Progress is reported through the inherited StatusMessage and InformProgress. Window bounds and
''' the inside mask are kept in fields that Calculate and CalculatePolygonOverLapWindow share.
''' </summary>
Friend Class RTConvertPolygonRaster
    Inherits BTProgressMonitor

#Region " Class Member Variables "

    ''' <summary>
    ''' Must be set before Calculate, which reads its FeatureClass, cursor, feature count and
    ''' spatial reference.
    ''' </summary>
    Private FCI As UTFeatureClassInterface = Nothing '  Input feature layer or class. 

    '  Output raster dataset or 
    Private pORDS As IRasterDataset
    Private pRBC As IRasterBandCollection
    Private pRP As IRasterProps
    Private pRB As IRasterBand
    ''' <summary>
    ''' Either Calculate creates it for a new raster, or RasterToUpdate supplies it. Calculate
    ''' releases it and sets it to Nothing when it finishes.
    ''' </summary>
    Private RW As RTRasterWriter = Nothing

    Private sOut As String
    ''' <summary>
    ''' Calculate puts one polygon copy here for each feature, and CalculatePolygonOverLapWindow
    ''' loops over every entry.
    ''' </summary>
    Private aPolys() As IPolygon

    ''' <summary>
    ''' Indexed (column, row) relative to the current window, in the same order as the pixel array.
    ''' The ReDim for each window resets every entry to False.
    ''' </summary>
    Private bInsidePoly(,) As Boolean '  For a specific input feature, evaluates which 
    '  pixels are contained in the polygon.

    Private RCellSize As Double

    ''' <summary>
    ''' Lower-left corner of the output grid in map units. It comes from RW when updating and from
    ''' the feature class extent otherwise.
    ''' </summary>
    Private RExtXMin As Double
    Private RExtYMin As Double

    ''' <summary>
    ''' Inclusive cell-index bounds of the current window, with columns counted from the raster's
    ''' left edge and rows from its top edge. Calculate sets them and CalculatePolygonOverLapWindow
    ''' reads them.
    ''' </summary>
    Private CMin As Integer = 0
    Private CMax As Integer = 0
    Private RMin As Integer = 0
    Private RMax As Integer = 0

    Private bUpdateExistingRaster As Boolean = False

    ''' <summary>
    ''' Giving True to any setter leaves exactly one of these five flags True. Overwrite is the
    ''' default.
    ''' </summary>
    Private bOverwrite As Boolean = True
    Private bOperationAdd As Boolean = False
    Private bOperationSubtract As Boolean = False
    Private bOperationMultiply As Boolean = False
    Private bOperationDivide As Boolean = False

#End Region

#Region " Class Constructor "

    Friend Sub New()
    End Sub

#End Region

#Region " Class Property Procedures "

    ' <summary> Input feature class interface. </summary>
    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            ' Nothing is ignored, so an earlier input stays in place.
            If (Value IsNot Nothing) Then FCI = Value
        End Set
    End Property

    ' <summary> Enable the instance to update an existing raster dataset/band. </summary>
    Friend WriteOnly Property RasterToUpdate() As RTRasterWriter
        Set(ByVal Value As RTRasterWriter)
            ' Setting any value, even Nothing, switches Calculate to update mode. In that mode the
            ' field-type checks, the .img switch and the string coding are skipped, and the grid
            ' comes from the writer.
            RW = Value
            bUpdateExistingRaster = True
        End Set
    End Property

#End Region

#Region " Class Public Subroutines "

    ''' <summary>
    ''' Path of a new raster, read only when no raster to update was given. For double fields a .tif
    ''' or extensionless path is changed to .img.
    ''' </summary>
    Friend Sub OutputRaster(ByVal sFullPath As String)
        sOut = sFullPath
    End Sub

    ''' <summary>
    ''' Used only when creating a raster. A zero cell size makes the row and column counts overflow
    ''' when they are converted to Integer.
    ''' </summary>
    Friend Sub OutputRasterCellSize(ByVal CellSize As Double)
        RCellSize = CellSize
    End Sub

#End Region

#Region " Class Private Functions "

    Private Function DoesOutputAlreadyExist() As Boolean

        '  Determine whether the output files exists.

        If ((sOut.IndexOf("!") > -1) = False) Then
            If sOut.EndsWith(".img") Or sOut.EndsWith(".tif") Then

                If System.IO.File.Exists(sOut) Then Return True

            Else

                If System.IO.Directory.Exists(sOut) Then Return True

            End If
        End If

        Return False
    End Function

#End Region

#Region " Set Operation "

    ''' <summary>
    ''' Giving False here clears bOverwrite and sets all four arithmetic flags, so Calculate takes
    ''' the add branch, the first one it tests after overwrite.
    ''' </summary>
    Friend WriteOnly Property SetOperationOverwrite() As Boolean
        Set(ByVal value As Boolean)
            bOverwrite = value
            bOperationAdd = Not value
            bOperationSubtract = Not value
            bOperationMultiply = Not value
            bOperationDivide = Not value
        End Set
    End Property

    ''' <summary>
    ''' Giving False to any of the four arithmetic setters sets bOverwrite True. Because Calculate
    ''' tests bOverwrite first, the result is overwrite.
    ''' </summary>
    Friend WriteOnly Property SetOperationAdd() As Boolean
        Set(ByVal value As Boolean)
            bOverwrite = Not value
            bOperationAdd = value
            bOperationSubtract = Not value
            bOperationMultiply = Not value
            bOperationDivide = Not value
        End Set
    End Property

    Friend WriteOnly Property SetOperationSubtract() As Boolean
        Set(ByVal value As Boolean)
            bOverwrite = Not value
            bOperationAdd = Not value
            bOperationSubtract = value
            bOperationMultiply = Not value
            bOperationDivide = Not value
        End Set
    End Property

    Friend WriteOnly Property SetOperationMultiply() As Boolean
        Set(ByVal value As Boolean)
            bOverwrite = Not value
            bOperationAdd = Not value
            bOperationSubtract = Not value
            bOperationMultiply = value
            bOperationDivide = Not value
        End Set
    End Property

    Friend WriteOnly Property SetOperationDivide() As Boolean
        Set(ByVal value As Boolean)
            bOverwrite = Not value
            bOperationAdd = Not value
            bOperationSubtract = Not value
            bOperationMultiply = Not value
            bOperationDivide = value
        End Set
    End Property

#End Region

#Region " Calculate Subroutine "

    ''' <summary>
    ''' Returns True only when neither G_ERROR nor G_CANCEL_ALL_PROCESSING is set at the end. An
    ''' empty sField burns 1 into every covered cell instead of a field value.
    ''' </summary>
    Friend Function Calculate(ByVal sField As String) As Boolean

        ' <summary> Do the work. </summary>

        Dim bOutputSetToOnes As Boolean = False
        Dim nFieldIndex As Integer
        Dim nColumnIndexWindow As Integer, nRowIndexWindow As Integer
        Dim nWriterRows As Integer, nWriterCols As Integer

        Dim xMaxPoly As Double = -999
        Dim xMinPoly As Double = -999
        Dim yMaxPoly As Double = -999
        Dim yMinPoly As Double = -999

        Dim PBI As IPixelBlock3 = Nothing '  Pixel block interface.
        Dim pixVal As Object '  Pixel value.
        Dim nUnique As Integer

        Dim sUniqueValues() As String = Nothing
        Dim ListUniqueValues As Boolean = False
        Dim sInputFeatureStringValue As String = ""

        Dim cur As ICursor = Nothing

        Dim OcFC As IFeatureCursor = Nothing
        Dim OFT As IFeature = Nothing

        Try

            ' An empty name needs no field lookup and is treated below as a small-integer field,
            ' so a new raster gets 16-bit cells holding 1.
            If sField = "" Then
                bOutputSetToOnes = True
            Else
                nFieldIndex = FCI.FeatureClass.FindField(sField)
                If nFieldIndex = -1 Then
                    MsgLog.AddMessage("Could not find the specified field.", SEMessageType.mtError)
                    G_ERROR = True : Return False
                End If
            End If

            ' Grid size and origin come from the writer, and the loop below reads its cell size
            ' and extent through RW.
            If bUpdateExistingRaster Then

                nWriterRows = RW.Rows
                nWriterCols = RW.Columns

                RExtXMin = RW.XMin
                RExtYMin = RW.YMin

            Else

                Dim nfldType As ESRI.ArcGIS.Geodatabase.rstPixelType

                ' The field type picks the pixel type of the new raster. OID, GUID, GlobalID and
                ' any type without its own Case stop the run with an error.
                Select Case If(bOutputSetToOnes, esriFieldType.esriFieldTypeSmallInteger, FCI.FeatureClass.Fields.Field(nFieldIndex).Type)

                    Case esriFieldType.esriFieldTypeDouble

                        nfldType = rstPixelType.PT_DOUBLE
                        ' Only double fields force the IMG format. For example, out\a.tif becomes
                        ' out\a.img and out\grid becomes out\grid.img. The message is logged as an
                        ' error, but the run goes on.
                        If (Not sOut.EndsWith(".img")) Then
                            MsgLog.AddMessage("Double precision values are only supported by the IMG raster format. Attempting to change the format of the output automatically.", SEMessageType.mtError)
                            If sOut.EndsWith(".tif") Then
                                sOut = sOut.Substring(0, sOut.Length - 3) & "img"
                            Else
                                sOut += ".img"
                            End If
                        End If

                    Case esriFieldType.esriFieldTypeInteger : nfldType = rstPixelType.PT_LONG

                    Case esriFieldType.esriFieldTypeOID : MsgLog.AddMessage("The specified field type cannot be converted to raster. Please select a numeric field.", SEMessageType.mtError) : G_ERROR = True : Return False

                    Case esriFieldType.esriFieldTypeSingle : nfldType = rstPixelType.PT_FLOAT

                    Case esriFieldType.esriFieldTypeSmallInteger : nfldType = rstPixelType.PT_SHORT

                    Case esriFieldType.esriFieldTypeString

                        nfldType = rstPixelType.PT_SHORT
                        ' Each distinct string gets the code index + 1, so 0 is never used as a
                        ' code. After the loop, the raster table gets the strings back.
                        sUniqueValues = Utilities.VectorUniqueValues(FCI, sField, 0)
                        ListUniqueValues = True
                        ' Codes are labels, so they are written as they are and never combined
                        ' arithmetically.
                        Me.SetOperationOverwrite = True

                        ' Codes run up to upper bound + 1 and must fit a 16-bit cell. An upper
                        ' bound of 32766 gives the largest code, 32767, and one more value would
                        ' not fit.
                        If (sUniqueValues.GetUpperBound(0) > 32766) Then
                            MsgLog.AddMessage("The specified string field contains too many unique values (>32767) and cannot be converted to raster.", SEMessageType.mtError)
                            G_ERROR = True : Return False
                        End If

                    Case esriFieldType.esriFieldTypeGUID

                        MsgLog.AddMessage("The specified field type cannot be converted to raster. Please select a numeric field.", SEMessageType.mtError)
                        G_ERROR = True : Return False

                    Case esriFieldType.esriFieldTypeGlobalID

                        MsgLog.AddMessage("The specified field type cannot be converted to raster. Please select a numeric field.", SEMessageType.mtError)
                        G_ERROR = True : Return False

                    Case Else

                        MsgLog.AddMessage("The specified field type cannot be converted to raster. Please select a numeric field.", SEMessageType.mtError)
                        G_ERROR = True : Return False

                End Select

                Dim GDS As IGeoDataset = FCI.FeatureClass

                ' Extent divided by cell size, truncated, plus one cell. For example, width 95
                ' with cell 10 gives Int(9.5) + 1 = 10 columns, and width 100 gives 11, so the
                ' grid always reaches past the extent's right and top edges.
                nWriterRows = Int((GDS.Extent.YMax - GDS.Extent.YMin) / RCellSize) + 1
                nWriterCols = Int((GDS.Extent.XMax - GDS.Extent.XMin) / RCellSize) + 1

                RExtXMin = GDS.Extent.XMin
                RExtYMin = GDS.Extent.YMin

                RW = New RTRasterWriter(MsgLog)

                RW.OpenRasterDataset( _
                    sOut, nfldType, 1, RCellSize, RCellSize, nWriterRows, nWriterCols, _
                    RExtXMin, RExtYMin, FCI.SpatialReference)

                ' A G_ERROR set while the dataset was opened stops the run here.
                If G_ERROR Then Return False

            End If

            ' Nothing as the filter, so every feature is visited.
            OcFC = FCI.GetFeatureCursor(Nothing)
            OFT = OcFC.NextFeature

            Dim nNumRecords As Integer = FCI.FeatureCount
            Dim nCurrentRecordIndex As Integer = 0

            While (OFT IsNot Nothing)

                nCurrentRecordIndex += 1

                StatusMessage = "Converting polygons... "
                ' Percentage of features read so far. For the 3rd of 12 features, Int(300 / 12) =
                ' 25.
                InformProgress(Int((nCurrentRecordIndex * 100) / nNumRecords))

                ' Features with no shape or an empty shape are skipped, but the cursor still moves
                ' on below.
                If (OFT.Shape IsNot Nothing) AndAlso (OFT.Shape.IsEmpty = False) Then

                    ' Envelope is not empty.

                    xMaxPoly = OFT.Extent.XMin
                    ' xMaxPoly holds the feature's smallest X and xMinPoly its largest. yMaxPoly
                    ' and yMinPoly follow the same pattern, and the code below relies on it.
                    xMinPoly = OFT.Extent.XMax
                    yMaxPoly = OFT.Extent.YMin
                    yMinPoly = OFT.Extent.YMax

                    ' The feature is drawn only when its envelope overlaps the raster's: its
                    ' smallest X is below XMax, its largest X is above XMin, and the same holds
                    ' for Y. Envelopes that only touch an edge are skipped.
                    If Not ((xMaxPoly >= RW.XMax) OrElse (xMinPoly <= RW.XMin) OrElse _
                            (yMaxPoly >= RW.YMax) OrElse (yMinPoly <= RW.YMin)) Then

                        ' Clamps the envelope to the raster extent so the cell indices below stay
                        ' inside the grid.
                        If xMaxPoly < RW.XMin Then xMaxPoly = RW.XMin
                        If xMinPoly > RW.XMax Then xMinPoly = RW.XMax
                        If yMaxPoly < RW.YMin Then yMaxPoly = RW.YMin
                        If yMinPoly > RW.YMax Then yMinPoly = RW.YMax

                        ' Columns are counted from the left edge and rows from the top, truncated.
                        ' For example, XMin 0, cell 10 and feature X from 25 to 47 give CMin 2 and
                        ' CMax 4. YMax 100 with Y from 62 to 87 gives RMin 1 and RMax 3.
                        CMin = Int((xMaxPoly - RW.XMin) / RW.CellSizeX)
                        CMax = Int((xMinPoly - RW.XMin) / RW.CellSizeX)
                        RMin = Int((RW.YMax - yMinPoly) / RW.CellSizeY)
                        RMax = Int((RW.YMax - yMaxPoly) / RW.CellSizeY)

                        ' A coordinate on the far edge maps to an index one past the last cell.
                        ' For example, X = XMax = 100 with 10 columns gives 10, which is clamped
                        ' to 9.
                        If CMax >= nWriterCols Then CMax = nWriterCols - 1
                        If RMax >= (nWriterRows - 1) Then RMax = nWriterRows - 1

                        ReDim aPolys(0)
                        ' A copy, so the simplify step in CalculatePolygonOverLapWindow does not
                        ' touch the feature's own shape.
                        aPolys(0) = OFT.ShapeCopy

                        ' Pixel block for the window. Its band 0 array is indexed (column, row)
                        ' from the window's top-left cell.
                        PBI = RW.GetWriterWindowSpecific(RMin, RMax, CMin, CMax, True)

                        pixVal = PBI.PixelData(0)

                        ' Needs CMin to RMax, aPolys and the window just requested, and fills
                        ' bInsidePoly for this feature.
                        CalculatePolygonOverLapWindow()
                        If G_CANCEL_ALL_PROCESSING Then Return False

                        ' The branches below differ only in what a flagged cell receives. Cells
                        ' outside the polygon keep the value read from the raster.
                        If bOverwrite Then

                            If bOutputSetToOnes Then

                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            pixVal(nColumnIndexWindow, nRowIndexWindow) = 1
                                        End If
                                    Next
                                Next

                            ElseIf ListUniqueValues Then

                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            sInputFeatureStringValue = CStr(OFT.Value(nFieldIndex))
                                            ' Linear search. When no entry matches, the loop ends
                                            ' with nUnique one past the upper bound and the cell
                                            ' is left as it was. For example, values A and B with
                                            ' a feature value of B give index 1 and code 2.
                                            For nUnique = 0 To sUniqueValues.GetUpperBound(0)
                                                If sInputFeatureStringValue = sUniqueValues(nUnique) Then Exit For
                                            Next
                                            If nUnique <> sUniqueValues.GetUpperBound(0) + 1 Then
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = nUnique + 1
                                            End If
                                        End If
                                    Next
                                Next

                            Else

                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            pixVal(nColumnIndexWindow, nRowIndexWindow) = OFT.Value(nFieldIndex)
                                        End If
                                    Next
                                Next

                            End If

                        ElseIf bOperationAdd Then

                            ' A NoData mask value of 0 means the cell holds no value yet, so it
                            ' takes 1. Otherwise 1 is added, which makes each cell a count of the
                            ' polygons covering it.
                            If bOutputSetToOnes Then

                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            If (PBI.GetNoDataMaskVal(0, nColumnIndexWindow, nRowIndexWindow) = 0) Then
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = 1
                                            Else
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = pixVal(nColumnIndexWindow, nRowIndexWindow) + 1
                                            End If
                                        End If
                                    Next
                                Next

                            Else

                                ' NoData cells take the field value, and valid cells have it
                                ' added.
                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            If (PBI.GetNoDataMaskVal(0, nColumnIndexWindow, nRowIndexWindow) = 0) Then
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = OFT.Value(nFieldIndex)
                                            Else
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = pixVal(nColumnIndexWindow, nRowIndexWindow) + OFT.Value(nFieldIndex)
                                            End If
                                        End If
                                    Next
                                Next

                            End If

                        ElseIf bOperationSubtract Then

                            ' A NoData cell starts at 1, not -1, and a valid cell is reduced by 1.
                            If bOutputSetToOnes Then

                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            If (PBI.GetNoDataMaskVal(0, nColumnIndexWindow, nRowIndexWindow) = 0) Then
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = 1
                                            Else
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = pixVal(nColumnIndexWindow, nRowIndexWindow) - 1
                                            End If
                                        End If
                                    Next
                                Next

                            Else

                                ' NoData cells take the field value, and valid cells have it
                                ' subtracted.
                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            If (PBI.GetNoDataMaskVal(0, nColumnIndexWindow, nRowIndexWindow) = 0) Then
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = OFT.Value(nFieldIndex)
                                            Else
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = pixVal(nColumnIndexWindow, nRowIndexWindow) - OFT.Value(nFieldIndex)
                                            End If
                                        End If
                                    Next
                                Next

                            End If

                        ElseIf bOperationMultiply Then

                            ' Multiplying by 1 leaves a valid cell unchanged, so only NoData cells
                            ' inside the polygon are written, as 1.
                            If bOutputSetToOnes Then

                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If (bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True) AndAlso _
                                        (PBI.GetNoDataMaskVal(0, nColumnIndexWindow, nRowIndexWindow) = 0) Then
                                            pixVal(nColumnIndexWindow, nRowIndexWindow) = 1
                                        End If
                                    Next
                                Next

                            Else

                                ' NoData cells take the field value, and valid cells are
                                ' multiplied by it.
                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            If (PBI.GetNoDataMaskVal(0, nColumnIndexWindow, nRowIndexWindow) = 0) Then
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = OFT.Value(nFieldIndex)
                                            Else
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = pixVal(nColumnIndexWindow, nRowIndexWindow) * OFT.Value(nFieldIndex)
                                            End If
                                        End If
                                    Next
                                Next

                            End If

                        Else

                            ' Reached when no other operation flag is set, which is the divide
                            ' case. As with multiply, dividing by 1 changes nothing, so only
                            ' NoData cells become 1.
                            If bOutputSetToOnes Then

                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If (bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True) AndAlso _
                                        (PBI.GetNoDataMaskVal(0, nColumnIndexWindow, nRowIndexWindow) = 0) Then
                                            pixVal(nColumnIndexWindow, nRowIndexWindow) = 1
                                        End If
                                    Next
                                Next

                            Else

                                ' NoData cells take the field value, and valid cells are divided
                                ' by it as described below.
                                For nRowIndexWindow = 0 To RMax - RMin
                                    For nColumnIndexWindow = 0 To CMax - CMin
                                        If bInsidePoly(nColumnIndexWindow, nRowIndexWindow) = True Then
                                            If (PBI.GetNoDataMaskVal(0, nColumnIndexWindow, nRowIndexWindow) = 0) Then
                                                pixVal(nColumnIndexWindow, nRowIndexWindow) = OFT.Value(nFieldIndex)
                                            Else
                                                ' Float and double cells keep the fraction. Other
                                                ' cells use \, which divides as integers and drops
                                                ' the fraction; there a zero field value throws and
                                                ' ends the run through the Catch block.
                                                If TypeOf pixVal(nColumnIndexWindow, nRowIndexWindow) Is Single OrElse TypeOf pixVal(nColumnIndexWindow, nRowIndexWindow) Is Double Then
                                                    pixVal(nColumnIndexWindow, nRowIndexWindow) = pixVal(nColumnIndexWindow, nRowIndexWindow) / OFT.Value(nFieldIndex)
                                                Else
                                                    pixVal(nColumnIndexWindow, nRowIndexWindow) = pixVal(nColumnIndexWindow, nRowIndexWindow) \ OFT.Value(nFieldIndex)
                                                End If
                                            End If
                                        End If
                                    Next
                                Next

                            End If

                        End If

                        ' The edited array must be put back into the block, because the block is
                        ' what gets written.
                        PBI.PixelData(0) = pixVal

                        ' Lets the UI process pending events between the edit and the write.
                        Application.DoEvents()

                        RW.WriteWindowPixelBlock(PBI)

                        pixVal = Nothing

                    End If
                End If

                ' Checked after each feature, so an error raised in the overlap routine or the
                ' writer stops the loop. A cancel raised during the overlap routine has already
                ' returned above.
                If G_ERROR Then Exit While
                If G_CANCEL_ALL_PROCESSING Then Exit While

                ' The feature is released before the cursor returns the next one.
                Initialization.ReleaseCOMObject(OFT)
                OFT = OcFC.NextFeature()
                Application.DoEvents()
            End While

            ' Also reached when the loop stopped on G_ERROR or a cancel. In that case the result
            ' is still False through the check at the end.
            RW.ComputeStatsAndHistogram(True)

            ' Only a new raster built from a string field has codes. This adds the field's strings
            ' to the raster table so each code can be read as its string.
            If ListUniqueValues Then

                Dim rasterTable As ITable = RW.GetRasterTable(0)

                If (rasterTable Is Nothing) Then
                    MsgLog.AddMessage("An error was encountered while trying to add a field to the output raster table.", SEMessageType.mtError)
                    Return False
                End If

                Dim fieldDefinitor As IFieldEdit = New FieldClass
                With fieldDefinitor
                    .Name = sField
                    .Type = esriFieldType.esriFieldTypeString
                    ' Same length as the source field, so any stored string fits.
                    .Length = FCI.FeatureClass.Fields.Field(nFieldIndex).Length
                    .AliasName = sField
                    .IsNullable = False
                End With

                rasterTable.AddField(fieldDefinitor)

                Dim nFieldIndexRT As Integer = rasterTable.FindField(sField)
                Dim nFieldIndexRTVal As Integer = rasterTable.FindField("Value")

                ' Both the new field and the Value column, which holds the cell codes, are needed.
                ' These early returns give False without setting G_ERROR.
                If (nFieldIndexRT = -1) Or (nFieldIndexRTVal = -1) Then
                    MsgLog.AddMessage("An error was encountered while trying to add fields to the output raster table.", SEMessageType.mtError)
                    Return False
                End If

                cur = rasterTable.Search(Nothing, False)
                Dim crow As IRow = cur.NextRow

                While crow IsNot Nothing
                    ' Code n maps back to sUniqueValues(n - 1), so a Value of 2 gets the second
                    ' string. Code 0 and empty strings are not written.
                    nUnique = CInt(crow.Value(nFieldIndexRTVal))
                    If (nUnique <> 0) AndAlso (sUniqueValues(nUnique - 1) <> "") Then
                        crow.Value(nFieldIndexRT) = sUniqueValues(nUnique - 1)
                        crow.Store()
                    End If
                    crow = cur.NextRow
                End While

                crow = Nothing
                Initialization.ReleaseCOMObject(cur)
                Initialization.ReleaseCOMObject(rasterTable)

            End If

            ' RW is cleared after release, so the Finally block releases it only when an exception
            ' or early return skipped this point. A writer given through RasterToUpdate is
            ' released here too.
            RW.ReleaseCOMObjects()
            RW = Nothing

        Catch ex As Exception

            ' In debug mode the error is shown and swallowed, and the method returns False at the
            ' end. Otherwise it is rethrown after the Finally block runs.
            G_ERROR = True : If G_DEBUG = True Then Initialization.ShowErrorMessage(ex) Else Throw

        Finally

            ' Runs on every exit. It resets progress and releases whatever COM objects are still
            ' held.
            StatusMessage = "" : InformProgress(0)
            If cur IsNot Nothing Then Initialization.ReleaseCOMObject(cur)
            If OFT IsNot Nothing Then Initialization.ReleaseCOMObject(OFT)
            If OcFC IsNot Nothing Then Initialization.ReleaseCOMObject(OcFC)
            If RW IsNot Nothing Then Initialization.ReleaseCOMObject(RW)

        End Try

        ' Also covers a swallowed exception or a cancel that broke out of the loop.
        If G_ERROR Or G_CANCEL_ALL_PROCESSING Then Return False
        Return True

    End Function

#End Region

#Region " Calculate Polygon OverLap "

    ''' <summary>
    ''' Marks the bInsidePoly cells of the current window whose centres lie in aPolys. For each cell
    ''' row it intersects the polygon with a horizontal line through the row's centres and flags the
    ''' columns each overlap spans. A one-column window uses a point test instead, and errors set
    ''' G_ERROR.
    ''' </summary>
    Private Sub CalculatePolygonOverLapWindow()

        '  Evaluate which pixel centres of the current window fall 
        '  within the polygon. Such pixels are flagged as within the polygon.

        Dim i As Integer, j As Integer
        Dim RowIndex As Integer, colIndex As Integer
        Dim ColBegin As Integer, ColEnd As Integer
        Dim xMin As Double, xMax As Double, yMin As Double, yMax As Double
        Dim bVerticalEdge As Boolean

        Dim pPnt As IPoint
        Dim pPnt0 As IPoint
        Dim pPLine As IPolyline

        Dim pGC As IGeometryCollection
        Dim pCurv As ICurve

        Dim RBegin As Integer, REnd As Integer

        Dim pRO As IRelationalOperator
        Dim pTO As ITopologicalOperator

        Try

            '  Boundaries of window expressed in feature class coordinate system.
            xMin = RW.XMin + (CMin * RW.CellSizeX)
            ' Window edges in map units. For example, raster XMin 0, cell 10, CMin 2 and CMax 4
            ' give xMin 20 and xMax 50.
            xMax = RW.XMin + ((CMax + 1) * RW.CellSizeX)
            yMin = RW.YMax - ((RMax + 1) * RW.CellSizeY)
            yMax = RW.YMax - (RMin * RW.CellSizeY)

            bVerticalEdge = False
            ' Sized from the writer's window and reset to all False for each feature.
            ReDim bInsidePoly(RW.WriterWindowSizeColumns - 1, RW.WriterWindowSizeRows - 1)

            pPnt = New PointClass()
            pPnt0 = New PointClass()
            pPLine = New PolylineClass()

            For i = 0 To aPolys.GetUpperBound(0)

                If aPolys(i) IsNot Nothing AndAlso Not aPolys(i).IsEmpty Then

                    bVerticalEdge = False

                    ' ArcObjects topological operators expect simple geometry, so the polygon is
                    ' simplified before the intersection below.
                    aPolys(i).SimplifyPreserveFromTo()

                    ' Compute the first window row (RBegin) that 
                    ' is potentially  
                    ' overlapped by the current polygon (aPolys(i)).
                    RBegin = Int((yMax - aPolys(i).Envelope.YMax) / RW.CellSizeY + 0.5 - 0.000001)
                    ' RBegin is the first row whose centre is at or below the polygon's top, and
                    ' REnd is the last row whose centre is above its bottom. For example, yMax
                    ' 100, cell 10 and polygon Y from 62 to 87 give RBegin Int(1.3 + 0.5 -
                    ' 0.000001) = 1 and REnd Int(3.8 + 0.5) - 1 = 3, which are the rows centred at
                    ' 85, 75 and 65. The small offset keeps a centre that lies exactly on the top
                    ' edge.
                    REnd = Int((yMax - aPolys(i).Envelope.YMin) / RW.CellSizeY + 0.5) - 1

                    ' The polygon may reach beyond the window, so the row range is clamped to it.
                    If (RBegin < 0) Then RBegin = 0
                    If (REnd > RW.WriterWindowSizeRows - 1) Then REnd = RW.WriterWindowSizeRows - 1

                    pTO = aPolys(i)

                    ' First and last column centres of the window, which are the ends of each scan
                    ' line.
                    pPnt.X = xMin + 0.5 * RW.CellSizeX
                    pPnt0.X = xMax - 0.5 * RW.CellSizeX

                    ' Equal centres mean a one-column window, where a scan line would have zero
                    ' length.
                    If pPnt.X = pPnt0.X Then bVerticalEdge = True

                    '  For each window row potentially overlapped by aPolys(i)
                    For RowIndex = RBegin To REnd

                        If bVerticalEdge Then

                            pPnt.Y = yMax - (RowIndex * RW.CellSizeY) - 0.5 * (RW.CellSizeY)

                            pRO = aPolys(i)

                            ' colIndex is still 0 here, because this branch runs only for a
                            ' one-column window and 0 is that window's only column. The row's
                            ' centre point is tested directly.
                            If (pRO.Contains(pPnt)) Then
                                bInsidePoly(colIndex, RowIndex) = True
                            End If

                        Else

                            pPnt.Y = yMax - (RowIndex * RW.CellSizeY) - 0.5 * (RW.CellSizeY)
                            pPnt0.Y = pPnt.Y

                            pPLine.FromPoint = pPnt
                            pPLine.ToPoint = pPnt0
                            ' The result is a polyline with one part for each stretch of the line
                            ' that lies inside the polygon.
                            pGC = pTO.Intersect(pPLine, esriGeometryDimension.esriGeometry1Dimension)

                            '  If the row (RowIndex) and the polygon overlap ...
                            If (pGC.GeometryCount > 0) Then

                                For j = 0 To pGC.GeometryCount - 1

                                    '  checks for each nonempty overlap of the topological intersection ...
                                    If Not pGC.Geometry(j).IsEmpty Then

                                        pCurv = pGC.Geometry(j)

                                        ' Zero-length parts flag nothing. A part as long as the
                                        ' whole line covers every column of the row.
                                        If pCurv.Length > 0 Then

                                            ' Manages overlap.
                                            If pCurv.Length = pPLine.Length Then

                                                ' There is a complete overlap of the current polygon with the line segment.
                                                For colIndex = 0 To RW.WriterWindowSizeColumns - 1
                                                    bInsidePoly(colIndex, RowIndex) = True
                                                Next

                                            Else

                                                ' Computes the pair of cells boundaries (ColBegin, ColEnd) 
                                                ' for the current overlap.
                                                ColBegin = System.Math.Truncate(((pCurv.FromPoint.X - xMin) / RW.CellSizeX + 0.5 - 0.000001))
                                                ' ColBegin is the first column whose centre is at or
                                                ' right of the part's start, and ColEnd is the last
                                                ' whose centre is at or left of its end. For
                                                ' example, xMin 20, cell 10 and a part from 25 to 43
                                                ' give ColBegin Truncate(1.0 - 0.000001) = 0 and
                                                ' ColEnd Truncate(2.8 + 0.000001) - 1 = 1, which are
                                                ' the columns centred at 25 and 35. Because the line
                                                ' runs between column centres, the indices stay
                                                ' inside the window.
                                                ColEnd = System.Math.Truncate(((pCurv.ToPoint.X - xMin) / RW.CellSizeX + 0.5 + 0.000001)) - 1

                                                For colIndex = ColBegin To ColEnd
                                                    bInsidePoly(colIndex, RowIndex) = True
                                                Next

                                            End If

                                        End If
                                    End If
                                Next j

                            End If

                        End If

                        ' Cancel is checked after each polygon, and Calculate checks it again when
                        ' this routine returns.
                        Application.DoEvents()
                    Next RowIndex
                End If

                Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING Then Return

            Next i

        Catch ex As Exception

            ' In debug mode the error is shown and swallowed. Calculate then sees G_ERROR after
            ' writing this window and stops its loop.
            G_ERROR = True : If G_DEBUG = True Then Initialization.ShowErrorMessage(ex) Else Throw

        End Try

    End Sub

#End Region

End Class

End Namespace
