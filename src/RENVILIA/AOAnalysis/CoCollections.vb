' Holds in-memory containers for coordinate analysis: a list kept sorted by an order key, two
' spatial bin indexes, and a column-oriented table. Each class keeps its data in parallel or
' per-bin arrays that grow with ReDim Preserve. Each also keeps its own fill counter, so capacity
' and count differ, and readers must stay below the count. Both lookup classes take the data
' extent in the constructor before points are added, and points outside that extent fall into the
' edge bins. The data frame needs its columns added first; rows are then written through a cursor
' that IncrementIndex advances.
Imports System

Namespace RENVILIA.AOAnalysis

  ''' <summary>
  ''' Keeps five parallel arrays sorted ascending by Order. Index i in every array describes the
  ''' same coordinate, and only the first Cnt slots hold data.
  ''' </summary>
  Friend Class UTCoordinateCollectionOrdered
    ' Purpose: stores an ordered collection of coordinates via a dynamic array
    '-------------------------------------------------------------------------------------------------

    Private dX() As Double
    Private dY() As Double
    Private dDT() As DateTime
    Private CUID() As Int64
    Private COrder() As Int64
    ''' <summary>
    ''' Number of stored coordinates; the arrays are usually longer than this.
    ''' </summary>
    Private Cnt As Int32
    Private INCR As Int32 = 1000

    ''' <summary>
    ''' Every array gets InitLength slots; an InitLength of zero gives empty arrays, which the first
    ''' AddCoordinate then grows by INCR.
    ''' </summary>
    Friend Sub New(Optional ByVal InitLength As Int32 = 1000)
      ReDim dX(InitLength - 1)
      ReDim dY(InitLength - 1)
      ReDim CUID(InitLength - 1)
      ReDim COrder(InitLength - 1)
      ReDim dDT(InitLength - 1)
      Cnt = 0
    End Sub

    ''' <summary>
    ''' Inserts while keeping Order ascending. A new entry with an Order equal to existing ones goes
    ''' after them, because the search stops at the first strictly greater Order. If an exception
    ''' occurs, ShowErrorMessage reports it and Cnt is left unchanged.
    ''' </summary>
    Friend Sub AddCoordinate(ByVal X As Double, ByVal Y As Double, ByVal UID As Int64, _
                             ByVal Order As Int64, Optional ByVal CoordDateTime As DateTime = Nothing)
      Try
        Dim j As Int32, z As Int32
        ' extend the dynamic array if happens to be to small 
        If Cnt > dX.GetUpperBound(0) Then
          ' Capacity is used up once Cnt passes the upper bound, that is, equals the length. All
          ' five arrays grow by INCR together so their indexes stay aligned.
          ReDim Preserve dX(dX.GetUpperBound(0) + INCR)
          ReDim Preserve dY(dY.GetUpperBound(0) + INCR)
          ReDim Preserve CUID(CUID.GetUpperBound(0) + INCR)
          ReDim Preserve COrder(COrder.GetUpperBound(0) + INCR)
          ReDim Preserve dDT(dDT.GetUpperBound(0) + INCR)
        End If
        If Cnt = 0 Then
          dX(Cnt) = X
          dY(Cnt) = Y
          CUID(Cnt) = UID
          COrder(Cnt) = Order
          dDT(Cnt) = CoordDateTime
        ElseIf Order > COrder(Cnt - 1) Then ' coordinates at end of array
          ' Fast path: an Order larger than the last stored one is appended without shifting.
          dX(Cnt) = X
          dY(Cnt) = Y
          CUID(Cnt) = UID
          COrder(Cnt) = Order
          dDT(Cnt) = CoordDateTime
        Else ' find location where new coordinate must be entered to keep the coords ordered
          ' Leaves j at the first position with a larger Order. If none is larger, the loop ends
          ' with j = Cnt and the shift below does nothing, so an Order equal to the last one is
          ' appended.
          For j = 0 To Cnt - 1
            If COrder(j) > Order Then Exit For
          Next
          ' Copies from the end backwards so no element is overwritten before it is moved.
          ' Example: orders 2,5,9 and a new Order 4 give j = 1; z = 0 copies slot 2 to slot 3, z =
          ' 1 copies slot 1 to slot 2, and 4 is written at slot 1, giving 2,4,5,9.
          For z = 0 To Cnt - j - 1
            dX(Cnt - z) = dX(Cnt - z - 1)
            dY(Cnt - z) = dY(Cnt - z - 1)
            CUID(Cnt - z) = CUID(Cnt - z - 1)
            COrder(Cnt - z) = COrder(Cnt - z - 1)
            dDT(Cnt - z) = dDT(Cnt - z - 1)
          Next
          dX(j) = X
          dY(j) = Y
          CUID(j) = UID
          COrder(j) = Order
          dDT(j) = CoordDateTime
        End If
        ' Reached only when every store above succeeded.
        Cnt = Cnt + 1
      Catch ex As Exception
        ShowErrorMessage(ex)
      Finally
      End Try
    End Sub

    ''' <summary>
    ''' An index outside 0 to Cnt-1 returns 0, which cannot be told apart from a stored zero; the
    ''' other Item accessors follow the same rule.
    ''' </summary>
    Friend Function ItemX(ByVal index As Int32) As Double
      ' Purpose: retrieves X. 
      ' Inputs: index (array index)
      ' Outputs: none 
      ' Calls: none 
      ' Called by: various 
      '--------------------------------------------------------------------------
      If index >= 0 AndAlso index < Cnt Then
        Return dX(index)
      Else : Return 0
      End If
    End Function

    Friend Function ItemY(ByVal index As Int32) As Double
      ' Purpose: retrieves Y. 
      ' Inputs: index (array index)
      ' Outputs: none 
      ' Calls: none 
      ' Called by: various 
      '--------------------------------------------------------------------------
      If index >= 0 AndAlso index < Cnt Then
        Return dY(index)
      Else : Return 0
      End If
    End Function

    Friend Function ItemUID(ByVal index As Int32) As Int64
      If index >= 0 AndAlso index < Cnt Then
        Return CUID(index)
      Else : Return 0
      End If
    End Function

    Friend Function ItemOrder(ByVal index As Int32) As Int64
      If index >= 0 AndAlso index < Cnt Then
        Return COrder(index)
      Else : Return 0
      End If
    End Function

    ''' <summary>
    ''' Out of range this returns Nothing, which for DateTime is its default value; coordinates
    ''' added without a date hold that same value.
    ''' </summary>
    Friend Function ItemDateTime(ByVal index As Int32) As DateTime
      If index >= 0 AndAlso index < Cnt Then
        Return dDT(index)
      Else : Return Nothing
      End If
    End Function

    Friend Function Count() As Int32
      Return Cnt
    End Function

    Friend Sub Clear()
      ' Purpose: clears the object resetting all values and counters
      ' Inputs: none 
      ' Outputs: none 
      ' Calls: none 
      ' Called by: various 
      '--------------------------------------------------------------------------
      ReDim dX(INCR), dY(INCR), dDT(INCR), CUID(INCR), COrder(INCR)
      ' ReDim takes an upper bound, so each array now has INCR + 1 slots.
      Cnt = 0
    End Sub

  End Class

  ''' <summary>
  ''' Square grid of Bins by Bins cells over a fixed extent, each cell holding its own growable X
  ''' and Y arrays. AddPoint files a point in one cell, and IsCoordinateWithinDistance scans only
  ''' the cells overlapping the square around a query point.
  ''' </summary>
  Friend Class UTCoordinateDistanceLookup

    Dim Incr As Int32 = 1000

    Private LimitsMinX() As Double
    Private LimitsMaxX() As Double
    Private LimitsMinY() As Double
    Private LimitsMaxY() As Double
    Private IntvlX As Double
    Private IntvlY As Double
    Private Bins As Int32 = 10
    ''' <summary>
    ''' AX(x, y) and AY(x, y) are the Double arrays of one cell; Cnts(x, y) counts the used slots in
    ''' both.
    ''' </summary>
    Private AX(,) As System.Array
    Private AY(,) As System.Array
    Private Cnts(,) As Integer

    Friend Sub New(ByVal NPoints As Int32, ByVal ExtentMinX As Double, ByVal ExtentMaxX As Double, _
                   ByVal ExtentMinY As Double, ByVal ExtentMaxY As Double)

      ' Aims at about 50 points per cell. Example: NPoints 20000 gives sqrt(400) = 20, so 20 by 20
      ' cells; fewer than 100 points truncate to 0, which becomes 1.
      Bins = Int((NPoints / 50) ^ 0.5)
      ' minimum one bin
      If Bins = 0 Then Bins = 1
      ReDim AX(Bins - 1, Bins - 1)
      ReDim AY(Bins - 1, Bins - 1)
      ReDim Cnts(Bins - 1, Bins - 1)
      Dim x As Int32, y As Int32
      For x = 0 To Bins - 1
        For y = 0 To Bins - 1
          ' Dim inside the loop creates a new 101-slot array for each cell, so no two cells share
          ' storage.
          Dim adbl(100) As Double
          AX(x, y) = adbl
          Dim adbl2(100) As Double
          AY(x, y) = adbl2
        Next
      Next
      ' Cell width and height; the limit arrays below are built from the extent minimum in steps
      ' of these intervals.
      IntvlX = (ExtentMaxX - ExtentMinX) / Bins
      IntvlY = (ExtentMaxY - ExtentMinY) / Bins
      ReDim LimitsMinX(Bins - 1)
      ReDim LimitsMaxX(Bins - 1)
      ReDim LimitsMinY(Bins - 1)
      ReDim LimitsMaxY(Bins - 1)
      For x = 0 To Bins - 1
        LimitsMinX(x) = ExtentMinX + x * IntvlX
        LimitsMaxX(x) = ExtentMinX + (x + 1) * IntvlX
        LimitsMinY(x) = ExtentMinY + x * IntvlY
        LimitsMaxY(x) = ExtentMinY + (x + 1) * IntvlY
      Next
    End Sub

    ''' <summary>
    ''' Same setup as the other constructor, but with a fixed grid of 20 by 20 cells.
    ''' </summary>
    Friend Sub New(ByVal ExtentMinX As Double, ByVal ExtentMaxX As Double, _
                   ByVal ExtentMinY As Double, ByVal ExtentMaxY As Double)

      Bins = 20
      ReDim AX(Bins - 1, Bins - 1)
      ReDim AY(Bins - 1, Bins - 1)
      ReDim Cnts(Bins - 1, Bins - 1)
      Dim x As Int32, y As Int32
      For x = 0 To Bins - 1
        For y = 0 To Bins - 1
          Dim adbl(100) As Double
          AX(x, y) = adbl
          Dim adbl2(100) As Double
          AY(x, y) = adbl2
        Next
      Next
      IntvlX = (ExtentMaxX - ExtentMinX) / Bins
      IntvlY = (ExtentMaxY - ExtentMinY) / Bins
      ReDim LimitsMinX(Bins - 1)
      ReDim LimitsMaxX(Bins - 1)
      ReDim LimitsMinY(Bins - 1)
      ReDim LimitsMaxY(Bins - 1)
      For x = 0 To Bins - 1
        LimitsMinX(x) = ExtentMinX + x * IntvlX
        LimitsMaxX(x) = ExtentMinX + (x + 1) * IntvlX
        LimitsMinY(x) = ExtentMinY + x * IntvlY
        LimitsMaxY(x) = ExtentMinY + (x + 1) * IntvlY
      Next
    End Sub

    ''' <summary>
    ''' Coordinates outside the extent are clamped into the first or last cell. Inside it, the
    ''' linear scan tests both ends inclusively, so a value exactly on a shared boundary goes to the
    ''' lower-index cell.
    ''' </summary>
    Friend Sub AddPoint(ByVal XC As Double, ByVal YC As Double)
      Dim i As Int32, j As Int32

      If XC < LimitsMinX(0) Then
        i = 0
      ElseIf XC > LimitsMaxX(Bins - 1) Then
        i = Bins - 1
      Else
        For i = 0 To Bins - 1
          If XC >= LimitsMinX(i) AndAlso XC <= LimitsMaxX(i) Then Exit For
        Next
      End If
      If YC < LimitsMinY(0) Then
        j = 0
      ElseIf YC > LimitsMaxY(Bins - 1) Then
        j = Bins - 1
      Else
        For j = 0 To Bins - 1
          If YC >= LimitsMinY(j) AndAlso YC <= LimitsMaxY(j) Then Exit For
        Next
      End If
      ' extend dynamic arrays, if needed
      If AX(i, j).GetUpperBound(0) >= Cnts(i, j) Then
        Dim adbl() As Double
        adbl = AX(i, j)
        ReDim Preserve adbl(Cnts(i, j) + 100)
        AX(i, j) = adbl
        adbl = AY(i, j)
        ReDim Preserve adbl(Cnts(i, j) + 100)
        AY(i, j) = adbl
      End If
      ' The point is written at the cell's current count, and the count then moves past it.
      AX(i, j)(Cnts(i, j)) = XC
      AY(i, j)(Cnts(i, j)) = YC
      Cnts(i, j) += 1
    End Sub

    ''' <summary>
    ''' Returns True as soon as any stored point has DistanceBetweenCoords to the query no greater
    ''' than Dist. Only cells whose index ranges cover NewX plus or minus Dist, and NewY plus or
    ''' minus Dist, are scanned.
    ''' </summary>
    Friend Function IsCoordinateWithinDistance(ByVal NewX As Double, _
                                               ByVal NewY As Double, ByVal Dist As Double) As Boolean
      Dim minX As Int32, maxX As Int32, minY As Int32, maxY As Int32
      Dim i As Int32, j As Int32
      Dim deltaX As Double
      Try

        ' Example: an X extent of 0 to 1000 with 20 bins gives IntvlX 50; NewX 120 with Dist 30
        ' gives minX Int(90/50) = 1 and maxX Int(150/50) = 3, so columns 1 to 3 are scanned.
        ' Clamping keeps indexes valid for queries off the extent, matching the clamping in
        ' AddPoint.
        minX = Int((NewX - Dist - LimitsMinX(0)) / IntvlX)
        If minX < 0 Then
          minX = 0
        ElseIf minX > Bins - 1 Then
          minX = Bins - 1
        End If
        maxX = Int((NewX + Dist - LimitsMinX(0)) / IntvlX)
        If maxX < 0 Then
          maxX = 0
        ElseIf maxX > Bins - 1 Then
          maxX = Bins - 1
        End If
        minY = Int((NewY - Dist - LimitsMinY(0)) / IntvlY)
        If minY < 0 Then
          minY = 0
        ElseIf minY > Bins - 1 Then
          minY = Bins - 1
        End If
        maxY = Int((NewY + Dist - LimitsMinY(0)) / IntvlY)
        If maxY < 0 Then
          maxY = 0
        ElseIf maxY > Bins - 1 Then
          maxY = Bins - 1
        End If
        For i = minX To maxX
          For j = minY To maxY
            ' check if bin contains condition
            If Cnts(i, j) > 0 Then
              ' check all points within the bin if at least 
              ' one is within the required distance
              Dim p As Int32
              For p = 0 To Cnts(i, j) - 1
                deltaX = DistanceBetweenCoords(NewX, NewY, _
                         AX(i, j)(p), AY(i, j)(p))
                ' Stops at the first hit, so the run time depends on where a matching point sits.
                If deltaX <= Dist Then Return True
              Next
            End If
          Next
        Next
      Catch ex As Exception
        ' Sets the global error flag. In debug mode it shows the error and falls through to return
        ' False; otherwise it rethrows to the caller.
        G_ERROR = True
        If G_DEBUG Then
          ShowErrorMessage(ex)
        Else
          Throw
        End If
      End Try
      Return False
    End Function

  End Class

  ''' <summary>
  ''' Bins points along X only and maps an exact coordinate pair back to the integer ID it was added
  ''' with.
  ''' </summary>
  <Serializable()> Public Class UTCoordinateUIDLookup

    Dim Incr As Int32 = 1000

    Private LimitsMin() As Double
    Private LimitsMax() As Double
    Private Intvl As Double
    Private Bins As Int32 = 10
    Private AX() As System.Array
    Private AY() As System.Array
    Private AID() As System.Array
    Private Cnts() As Integer

    Friend Sub New(ByVal NPoints As Int32, ByVal ExtentMinX As Double, ByVal ExtentMaxX As Double)

      ' One bin per 50 points. Example: 5000 points give 100 bins; fewer than 50 truncate to 0,
      ' which becomes 1.
      Bins = Int(NPoints / 50)
      ' minimum one bin
      If Bins = 0 Then Bins = 1
      ReDim AX(Bins - 1)
      ReDim AY(Bins - 1)
      ReDim AID(Bins - 1)
      ReDim Cnts(Bins - 1)
      Dim x As Int32
      For x = 0 To Bins - 1
        Dim adbl(100) As Double
        AX(x) = adbl
        Dim adbl2(100) As Double
        AY(x) = adbl2
        ' IDs are kept in Int32 arrays that run parallel to the X and Y arrays of the same bin.
        Dim aint(100) As Int32
        AID(x) = aint
      Next
      Intvl = (ExtentMaxX - ExtentMinX) / Bins
      ReDim LimitsMin(Bins - 1)
      ReDim LimitsMax(Bins - 1)
      For x = 0 To Bins - 1
        LimitsMin(x) = ExtentMinX + x * Intvl
        LimitsMax(x) = ExtentMinX + (x + 1) * Intvl
      Next
    End Sub

    ''' <summary>
    ''' Uses the same bin selection as GetID, so an X value always maps to the same bin; GetID
    ''' depends on this to find the point again.
    ''' </summary>
    Friend Sub AddPoint(ByVal XC As Double, ByVal YC As Double, ByVal PID As Int32)
      Dim i As Int32

      If XC < LimitsMin(0) Then
        i = 0
      ElseIf XC > LimitsMax(Bins - 1) Then
        i = Bins - 1
      Else
        For i = 0 To Bins - 1
          If XC >= LimitsMin(i) AndAlso XC <= LimitsMax(i) Then Exit For
        Next
      End If
      ' extend dynamic arrays, if needed
      If AX(i).GetUpperBound(0) >= Cnts(i) Then
        Dim adbl() As Double
        adbl = AX(i)
        ReDim Preserve adbl(Cnts(i) + 100)
        AX(i) = adbl
        adbl = AY(i)
        ReDim Preserve adbl(Cnts(i) + 100)
        AY(i) = adbl
        Dim aint() As Int32
        aint = AID(i)
        ReDim Preserve aint(Cnts(i) + 100)
        AID(i) = aint
      End If
      AX(i)(Cnts(i)) = XC
      AY(i)(Cnts(i)) = YC
      AID(i)(Cnts(i)) = PID
      Cnts(i) += 1
    End Sub

    ''' <summary>
    ''' Returns the ID of the earliest added point whose X and Y equal FX and FY exactly, or
    ''' Int32.MinValue if there is none. The Doubles are compared for exact equality, so the query
    ''' values must match the stored ones bit for bit.
    ''' </summary>
    Friend Function GetID(ByVal FX As Double, ByVal FY As Double) As Int32
      Dim i As Int32, j As Int32

      If FX < LimitsMin(0) Then
        i = 0
      ElseIf FX > LimitsMax(Bins - 1) Then
        i = Bins - 1
      Else
        For i = 0 To Bins - 1
          If FX >= LimitsMin(i) AndAlso FX <= LimitsMax(i) Then Exit For
        Next
      End If
      For j = 0 To Cnts(i) - 1
        If AX(i)(j) = FX And AY(i)(j) = FY Then
          Return AID(i)(j)
        End If
      Next
      Return Int32.MinValue
    End Function
  End Class

  ''' <summary>
  ''' Column-oriented table. Each column is one typed array in DataArray, Indx is the row cursor
  ''' used for reads and writes, and Cnt is the number of rows counted so far.
  ''' </summary>
  Friend Class UTDataFrame
    ' Purpose: stores a data set in an array of dynamic arrays
    '-------------------------------------------------------------------------------------------------

    Private DataArray() As Array
    Private DataType() As String
    Private ColName() As String
    Private Cnt As Int32
    Private ColCnt As Int32
    Private ColLength As Int32
    Private INCR As Int32 = 1000
    Private Indx As Int32
    ''' <summary>
    ''' The row that AddValue writes and that GetValue reads when no index is given.
    ''' </summary>
    Friend ReadOnly Property CurrentIndex() As Int32
      Get
        Return Indx
      End Get
    End Property
    Friend Sub ResetIndex()
      Indx = 0
    End Sub
    ''' <summary>
    ''' Cnt follows the highest cursor position reached, so a row counts only once IncrementIndex
    ''' moves past it. Example: three rounds of AddValue then IncrementIndex give Indx 3 and Cnt 3;
    ''' ResetIndex then gives Indx 0 and Cnt still 3, so the rows can be read again.
    ''' </summary>
    Friend Sub IncrementIndex()
      Indx += 1
      If Indx >= Cnt Then Cnt = Indx
    End Sub

    ''' <summary>
    ''' InitColumns only reserves slots, since columns exist only after AddColumn; InitLength is the
    ''' starting length of every column array.
    ''' </summary>
    Friend Sub New(Optional ByVal InitColumns As Int32 = 5, Optional ByVal InitLength As Int32 = 1000)
      ReDim DataArray(InitColumns - 1)
      ReDim DataType(InitColumns - 1)
      ReDim ColName(InitColumns - 1)
      ColLength = InitLength
      Cnt = 0
    End Sub

    ''' <summary>
    ''' The type name is matched without regard to case. "integer" maps to int32, "date" and "time"
    ''' map to datetime, and any other name becomes a string column. The normalized name is what
    ''' GetColumnType returns.
    ''' </summary>
    Friend Sub AddColumn(ByVal sDataType As String, ByVal sName As String)
      ' Purpose: add a column to the data frame of type string or one of the .net system types
      ' Inputs: sDataType (a string defining the data type/the data type itself), sName (name of column)
      ' Outputs: none
      '-------------------------------------------------------------------------------------------------
      If ColCnt > DataArray.GetUpperBound(0) Then
        ' Column slots grow five at a time.
        ReDim Preserve DataArray(DataArray.GetUpperBound(0) + 5)
        ReDim Preserve DataType(DataType.GetUpperBound(0) + 5)
        ReDim Preserve ColName(ColName.GetUpperBound(0) + 5)
      End If
      Select Case sDataType.ToLower
        Case "string"
          Dim s(ColLength - 1) As String
          DataArray(ColCnt) = s
          DataType(ColCnt) = "string"
        Case "int32", "integer"
          Dim i(ColLength - 1) As Int32
          DataArray(ColCnt) = i
          DataType(ColCnt) = "int32"
        Case "int64"
          Dim i(ColLength - 1) As Int64
          DataArray(ColCnt) = i
          DataType(ColCnt) = "int64"
        Case "double"
          Dim d(ColLength - 1) As Double
          DataArray(ColCnt) = d
          DataType(ColCnt) = "double"
        Case "date", "time", "datetime"
          Dim t(ColLength - 1) As DateTime
          DataArray(ColCnt) = t
          DataType(ColCnt) = "datetime"
        Case Else
          Dim s(ColLength - 1) As String
          DataArray(ColCnt) = s
          DataType(ColCnt) = "string"
      End Select
      ColName(ColCnt) = sName
      ColCnt += 1
    End Sub

    Friend Sub AddValue(ByVal ColumnIndex As Int32, ByVal Value As Object)
      ' Purpose: store a value a the specified column at the current index
      ' Inputs: columnindex, value
      ' Outputs: none
      '-------------------------------------------------------------------------------------------------
      If Indx > DataArray(ColumnIndex).GetUpperBound(0) Then ExtendColumns()
      If ColumnIndex <= ColCnt - 1 Then DataArray(ColumnIndex)(Indx) = Value
    End Sub

    ''' <summary>
    ''' An Index of -1 means the cursor row. A column index beyond the added columns returns a boxed
    ''' Double.MinValue instead of raising an error.
    ''' </summary>
    Friend Function GetValue(ByVal ColumnIndex As Int32, Optional ByVal Index As Int32 = -1) As Object
      ' Purpose: get a value from the data frame at the given index, or at the current index
      ' Inputs: columnindex, index
      ' Outputs: none
      '-------------------------------------------------------------------------------------------------
      If Index = -1 Then Index = Indx
      If ColumnIndex > ColCnt - 1 Then Return Double.MinValue
      Return DataArray(ColumnIndex)(Index)
    End Function

    Friend Function GetName(ByVal ColumnIndex As Int32) As String
      ' Purpose: get the name of column
      ' Inputs: columnindex
      ' Outputs: ColName of the column or "nothing"
      ' Calls: ---
      ' Called by: various -M-
      '-------------------------------------------------------------------------------------------------
      If ColumnIndex > ColCnt - 1 Then Return "nothing"
      Return ColName(ColumnIndex)
    End Function

    Friend Function GetColumnType(ByVal ColumnIndex As Int32) As String
      ' Purpose: get the data type of column
      ' Inputs: columnindex
      ' Outputs: columndatatype "string", "double", etc.
      ' Calls: --
      ' Called by: behaviour extensions -M-
      '-------------------------------------------------------------------------------------------------
      If ColumnIndex > ColCnt - 1 Then Return "nothing"
      Return DataType(ColumnIndex)
    End Function

    ''' <summary>
    ''' Returns the column's own array, not a copy, so a caller's writes change the frame. After
    ''' ExtendColumns the frame holds a new array, and an earlier reference no longer sees rows
    ''' added later.
    ''' </summary>
    Friend Function GetColumn(ByVal ColumnIndex As Int32) As Object
      ' Purpose: get the column, that is, the one dimensional array containing the data of that column
      ' Inputs: columnindex
      ' Outputs: one dimensional array
      ' Calls: --
      ' Called by: utility functions -M-
      '-------------------------------------------------------------------------------------------------
      If ColumnIndex > ColCnt - 1 Then Return Nothing
      Dim data As Object
      data = DataArray(ColumnIndex)
      Return DataArray(ColumnIndex)
    End Function

    Private Sub ExtendColumns()
      ' The new length comes from column 0's upper bound, and every column slot is grown by INCR
      ' from that length.
      Dim LastIndx As Int32 = DataArray(0).GetUpperBound(0)
      For i = 0 To DataArray.GetUpperBound(0)
        Dim arr As Object
        arr = DataArray(i)
        ReDim Preserve arr(LastIndx + INCR)
        DataArray(i) = arr
      Next
    End Sub

    Friend Function Count() As Int32
      Return Cnt
    End Function

    Friend Function GetStatus() As String
      ' Purpose: returns a string containing a description of the data frame
      ' Inputs: ---
      ' Outputs: a string
      ' Calls: ---
      ' Called by: behaviour extension TEST_DATAFRAME
      '-------------------------------------------------------------------------------------------------
      Dim res As String = ""
      ' Builds an HTML fragment, using <br> line breaks and &nbsp; indentation, for display.
      res = "Columns: " & ColCnt & ", Rows: " & Cnt & "<br>"
      For cols = 0 To ColCnt - 1
        res &= "&nbsp;&nbsp;" & ColName(cols) & " (" & DataType(cols) & ")<br>"
      Next
      Return res
    End Function

    ''' <summary>
    ''' Leaves five empty column slots; ColLength is kept for columns added afterwards.
    ''' </summary>
    Friend Sub Clear()
      ReDim DataArray(4)
      ReDim DataType(4)
      ReDim ColName(4)
      ColCnt = 0
      Cnt = 0
    End Sub

  End Class

End Namespace
