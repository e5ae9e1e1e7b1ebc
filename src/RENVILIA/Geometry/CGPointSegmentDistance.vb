Namespace RENVILIA.Geometry
''' <summary> 
''' Find the distance from a point to a segment 
''' </summary>
Friend Class CGPointSegmentDistance


    Public Sub New()

    End Sub

    ''' <summary> 
    ''' Returns the distance from point P to segment S1S2. 
    ''' </summary> 
    ''' <param name="PX">Distance Point x coordinate</param> 
    ''' <param name="PY">Distance Point y coordinate</param> 
    ''' <param name="SX1">Segment point1 x coordinate</param> 
    ''' <param name="SY1">Segment point1 y coordinate</param> 
    ''' <param name="SX2">Segment point2 x coordinate</param> 
    ''' <param name="SY2">Segment point2 y coordinate</param> 
    ''' <returns>Distance from Point P to Segment S1S2</returns> 
    ''' <remarks> 
    ''' <code> 
    ''' Vector SV = S2 - S1; Vector PV = P - S1; 
    ''' double SVdotSV = SV dot SV; double PVdotSV = PV dot SV; 
    ''' Distance = |PV|;      when PVdotSV &lt;= 0.0. 
    ''' Distance = |P - S2|;  when SVdotSV &lt;= PVdotSV. 
    ''' Distance = |PV + SV * (PVdotSV/SVdotSV)|;  otherwise. 
    ''' </code> 
    ''' </remarks> 
    Friend Function DistanceFromPointToSegment(ByVal PX As Double, ByVal PY As Double, _
         ByVal SX1 As Double, ByVal SY1 As Double, _
         ByVal SX2 As Double, ByVal SY2 As Double) As Double

        Dim PVdotSV, SVdotSV, FRACTION As Double

        Dim SVX As Double = SX2 - SX1
        Dim SVY As Double = SY2 - SY1

        Dim PVX As Double = PX - SX1
        Dim PVY As Double = PY - SY1

        PVdotSV = dot(PVX, PVY, SVX, SVY)

        ' The projection falls at or before S1, so S1 is the nearest point. A zero-length segment
        ' also ends here, because PVdotSV is then 0.
        If PVdotSV <= 0.0 Then
            Return diffnorm(PX, PY, SX1, SY1)
        End If

        SVdotSV = dot(SVX, SVY, SVX, SVY)

        ' The projection falls at or beyond S2, so S2 is the nearest point.
        If SVdotSV <= PVdotSV Then
            Return diffnorm(PX, PY, SX2, SY2)
        End If

        ' Here 0 < PVdotSV < SVdotSV, so the division is safe and FRACTION lies strictly between 0
        ' and 1. Example: P=(1,1), S=(0,0)-(2,0) gives 2/4 = 0.5, foot (1,0), distance 1.
        FRACTION = PVdotSV / SVdotSV
        Return diffnorm(PX, PY, SX1 + FRACTION * SVX, SY1 + FRACTION * SVY)

    End Function

    ''' <summary> 
    ''' Dotproduct between vector 1 and 2. 
    ''' </summary> 
    ''' <param name="X1">Coordinate x1 of the vector</param> 
    ''' <param name="Y1">Coordinate y1 of the vector</param> 
    ''' <param name="X2">Coordinate x2 of the vector</param> 
    ''' <param name="Y2">Coordinate y2 of the vector</param> 
    ''' <returns>the scalar (dot) product of vector 1 and vector 2</returns> 
    Private Function dot( _
       ByVal X1 As Double, _
       ByVal Y1 As Double, _
       ByVal X2 As Double, _
       ByVal Y2 As Double) As Double
        Return X1 * X2 + Y1 * Y2
    End Function

    Private Function norm( _
       ByVal X1 As Double, _
       ByVal Y1 As Double) As Double
        ' Raising to the power 0.5 takes the square root, giving the Euclidean length.
        Return (dot(X1, Y1, X1, Y1) ^ 0.5)
    End Function

    Private Function diffnorm( _
       ByVal X1 As Double, _
       ByVal Y1 As Double, _
       ByVal X2 As Double, _
       ByVal Y2 As Double) As Double

        Return norm(X1 - X2, Y1 - Y2)
    End Function

End Class
End Namespace
