' Stand-in for ESRI ArcObjects: the raster types the program calls (of ESRI.ArcGIS.Geodatabase,
' ESRI.ArcGIS.DataSourcesRaster and ESRI.ArcGIS.SpatialAnalyst). Every raster is one plain format
' of the stand-in's own, held in memory while open and written through to its file (see
' RasterCells); statistics, unique values and attribute tables are computed from the cells.

Imports System.IO
Imports Path = System.IO.Path
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    Public Class Pnt
        Implements IPnt
        Private PX, PY As Double
        Public Sub SetCoords(dX As Double, dY As Double) Implements IPnt.SetCoords
            PX = dX : PY = dY
        End Sub
        Public Property X() As Double Implements IPnt.X
            Get
                Return PX
            End Get
            Set(newValue As Double)
                PX = newValue
            End Set
        End Property
        Public Property Y() As Double Implements IPnt.Y
            Get
                Return PY
            End Get
            Set(newValue As Double)
                PY = newValue
            End Set
        End Property
    End Class

    Public Class PntClass
        Inherits Pnt
    End Class

    Public Class DblPnt
        Inherits Pnt
    End Class

    Public Class DblPntClass
        Inherits DblPnt
    End Class

    ''' <summary>Distinct values, ascending (RasterCalcUniqueValues adds a band's valid cells).</summary>
    Public Class UniqueValues
        Implements IUniqueValues
        Friend Values As New List(Of Object)
        Public ReadOnly Property Count() As Integer Implements IUniqueValues.Count
            Get
                Return Values.Count
            End Get
        End Property
        Public ReadOnly Property UniqueValue(Index As Integer) As Object Implements IUniqueValues.UniqueValue
            Get
                Return Values(Index)
            End Get
        End Property
    End Class

    Public Class UniqueValuesClass
        Inherits UniqueValues
    End Class

    Public Class RasterStorageDef
        Implements IRasterStorageDef
        Public Property CellSize() As IPnt Implements IRasterStorageDef.CellSize
        Public Property CompressionType() As esriRasterCompressionType Implements IRasterStorageDef.CompressionType
        Public Property PyramidLevel() As Integer Implements IRasterStorageDef.PyramidLevel
        Public Property PyramidResampleType() As rstResamplingTypes Implements IRasterStorageDef.PyramidResampleType
    End Class

    Public Class RasterStorageDefClass
        Inherits RasterStorageDef
    End Class

    Public Class RasterDef
        Implements IRasterDef
        Public Property Description() As String Implements IRasterDef.Description
        Public Property SpatialReference() As ISpatialReference Implements IRasterDef.SpatialReference
    End Class

    Public Class RasterDefClass
        Inherits RasterDef
    End Class

    ''' <summary>
    ''' A workspace's rasters. In a folder, a name with an extension (x.img, x.tif) is a file of the
    ''' stand-in's raster format, and a name without one is a GRID: a folder of that name holding
    ''' hdr.adf (the raster), prj.adf and sta.adf. In a ".gdb" folder a raster is name.raster.
    ''' </summary>
    Partial Public Class Workspace
        Implements IRasterWorkspace2, IRasterWorkspaceEx
        Friend Function RasterFile(rasterName As String) As String
            Dim n = rasterName.Trim()
            If IsGdb Then Return System.IO.Path.Combine(Folder, n & ".raster")
            If System.IO.Path.GetExtension(n) <> "" Then Return System.IO.Path.Combine(Folder, n)
            Return System.IO.Path.Combine(Folder, n, "hdr.adf")
        End Function
        Public Function OpenRasterDataset(rasterName As String) As IRasterDataset Implements IRasterWorkspace.OpenRasterDataset, IRasterWorkspaceEx.OpenRasterDataset
            Return New RasterDataset(RasterCells.Open(RasterFile(rasterName)))
        End Function
        Public Function CreateRasterDataset(rasterName As String, Format As String, Origin As IPoint, ColumnCount As Integer, RowCount As Integer, cellSizeX As Double, cellSizeY As Double, numBands As Integer, PixelType As rstPixelType, SpatialReference As ISpatialReference, permanent As Boolean) As IRasterDataset Implements IRasterWorkspace2.CreateRasterDataset
            Return New RasterDataset(RasterCells.Create(RasterFile(rasterName), ColumnCount, RowCount, numBands, PixelType, cellSizeX, cellSizeY, Origin.X, Origin.Y, SpatialReference))
        End Function
        ''' <summary>A geodatabase raster: its size and place are set afterwards through its bands' IRasterProps.</summary>
        Public Function CreateRasterDataset(rasterName As String, numBands As Integer, PixelType As rstPixelType, storageDef As IRasterStorageDef, keywords As String, rasterDef As IRasterDef, geometryDef As IGeometryDef) As IRasterDataset Implements IRasterWorkspaceEx.CreateRasterDataset
            Return New RasterDataset(RasterCells.Create(RasterFile(rasterName), 0, 0, numBands, PixelType, storageDef.CellSize.X, storageDef.CellSize.Y, 0, 0, rasterDef.SpatialReference))
        End Function
    End Class

    ''' <summary>The .NET type of each pixel type's cells, their size in the file and their range.</summary>
    Friend Module PixelTypes
        Friend Function ClrType(pt As rstPixelType) As Type
            Select Case pt
                Case rstPixelType.PT_CHAR : Return GetType(SByte)
                Case rstPixelType.PT_USHORT : Return GetType(UShort)
                Case rstPixelType.PT_SHORT : Return GetType(Short)
                Case rstPixelType.PT_ULONG : Return GetType(UInteger)
                Case rstPixelType.PT_LONG : Return GetType(Integer)
                Case rstPixelType.PT_FLOAT : Return GetType(Single)
                Case rstPixelType.PT_DOUBLE : Return GetType(Double)
                Case rstPixelType.PT_U1, rstPixelType.PT_U2, rstPixelType.PT_U4, rstPixelType.PT_UCHAR : Return GetType(Byte)
                Case Else : Throw New NotSupportedException("The stand-in holds no rasters of pixel type " & pt.ToString() & ".")
            End Select
        End Function
        Friend Function ByteSize(pt As rstPixelType) As Integer
            Return System.Runtime.InteropServices.Marshal.SizeOf(ClrType(pt))
        End Function
        Friend Function IsInteger(pt As rstPixelType) As Boolean
            Return pt <> rstPixelType.PT_FLOAT AndAlso pt <> rstPixelType.PT_DOUBLE
        End Function
        ''' <summary>The value as a cell of the type holds it: rounded and cut to the type's range (NaN: 0 in integer types).</summary>
        Friend Function Fit(v As Double, pt As rstPixelType) As Double
            If pt = rstPixelType.PT_DOUBLE Then Return v
            If pt = rstPixelType.PT_FLOAT Then Return CDbl(CSng(v))
            If Double.IsNaN(v) Then Return 0
            Dim lo As Double = 0, hi As Double
            Select Case pt
                Case rstPixelType.PT_U1 : hi = 1
                Case rstPixelType.PT_U2 : hi = 3
                Case rstPixelType.PT_U4 : hi = 15
                Case rstPixelType.PT_UCHAR : hi = Byte.MaxValue
                Case rstPixelType.PT_CHAR : lo = SByte.MinValue : hi = SByte.MaxValue
                Case rstPixelType.PT_USHORT : hi = UShort.MaxValue
                Case rstPixelType.PT_SHORT : lo = Short.MinValue : hi = Short.MaxValue
                Case rstPixelType.PT_ULONG : hi = UInteger.MaxValue
                Case Else : lo = Integer.MinValue : hi = Integer.MaxValue
            End Select
            Return Math.Min(hi, Math.Max(lo, Math.Round(v)))
        End Function
        ''' <summary>The value boxed as the type's .NET type.</summary>
        Friend Function Box(v As Double, pt As rstPixelType) As Object
            Return Convert.ChangeType(Fit(v, pt), ClrType(pt), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Module

    ''' <summary>
    ''' The cells of one raster dataset and the file that holds them. The file: the 8 characters
    ''' "AORASTER"; width, height, band count and pixel type (rstPixelType) as 32-bit integers;
    ''' cell width, cell height and the lower-left corner (x, y) as doubles; per band a NoData flag
    ''' byte and the NoData value (double); then the cells, band after band, row after row from the
    ''' top, each as its pixel type (1-, 2- and 4-bit cells in a byte), little-endian. The
    ''' projection is in a .prj of well-known text beside it (prj.adf in a GRID folder). In memory
    ''' a cell never written is NaN (NoData); in the file it is the band's NoData value (0 without
    ''' one) in integer types. A dataset is held while open, shared by every handle on it; each
    ''' write goes through to the file.
    ''' </summary>
    Friend Class RasterCells
        Friend File As String
        Friend W, H, Bands As Integer
        Friend PT As rstPixelType
        Friend CellX, CellY, X0, Y0 As Double
        Friend HasND() As Boolean
        Friend ND() As Double
        Friend Cells()() As Double
        Friend SR As ISpatialReference
        Private Stamp As String
        Private Const Magic As String = "AORASTER"

        Private Shared ReadOnly Held As New Dictionary(Of String, RasterCells)

        Friend ReadOnly Property IsGrid As Boolean
            Get
                Return File IsNot Nothing AndAlso Path.GetFileName(File) = "hdr.adf"
            End Get
        End Property
        Friend ReadOnly Property PrjFile As String
            Get
                Return If(IsGrid, Path.Combine(Path.GetDirectoryName(File), "prj.adf"), File & ".prj")
            End Get
        End Property
        ''' <summary>The attribute table: a dBASE file x.img.vat.dbf beside the raster (vat.dbf in a GRID folder).</summary>
        Friend ReadOnly Property VatName As String
            Get
                Return If(IsGrid, "vat", Path.GetFileName(File) & ".vat")
            End Get
        End Property
        Friend ReadOnly Property CompleteName As String
            Get
                If IsGrid Then Return Path.GetDirectoryName(File)
                If File.EndsWith(".raster") Then Return File.Substring(0, File.Length - 7)
                Return File
            End Get
        End Property
        Friend ReadOnly Property YMax As Double
            Get
                Return Y0 + H * CellY
            End Get
        End Property

        Friend Function IsNoData(band As Integer, v As Double) As Boolean
            Return Double.IsNaN(v) OrElse (HasND(band) AndAlso v = ND(band))
        End Function
        ''' <summary>The cell at a column and row; NaN outside the raster.</summary>
        Friend Function Value(band As Integer, col As Integer, row As Integer) As Double
            If col < 0 OrElse row < 0 OrElse col >= W OrElse row >= H Then Return Double.NaN
            Return Cells(band)(row * W + col)
        End Function
        ''' <summary>The cell whose area holds a map location; NaN outside the raster.</summary>
        Friend Function ValueAt(band As Integer, x As Double, y As Double) As Double
            Return Value(band, CInt(Math.Floor((x - X0) / CellX)), CInt(Math.Floor((YMax - y) / CellY)))
        End Function
        Friend Function Extent() As IEnvelope
            Dim e As New EnvelopeClass
            e.PutCoords(X0, Y0, X0 + W * CellX, YMax)
            e.SpatialReference = SR
            Return e
        End Function

        ''' <summary>A raster in memory only, every cell NoData.</summary>
        Friend Shared Function InMemory(w As Integer, h As Integer, bands As Integer, pt As rstPixelType, cellX As Double, cellY As Double, x0 As Double, y0 As Double, sr As ISpatialReference) As RasterCells
            ClrType(pt)
            Dim c As New RasterCells With {.Bands = bands, .PT = pt, .CellX = cellX, .CellY = cellY, .X0 = x0, .Y0 = y0, .SR = If(sr, SpatialReferences.Unknown())}
            ReDim c.HasND(bands - 1)
            ReDim c.ND(bands - 1)
            c.Resize(w, h)
            Return c
        End Function

        Friend Sub Resize(width As Integer, height As Integer)
            W = width : H = height
            ReDim Cells(Bands - 1)
            For b As Integer = 0 To Bands - 1
                Cells(b) = Enumerable.Repeat(Double.NaN, W * H).ToArray()
            Next
        End Sub

        ''' <summary>A new raster at the file given (a GRID's folder is made), every cell NoData.</summary>
        Friend Shared Function Create(file As String, w As Integer, h As Integer, bands As Integer, pt As rstPixelType, cellX As Double, cellY As Double, x0 As Double, y0 As Double, sr As ISpatialReference) As RasterCells
            Dim f = StandInPaths.Normalize(file)
            If IO.File.Exists(f) Then Throw New InvalidOperationException("The raster dataset already exists: " & file)
            Dim c = InMemory(w, h, bands, pt, cellX, cellY, x0, y0, sr)
            Directory.CreateDirectory(Path.GetDirectoryName(f))
            c.File = f
            c.Save()
            SyncLock Held
                Held(f) = c
            End SyncLock
            Return c
        End Function

        ''' <summary>The held raster of a file, read from it when first opened or changed on disk since.</summary>
        Friend Shared Function Open(file As String) As RasterCells
            Dim f = StandInPaths.Normalize(file)
            If Not IO.File.Exists(f) Then Throw New FileNotFoundException("The raster dataset does not exist: " & file, file)
            SyncLock Held
                Dim c As RasterCells = Nothing
                If Held.TryGetValue(f, c) AndAlso c.Stamp = StampOf(f) Then Return c
                c = New RasterCells With {.File = f}
                c.Load()
                Held(f) = c
                Return c
            End SyncLock
        End Function

        Private Shared Function StampOf(f As String) As String
            Dim i As New FileInfo(f)
            Return If(i.Exists, i.LastWriteTimeUtc.Ticks & ":" & i.Length, "")
        End Function
        Private ReadOnly Property HeaderSize As Long
            Get
                Return 8 + 16 + 32 + Bands * 9
            End Get
        End Property

        Private Sub Load()
            Using r As New BinaryReader(IO.File.OpenRead(File))
                If New String(r.ReadChars(8)) <> Magic Then Throw New InvalidDataException("Not a raster of the ArcObjects stand-in: " & File)
                W = r.ReadInt32() : H = r.ReadInt32() : Bands = r.ReadInt32() : PT = CType(r.ReadInt32(), rstPixelType)
                CellX = r.ReadDouble() : CellY = r.ReadDouble() : X0 = r.ReadDouble() : Y0 = r.ReadDouble()
                ReDim HasND(Bands - 1)
                ReDim ND(Bands - 1)
                For b As Integer = 0 To Bands - 1
                    HasND(b) = r.ReadByte() <> 0
                    ND(b) = r.ReadDouble()
                Next
                ReDim Cells(Bands - 1)
                For b As Integer = 0 To Bands - 1
                    Cells(b) = New Double(W * H - 1) {}
                    For i As Integer = 0 To W * H - 1
                        Cells(b)(i) = ReadCell(r)
                    Next
                Next
            End Using
            SR = If(IO.File.Exists(PrjFile), SpatialReferences.FromPrjFile(PrjFile), SpatialReferences.Unknown())
            Stamp = StampOf(File)
        End Sub

        Private Function ReadCell(r As BinaryReader) As Double
            Select Case ClrType(PT).Name
                Case "Byte" : Return r.ReadByte()
                Case "SByte" : Return r.ReadSByte()
                Case "UInt16" : Return r.ReadUInt16()
                Case "Int16" : Return r.ReadInt16()
                Case "UInt32" : Return r.ReadUInt32()
                Case "Int32" : Return r.ReadInt32()
                Case "Single" : Return r.ReadSingle()
                Case Else : Return r.ReadDouble()
            End Select
        End Function
        Private Sub WriteCell(wr As BinaryWriter, band As Integer, v As Double)
            If Double.IsNaN(v) AndAlso IsInteger(PT) Then v = If(HasND(band), ND(band), 0)
            Select Case ClrType(PT).Name
                Case "Byte" : wr.Write(CByte(v))
                Case "SByte" : wr.Write(CSByte(v))
                Case "UInt16" : wr.Write(CUShort(v))
                Case "Int16" : wr.Write(CShort(v))
                Case "UInt32" : wr.Write(CUInt(v))
                Case "Int32" : wr.Write(CInt(v))
                Case "Single" : wr.Write(CSng(v))
                Case Else : wr.Write(v)
            End Select
        End Sub

        ''' <summary>Writes the whole file, its .prj and (for a GRID) sta.adf.</summary>
        Friend Sub Save()
            If File Is Nothing Then Return
            Using wr As New BinaryWriter(IO.File.Create(File))
                wr.Write(Magic.ToCharArray())
                wr.Write(W) : wr.Write(H) : wr.Write(Bands) : wr.Write(CInt(PT))
                wr.Write(CellX) : wr.Write(CellY) : wr.Write(X0) : wr.Write(Y0)
                For b As Integer = 0 To Bands - 1
                    wr.Write(CByte(If(HasND(b), 1, 0)))
                    wr.Write(ND(b))
                Next
                For b As Integer = 0 To Bands - 1
                    For i As Integer = 0 To W * H - 1
                        WriteCell(wr, b, Cells(b)(i))
                    Next
                Next
            End Using
            Dim wkt = SpatialReferences.WktOf(SR)
            If wkt IsNot Nothing Then IO.File.WriteAllText(PrjFile, wkt) Else If IO.File.Exists(PrjFile) Then IO.File.Delete(PrjFile)
            WriteStatistics()
            Stamp = StampOf(File)
        End Sub

        ''' <summary>Writes the cells of a block of one band through to the file.</summary>
        Friend Sub SaveBlock(band As Integer, col0 As Integer, row0 As Integer, cols As Integer, rows As Integer)
            If File Is Nothing OrElse cols <= 0 OrElse rows <= 0 Then Return
            Using fs As New FileStream(File, FileMode.Open, FileAccess.Write), wr As New BinaryWriter(fs)
                For r As Integer = row0 To row0 + rows - 1
                    fs.Seek(HeaderSize + (CLng(band) * H * W + CLng(r) * W + col0) * ByteSize(PT), SeekOrigin.Begin)
                    For c As Integer = col0 To col0 + cols - 1
                        WriteCell(wr, band, Cells(band)(r * W + c))
                    Next
                Next
            End Using
            Stamp = StampOf(File)
        End Sub

        ''' <summary>Count, minimum, maximum, mean and standard deviation of a band's valid cells.</summary>
        Friend Function Statistics(band As Integer) As Double()
            Dim n As Long = 0, mn = Double.MaxValue, mx = Double.MinValue, s As Double = 0, s2 As Double = 0
            For Each v In Cells(band)
                If IsNoData(band, v) Then Continue For
                n += 1 : s += v : s2 += v * v
                If v < mn Then mn = v
                If v > mx Then mx = v
            Next
            If n = 0 Then Return {0, 0, 0, 0, 0}
            Dim mean = s / n
            Return {n, mn, mx, mean, Math.Sqrt(Math.Max(0, s2 / n - mean * mean))}
        End Function

        ''' <summary>A GRID's sta.adf: per band a line of minimum, maximum, mean and standard deviation.</summary>
        Friend Sub WriteStatistics()
            If Not IsGrid Then Return
            Dim lines = Enumerable.Range(0, Bands).Select(Function(b) String.Join(" ", Statistics(b).Skip(1).Select(Function(v) v.ToString("R", Globalization.CultureInfo.InvariantCulture))))
            IO.File.WriteAllLines(Path.Combine(Path.GetDirectoryName(File), "sta.adf"), lines)
        End Sub

        ''' <summary>A copy of the cells written to a new raster file.</summary>
        Friend Function SaveCopy(file As String) As RasterCells
            Dim c = Create(file, W, H, Bands, PT, CellX, CellY, X0, Y0, SR)
            For b As Integer = 0 To Bands - 1
                c.HasND(b) = HasND(b) : c.ND(b) = ND(b)
                Cells(b).CopyTo(c.Cells(b), 0)
            Next
            c.Save()
            Return c
        End Function

        Private Function VatWorkspace() As Workspace
            Dim folder = Path.GetDirectoryName(File)
            Return Workspace.Open(folder, folder.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase))
        End Function
        Friend Function HasTable() As Boolean
            Return File IsNot Nothing AndAlso IO.File.Exists(Path.Combine(Path.GetDirectoryName(File), VatName & ".dbf"))
        End Function
        Friend Function Table() As ITable
            If Not HasTable() Then Return Nothing
            Return VatWorkspace().OpenTable(VatName)
        End Function
        ''' <summary>(Re)builds the attribute table of an integer raster: a row per distinct value of band 0 (Value) with its cell count (Count).</summary>
        Friend Sub BuildTable()
            If File Is Nothing OrElse Not IsInteger(PT) Then Return
            Dim counts As New SortedDictionary(Of Double, Integer)
            For Each v In Cells(0)
                If IsNoData(0, v) Then Continue For
                Dim n As Integer = 0
                counts.TryGetValue(v, n)
                counts(v) = n + 1
            Next
            Dim dbf = Path.Combine(Path.GetDirectoryName(File), VatName & ".dbf")
            If IO.File.Exists(dbf) Then IO.File.Delete(dbf)
            Dim fields As New FieldsClass
            For Each name In {"Value", "Count"}
                Dim f As IFieldEdit = New FieldClass
                f.Name = name
                f.Type = esriFieldType.esriFieldTypeInteger
                fields.AddField(DirectCast(f, IField))
            Next
            Dim t = VatWorkspace().CreateTable(VatName, fields, Nothing, Nothing, "")
            Dim cur = t.Insert(True)
            Dim buf = t.CreateRowBuffer()
            For Each kv In counts
                buf.Value(t.FindField("Value")) = CInt(kv.Key)
                buf.Value(t.FindField("Count")) = kv.Value
                cur.InsertRow(buf)
            Next
            cur.Flush()
        End Sub
    End Class

    ''' <summary>A raster dataset: its bands (IRasterBand) over the held cells.</summary>
    Friend Class RasterDataset
        Implements IRasterDataset2, IRasterDatasetEdit2, IRasterBandCollection, IGeoDataset, IDataset
        Friend ReadOnly Cells As RasterCells
        Friend Sub New(cells As RasterCells)
            Me.Cells = cells
        End Sub
        Public ReadOnly Property CompleteName() As String Implements IRasterDataset.CompleteName
            Get
                Return Cells.CompleteName
            End Get
        End Property
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return New Raster(Cells)
        End Function
        Public Function CreateFullRaster() As IRaster Implements IRasterDataset2.CreateFullRaster
            Return New Raster(Cells)
        End Function
        Public Sub BuildAttributeTable() Implements IRasterDatasetEdit2.BuildAttributeTable
            Cells.BuildTable()
        End Sub
        Public ReadOnly Property Item(Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Get
                If Index < 0 OrElse Index >= Cells.Bands Then Throw New ArgumentOutOfRangeException(NameOf(Index))
                Return New RasterBand(Cells, Index)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer Implements IRasterBandCollection.Count
            Get
                Return Cells.Bands
            End Get
        End Property
        Public Function SaveAs(Name As String, Workspace As IWorkspace, Format As String) As IDataset Implements IRasterBandCollection.SaveAs
            Return New RasterDataset(Cells.SaveCopy(RasterPlaces.FileFor(Name, Workspace)))
        End Function
        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Return Cells.Extent()
            End Get
        End Property
        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return Cells.SR
            End Get
        End Property
        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return Path.GetFileName(Cells.CompleteName)
            End Get
        End Property
        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return Geodatabase.Workspace.Open(Path.GetDirectoryName(Cells.CompleteName), Path.GetDirectoryName(Cells.CompleteName).EndsWith(".gdb", StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Public Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
            Return SaveAs(copyName, copyWorkspace, "")
        End Function
    End Class

    Friend Module RasterPlaces
        ''' <summary>The raster file for a name in a workspace, or for a full path where no workspace is given.</summary>
        Friend Function FileFor(name As String, ws As IWorkspace) As String
            If ws Is Nothing Then
                Dim full = StandInPaths.Normalize(name)
                Dim folder = Path.GetDirectoryName(full)
                Return Workspace.Open(folder, folder.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase)).RasterFile(Path.GetFileName(full))
            End If
            Return DirectCast(ws, Workspace).RasterFile(name)
        End Function
    End Module

    ''' <summary>One band of a raster: its properties and its cells, read and written through pixel blocks.</summary>
    Friend Class RasterBand
        Implements IRasterBand, IRasterProps, IRawPixels
        Friend ReadOnly Cells As RasterCells
        Friend ReadOnly Band As Integer
        Friend Sub New(cells As RasterCells, band As Integer)
            Me.Cells = cells
            Me.Band = band
        End Sub

        Public Sub ComputeStatsAndHist() Implements IRasterBand.ComputeStatsAndHist
            Cells.WriteStatistics()
        End Sub
        Public Sub HasTable(ByRef result As Boolean) Implements IRasterBand.HasTable
            result = Cells.HasTable()
        End Sub
        Public ReadOnly Property Statistics() As IRasterStatistics Implements IRasterBand.Statistics
            Get
                Return New RasterStatistics With {.Cells = Cells, .Band = Band}
            End Get
        End Property
        Public ReadOnly Property AttributeTable() As ITable Implements IRasterBand.AttributeTable
            Get
                Return Cells.Table()
            End Get
        End Property

        Public Function MeanCellSize() As IPnt Implements IRasterProps.MeanCellSize
            Dim p As New DblPnt
            p.SetCoords(Cells.CellX, Cells.CellY)
            Return p
        End Function
        ''' <summary>Setting the extent places the raster (and sets its cell size where its size is known).</summary>
        Public Property Extent() As IEnvelope Implements IRasterProps.Extent
            Get
                Return Cells.Extent()
            End Get
            Set(newValue As IEnvelope)
                Cells.X0 = newValue.XMin : Cells.Y0 = newValue.YMin
                If Cells.W > 0 Then Cells.CellX = (newValue.XMax - newValue.XMin) / Cells.W
                If Cells.H > 0 Then Cells.CellY = (newValue.YMax - newValue.YMin) / Cells.H
                Cells.Save()
            End Set
        End Property
        Public Property Width() As Integer Implements IRasterProps.Width
            Get
                Return Cells.W
            End Get
            Set(newValue As Integer)
                If newValue = Cells.W Then Return
                Cells.Resize(newValue, Cells.H)
                Cells.Save()
            End Set
        End Property
        Public Property Height() As Integer Implements IRasterProps.Height
            Get
                Return Cells.H
            End Get
            Set(newValue As Integer)
                If newValue = Cells.H Then Return
                Cells.Resize(Cells.W, newValue)
                Cells.Save()
            End Set
        End Property
        ''' <summary>The band's NoData value as its pixel type, or Nothing where it has none. Cells equal to it are NoData.</summary>
        Public Property NoDataValue() As Object Implements IRasterProps.NoDataValue
            Get
                If Not Cells.HasND(Band) Then Return Nothing
                Return Box(Cells.ND(Band), Cells.PT)
            End Get
            Set(newValue As Object)
                Dim has = newValue IsNot Nothing
                Dim v = If(has, Fit(Convert.ToDouble(newValue, Globalization.CultureInfo.InvariantCulture), Cells.PT), 0)
                If has = Cells.HasND(Band) AndAlso v = Cells.ND(Band) Then Return
                Cells.HasND(Band) = has : Cells.ND(Band) = v
                Cells.Save()
            End Set
        End Property
        Public Property PixelType() As rstPixelType Implements IRasterProps.PixelType
            Get
                Return Cells.PT
            End Get
            Set(newValue As rstPixelType)
                Throw New NotSupportedException("The stand-in does not change the pixel type of an existing raster.")
            End Set
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IRasterProps.SpatialReference
            Get
                Return Cells.SR
            End Get
            Set(newValue As ISpatialReference)
                Cells.SR = If(newValue, SpatialReferences.Unknown())
                Cells.Save()
            End Set
        End Property

        ''' <summary>A block holding the band's NoData value (0 without one): cells of a new raster that a tool leaves unset stay NoData when it is written.</summary>
        Public Function CreatePixelBlock(size As IPnt) As IPixelBlock Implements IRawPixels.CreatePixelBlock
            Dim pb As New PixelBlock(CInt(size.X), CInt(size.Y), Cells.PT)
            For x As Integer = 0 To pb.W - 1
                For y As Integer = 0 To pb.H - 1
                    pb.Data(x, y) = If(Cells.HasND(Band), Cells.ND(Band), 0)
                Next
            Next
            Return pb
        End Function
        ''' <summary>Fills the block from the cells below its top-left corner (column X, row Y): values as the block's pixel type; NoData cells and cells outside the raster masked 0 and given the NoData value (0 without one).</summary>
        Public Sub Read(pTL As IPnt, pixelblock As IPixelBlock) Implements IRawPixels.Read
            Dim pb = DirectCast(pixelblock, PixelBlock)
            Dim c0 = CInt(pTL.X), r0 = CInt(pTL.Y)
            Dim nd = If(Cells.HasND(Band), Cells.ND(Band), 0)
            For y As Integer = 0 To pb.H - 1
                For x As Integer = 0 To pb.W - 1
                    Dim v = Cells.Value(Band, c0 + x, r0 + y)
                    Dim isNd = Cells.IsNoData(Band, v)
                    pb.Mask(x, y) = If(isNd, CByte(0), CByte(1))
                    pb.Data(x, y) = Fit(If(isNd, nd, v), pb.PT)
                Next
            Next
        End Sub
        ''' <summary>Writes the block's values (as the band's pixel type) to the cells below its top-left corner; a value equal to the band's NoData is NoData.</summary>
        Public Sub Write(pTL As IPnt, pixelblock As IPixelBlock) Implements IRawPixels.Write
            Dim pb = DirectCast(pixelblock, PixelBlock)
            Dim c0 = Math.Max(0, CInt(pTL.X)), r0 = Math.Max(0, CInt(pTL.Y))
            Dim c1 = Math.Min(Cells.W, CInt(pTL.X) + pb.W) - 1, r1 = Math.Min(Cells.H, CInt(pTL.Y) + pb.H) - 1
            For r As Integer = r0 To r1
                For c As Integer = c0 To c1
                    Cells.Cells(Band)(r * Cells.W + c) = Fit(pb.Data(c - CInt(pTL.X), r - CInt(pTL.Y)), Cells.PT)
                Next
            Next
            Cells.SaveBlock(Band, c0, r0, c1 - c0 + 1, r1 - r0 + 1)
        End Sub
    End Class

    ''' <summary>
    ''' A block of cells: planes of values indexed (column, row), as ArcObjects hands them out: a
    ''' 2-D array [width, height] of the plane's pixel type's .NET type (a copy), and a NoData mask
    ''' (1 valid, 0 NoData).
    ''' </summary>
    Friend Class PixelBlock
        Implements IPixelBlock3
        Friend W, H As Integer
        Friend PT As rstPixelType
        Friend Data As Double(,)
        Friend Mask As Byte(,)
        Friend Sub New(w As Integer, h As Integer, pt As rstPixelType)
            Me.W = w : Me.H = h : Me.PT = pt
            Data = New Double(w - 1, h - 1) {}
            Mask = New Byte(w - 1, h - 1) {}
            For x As Integer = 0 To w - 1
                For y As Integer = 0 To h - 1
                    Mask(x, y) = 1
                Next
            Next
        End Sub
        Public Function GetVal(plane As Integer, X As Integer, Y As Integer) As Object Implements IPixelBlock.GetVal
            Return Box(Data(X, Y), PT)
        End Function
        Public Property SafeArray(plane As Integer) As Object Implements IPixelBlock.SafeArray
            Get
                Dim a = Array.CreateInstance(ClrType(PT), W, H)
                For x As Integer = 0 To W - 1
                    For y As Integer = 0 To H - 1
                        a.SetValue(Box(Data(x, y), PT), x, y)
                    Next
                Next
                Return a
            End Get
            Set(newValue As Object)
                Dim a = DirectCast(newValue, Array)
                For x As Integer = 0 To Math.Min(W, a.GetLength(0)) - 1
                    For y As Integer = 0 To Math.Min(H, a.GetLength(1)) - 1
                        Data(x, y) = Fit(Convert.ToDouble(a.GetValue(x, y), Globalization.CultureInfo.InvariantCulture), PT)
                    Next
                Next
            End Set
        End Property
        Public Property PixelData(plane As Integer) As Object Implements IPixelBlock3.PixelData
            Get
                Return SafeArray(plane)
            End Get
            Set(newValue As Object)
                SafeArray(plane) = newValue
            End Set
        End Property
        Public Function GetNoDataMaskVal(plane As Integer, X As Integer, Y As Integer) As Object Implements IPixelBlock3.GetNoDataMaskVal
            Return Mask(X, Y)
        End Function
        ''' <summary>Whether any cell of the block is NoData.</summary>
        Public ReadOnly Property HasNoData(plane As Integer) As Boolean Implements IPixelBlock3.HasNoData
            Get
                For Each m In Mask
                    If m = 0 Then Return True
                Next
                Return False
            End Get
        End Property
        ''' <summary>The plane's pixel type; set before Read, the cells are read as that type.</summary>
        Public Property PixelType(plane As Integer) As rstPixelType Implements IPixelBlock3.PixelType
            Get
                Return PT
            End Get
            Set(newValue As rstPixelType)
                ClrType(newValue)
                PT = newValue
            End Set
        End Property
    End Class

    ''' <summary>A band's statistics, computed from its cells when asked.</summary>
    Friend Class RasterStatistics
        Implements IRasterStatistics
        Friend Cells As RasterCells
        Friend Band As Integer
        Public Property SkipFactorX() As Integer = 1 Implements IRasterStatistics.SkipFactorX
        Public Property SkipFactorY() As Integer = 1 Implements IRasterStatistics.SkipFactorY
        Public Sub Recalculate() Implements IRasterStatistics.Recalculate
        End Sub
        Public ReadOnly Property Maximum() As Double Implements IRasterStatistics.Maximum
            Get
                Return Cells.Statistics(Band)(2)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A raster over a dataset's cells (or over cells in memory, as an extraction makes them).
    ''' Giving it another spatial reference, or warping it, makes SaveAs write resampled cells.
    ''' </summary>
    Friend Class Raster
        Implements IRaster, IRasterProps, IRasterBandCollection, ISaveAs, IGeoDataset
        Friend ReadOnly Cells As RasterCells
        Friend NewSR As ISpatialReference
        Friend Warp As Double()
        Friend Sub New(cells As RasterCells)
            Me.Cells = cells
        End Sub

        ''' <summary>The cells as they are to be saved: reprojected (nearest neighbour, through ProjNET) or warped where asked.</summary>
        Friend Function Output() As RasterCells
            If Warp IsNot Nothing Then
                Dim a = Warp
                Dim det = a(1) * a(5) - a(2) * a(4)
                Return RasterResample.Resample(Cells, Function(p) New Double() {a(0) + a(1) * p(0) + a(2) * p(1), a(3) + a(4) * p(0) + a(5) * p(1)},
                                               Function(p) New Double() {(a(5) * (p(0) - a(0)) - a(2) * (p(1) - a(3))) / det, (-a(4) * (p(0) - a(0)) + a(1) * (p(1) - a(3))) / det}, Cells.SR)
            End If
            Dim src = TryCast(Cells.SR, SpatialReferenceBase), dst = TryCast(NewSR, SpatialReferenceBase)
            If dst Is Nothing OrElse SpatialReferences.SameSystem(src, dst) Then Return Cells
            If src Is Nothing OrElse src.CS Is Nothing OrElse dst.CS Is Nothing Then
                ' A raster of unknown system is given the new one as it stands.
                Dim c = RasterCells.InMemory(Cells.W, Cells.H, Cells.Bands, Cells.PT, Cells.CellX, Cells.CellY, Cells.X0, Cells.Y0, NewSR)
                For b As Integer = 0 To Cells.Bands - 1
                    c.HasND(b) = Cells.HasND(b) : c.ND(b) = Cells.ND(b) : c.Cells(b) = Cells.Cells(b)
                Next
                Return c
            End If
            Dim f = New ProjNet.CoordinateSystems.Transformations.CoordinateTransformationFactory()
            Dim fwd = f.CreateFromCoordinateSystems(src.CS, dst.CS).MathTransform, inv = f.CreateFromCoordinateSystems(dst.CS, src.CS).MathTransform
            Return RasterResample.Resample(Cells, Function(p) fwd.Transform(p), Function(p) inv.Transform(p), NewSR)
        End Function

        Public Function SaveAs(Name As String, Workspace As IWorkspace, Format As String) As IDataset Implements ISaveAs.SaveAs, IRasterBandCollection.SaveAs
            Return New RasterDataset(Output().SaveCopy(RasterPlaces.FileFor(Name, Workspace)))
        End Function
        Public ReadOnly Property Item(Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Get
                Return New RasterBand(Cells, Index)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer Implements IRasterBandCollection.Count
            Get
                Return Cells.Bands
            End Get
        End Property
        Public Function MeanCellSize() As IPnt Implements IRasterProps.MeanCellSize
            Return New RasterBand(Cells, 0).MeanCellSize()
        End Function
        Public Property Extent() As IEnvelope Implements IRasterProps.Extent
            Get
                Return Cells.Extent()
            End Get
            Set(newValue As IEnvelope)
                Throw NotYet()
            End Set
        End Property
        Public Property Width() As Integer Implements IRasterProps.Width
            Get
                Return Cells.W
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property Height() As Integer Implements IRasterProps.Height
            Get
                Return Cells.H
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property NoDataValue() As Object Implements IRasterProps.NoDataValue
            Get
                Return New RasterBand(Cells, 0).NoDataValue
            End Get
            Set(newValue As Object)
                Throw NotYet()
            End Set
        End Property
        Public Property PixelType() As rstPixelType Implements IRasterProps.PixelType
            Get
                Return Cells.PT
            End Get
            Set(newValue As rstPixelType)
                Throw NotYet()
            End Set
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IRasterProps.SpatialReference
            Get
                Return If(NewSR, Cells.SR)
            End Get
            Set(newValue As ISpatialReference)
                NewSR = newValue
            End Set
        End Property
        Private ReadOnly Property GeoExtent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Return Cells.Extent()
            End Get
        End Property
        Private ReadOnly Property GeoSpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return SpatialReference
            End Get
        End Property
    End Class

    Friend Module RasterResample
        ''' <summary>
        ''' The cells carried over by a transformation of map coordinates: the output covers the
        ''' carried-over outline of the raster with square cells, as many as the input has; each
        ''' output cell takes the input cell under its centre carried back (NoData outside).
        ''' </summary>
        Friend Function Resample(src As RasterCells, forward As Func(Of Double(), Double()), back As Func(Of Double(), Double()), sr As ISpatialReference) As RasterCells
            Dim outline As New List(Of Double())
            For i As Integer = 0 To src.W
                outline.Add(forward({src.X0 + i * src.CellX, src.Y0}))
                outline.Add(forward({src.X0 + i * src.CellX, src.YMax}))
            Next
            For j As Integer = 0 To src.H
                outline.Add(forward({src.X0, src.Y0 + j * src.CellY}))
                outline.Add(forward({src.X0 + src.W * src.CellX, src.Y0 + j * src.CellY}))
            Next
            Dim x0 = outline.Min(Function(p) p(0)), x1 = outline.Max(Function(p) p(0))
            Dim y0 = outline.Min(Function(p) p(1)), y1 = outline.Max(Function(p) p(1))
            Dim cs = Math.Sqrt((x1 - x0) * (y1 - y0) / (src.W * src.H))
            Dim w = Math.Max(1, CInt(Math.Ceiling((x1 - x0) / cs - 0.000001))), h = Math.Max(1, CInt(Math.Ceiling((y1 - y0) / cs - 0.000001)))
            Dim c = RasterCells.InMemory(w, h, src.Bands, src.PT, cs, cs, x0, y1 - h * cs, sr)
            For b As Integer = 0 To src.Bands - 1
                c.HasND(b) = src.HasND(b) : c.ND(b) = src.ND(b)
            Next
            For r As Integer = 0 To h - 1
                For col As Integer = 0 To w - 1
                    Dim p = back({x0 + (col + 0.5) * cs, y1 - (r + 0.5) * cs})
                    For b As Integer = 0 To src.Bands - 1
                        c.Cells(b)(r * w + col) = src.ValueAt(b, p(0), p(1))
                    Next
                Next
            Next
            Return c
        End Function
    End Module
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster

    ''' <summary>Folder (and ".gdb" folder) workspaces of rasters: the same workspace objects as the vector ones.</summary>
    Public Class RasterWorkspaceFactory
        Implements IWorkspaceFactory
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return Workspace.Open(fileName, fileName.TrimEnd("\"c, "/"c).EndsWith(".gdb", StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Return OpenFromFile(CStr(DirectCast(ConnectionProperties, PropertySet).GetProperty("DATABASE")), hWnd)
        End Function
        Public Function Create(parentDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Dim path = IO.Path.Combine(StandInPaths.Normalize(parentDirectory), Name)
            IO.Directory.CreateDirectory(path)
            Return Workspace.Open(path, False).FullName()
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Return IO.Directory.Exists(StandInPaths.Normalize(fileName))
        End Function
    End Class

    Public Class RasterWorkspaceFactoryClass
        Inherits RasterWorkspaceFactory
    End Class

    ''' <summary>Warp fits a polynomial (order 0: a shift; order 1: affine, least squares) from control points; Rectify saves the raster so moved.</summary>
    Public Class RasterGeometryProc
        Implements IRasterGeometryProc
        Public Sub Warp(sourceControlPoints As IPointCollection, targetControlPoints As IPointCollection, transformType As esriGeoTransTypeEnum, ipRaster As IRaster) Implements IRasterGeometryProc.Warp
            Dim n = sourceControlPoints.PointCount
            Dim s = Enumerable.Range(0, n).Select(Function(i) sourceControlPoints.Point(i)).ToList()
            Dim t = Enumerable.Range(0, n).Select(Function(i) targetControlPoints.Point(i)).ToList()
            Dim a As Double()
            If transformType = esriGeoTransTypeEnum.esriGeoTransPolyOrder0 Then
                a = {t.Average(Function(p) p.X) - s.Average(Function(p) p.X), 1, 0, t.Average(Function(p) p.Y) - s.Average(Function(p) p.Y), 0, 1}
            Else
                ' Normal equations of x' = a0 + a1 x + a2 y and y' = a3 + a4 x + a5 y, on coordinates
                ' centred on their means (large coordinates would swamp the sums); a0 and a3 are then
                ' carried back from the means.
                Dim sx = s.Average(Function(p) p.X), sy = s.Average(Function(p) p.Y), tx = t.Average(Function(p) p.X), ty = t.Average(Function(p) p.Y)
                Dim m(2, 2) As Double, bx(2), by(2) As Double
                For i As Integer = 0 To n - 1
                    Dim v = {1.0, s(i).X - sx, s(i).Y - sy}
                    For r As Integer = 0 To 2
                        For c As Integer = 0 To 2
                            m(r, c) += v(r) * v(c)
                        Next
                        bx(r) += v(r) * (t(i).X - tx) : by(r) += v(r) * (t(i).Y - ty)
                    Next
                Next
                Dim ax = Solve3(m, bx), ay = Solve3(m, by)
                a = {tx + ax(0) - ax(1) * sx - ax(2) * sy, ax(1), ax(2), ty + ay(0) - ay(1) * sx - ay(2) * sy, ay(1), ay(2)}
            End If
            DirectCast(ipRaster, Raster).Warp = a
        End Sub
        Private Shared Function Solve3(m As Double(,), b As Double()) As Double()
            Dim d = Det3(m, -1, Nothing)
            Return Enumerable.Range(0, 3).Select(Function(k) Det3(m, k, b) / d).ToArray()
        End Function
        ''' <summary>The determinant of m, with column k replaced by b (Cramer's rule) where k >= 0.</summary>
        Private Shared Function Det3(m As Double(,), k As Integer, b As Double()) As Double
            Dim e = Function(r As Integer, c As Integer) If(c = k, b(r), m(r, c))
            Return e(0, 0) * (e(1, 1) * e(2, 2) - e(1, 2) * e(2, 1)) - e(0, 1) * (e(1, 0) * e(2, 2) - e(1, 2) * e(2, 0)) + e(0, 2) * (e(1, 0) * e(2, 1) - e(1, 1) * e(2, 0))
        End Function
        Public Sub Rectify(saveas_name As String, Format As String, ipRaster As IRaster) Implements IRasterGeometryProc.Rectify
            DirectCast(ipRaster, ISaveAs).SaveAs(saveas_name, Nothing, Format)
        End Sub
    End Class

    Public Class RasterGeometryProcClass
        Inherits RasterGeometryProc
    End Class

    ''' <summary>Adds the distinct values of a band's valid cells (as its pixel type) to the list, kept ascending.</summary>
    Public Class RasterCalcUniqueValues
        Implements IRasterCalcUniqueValues
        Public Sub AddFromRaster(raster As IRaster, iBand As Integer, UniqueValues As IUniqueValues) Implements IRasterCalcUniqueValues.AddFromRaster
            Dim c = DirectCast(raster, Geodatabase.Raster).Cells
            Dim uv = DirectCast(UniqueValues, Geodatabase.UniqueValues)
            Dim values As New SortedSet(Of Double)(uv.Values.Select(Function(v) Convert.ToDouble(v)))
            For Each v In c.Cells(iBand)
                If Not c.IsNoData(iBand, v) Then values.Add(v)
            Next
            uv.Values = values.Select(Function(v) Box(v, c.PT)).ToList()
        End Sub
    End Class

    Public Class RasterCalcUniqueValuesClass
        Inherits RasterCalcUniqueValues
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst

    ''' <summary>
    ''' Extraction by rectangle or polygon: cells whose centres fall inside (selectInside) or
    ''' outside the shape keep their values, the others are NoData. The output covers the analysis
    ''' extent where one is set, else the shape's envelope (selectInside) or the input, cut to the
    ''' input and snapped to its cells; its cell size is the analysis one where set, else the input's.
    ''' </summary>
    Public Class RasterExtractionOp
        Implements IExtractionOp, IRasterAnalysisEnvironment
        Private EnvCellSize As Double
        Private EnvExtent As IEnvelope
        Public Function Rectangle(inRaster As IGeoDataset, inRectangle As IEnvelope, selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Rectangle
            Dim e = inRectangle
            Return Extract(inRaster, Function(x, y) (x >= e.XMin AndAlso x <= e.XMax AndAlso y >= e.YMin AndAlso y <= e.YMax) = selectInside, If(selectInside, e, Nothing))
        End Function
        Public Function Polygon(inRaster As IGeoDataset, inPolygon As IPolygon, selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Polygon
            Dim pg = NetTopologySuite.Geometries.Prepared.PreparedGeometryFactory.Prepare(NtsBridge.ToNtsValid(inPolygon))
            Return Extract(inRaster, Function(x, y) pg.Covers(NtsBridge.Factory.CreatePoint(New NetTopologySuite.Geometries.Coordinate(x, y))) = selectInside, If(selectInside, inPolygon.Envelope, Nothing))
        End Function
        Private Function Extract(inRaster As IGeoDataset, keep As Func(Of Double, Double, Boolean), shapeEnv As IEnvelope) As IGeoDataset
            Dim src = If(TypeOf inRaster Is RasterDataset, DirectCast(inRaster, RasterDataset).Cells, DirectCast(inRaster, Raster).Cells)
            Dim e = If(EnvExtent, If(shapeEnv, src.Extent()))
            Dim cx = If(EnvCellSize > 0, EnvCellSize, src.CellX), cy = If(EnvCellSize > 0, EnvCellSize, src.CellY)
            Dim x0 = src.X0 + Math.Floor((Math.Max(e.XMin, src.X0) - src.X0) / src.CellX + 0.000001) * src.CellX
            Dim x1 = src.X0 + Math.Ceiling((Math.Min(e.XMax, src.X0 + src.W * src.CellX) - src.X0) / src.CellX - 0.000001) * src.CellX
            Dim y0 = src.Y0 + Math.Floor((Math.Max(e.YMin, src.Y0) - src.Y0) / src.CellY + 0.000001) * src.CellY
            Dim y1 = src.Y0 + Math.Ceiling((Math.Min(e.YMax, src.YMax) - src.Y0) / src.CellY - 0.000001) * src.CellY
            Dim w = Math.Max(1, CInt(Math.Ceiling((x1 - x0) / cx - 0.000001))), h = Math.Max(1, CInt(Math.Ceiling((y1 - y0) / cy - 0.000001)))
            Dim c = RasterCells.InMemory(w, h, src.Bands, src.PT, cx, cy, x0, y1 - h * cy, If(OutSpatialReference, src.SR))
            For b As Integer = 0 To src.Bands - 1
                c.HasND(b) = src.HasND(b) : c.ND(b) = src.ND(b)
            Next
            For r As Integer = 0 To h - 1
                For col As Integer = 0 To w - 1
                    Dim x = x0 + (col + 0.5) * cx, y = y1 - (r + 0.5) * cy
                    If Not keep(x, y) Then Continue For
                    For b As Integer = 0 To src.Bands - 1
                        c.Cells(b)(r * w + col) = src.ValueAt(b, x, y)
                    Next
                Next
            Next
            Return New Raster(c)
        End Function
        Public Sub SetCellSize(envType As esriRasterEnvSettingEnum, Optional cellSizeProvider As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
            If envType = esriRasterEnvSettingEnum.esriRasterEnvValue AndAlso IsNumeric(cellSizeProvider) Then EnvCellSize = CDbl(cellSizeProvider)
        End Sub
        Public Property OutSpatialReference() As ISpatialReference Implements IRasterAnalysisEnvironment.OutSpatialReference
        Public Sub SetExtent(envType As esriRasterEnvSettingEnum, Optional extentProvider As Object = Nothing, Optional snapRasterData As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
            If TypeOf extentProvider Is IEnvelope Then
                EnvExtent = DirectCast(extentProvider, IEnvelope)
            ElseIf TypeOf extentProvider Is IGeoDataset Then
                EnvExtent = DirectCast(extentProvider, IGeoDataset).Extent
            End If
        End Sub
    End Class

    Public Class RasterExtractionOpClass
        Inherits RasterExtractionOp
    End Class
End Namespace
