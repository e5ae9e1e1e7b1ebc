Namespace RENVILIA.Geometry
    Friend Class CGCircle
        '   Defines vertices for a circle, for polygon generalization or
        '   plotting purposes
        '   ID - assigned to the polygon in the generalization (for easier
        '   access from the polygon object)


        Friend ID As Integer

        '   Coords - coordinates of polygon
        Friend Coords(,) As Double

        Friend ReadOnly Property Coordinates As Double(,)
            Get
                Return Coords
            End Get
        End Property

        Friend Function MakeCircle(ByVal CentreX As Double, ByVal CentreY As Double, _
                ByVal Radius As Double, ByVal Interval As Double, _
                Optional ByVal MinimumSegmentDistance As Double = -1) As Boolean
            '   Draw a circle with minimum segment distance MinimumSegmentDistance
            Dim i As Integer
            Dim CurrentInterval As Double
            Dim NumSegments As Integer

            If (MinimumSegmentDistance > 0) Then
                ' Intervals are angles in radians. Atan(distance / radius) is the angle whose step
                ' spans roughly that distance at this radius, and the smaller of the two angles is
                ' used.
                CurrentInterval = Math.Atan(MinimumSegmentDistance / Radius)

                '   If the minimum distance is higher than the interval, use the
                '   interval
                If Interval < CurrentInterval Then CurrentInterval = Interval
            Else
                CurrentInterval = Interval
            End If

            ' CInt rounds, so an interval of π/2 gives 5 vertices, with the last repeating the
            ' first at 2π.
            NumSegments = CInt(Math.PI * 2 / (CurrentInterval) + 1)

            ReDim Coords(NumSegments - 1, 1)

            '   Draw circle
            For i = 0 To NumSegments - 1
                ' Sin on X and Cos on Y start at the top of the circle and run clockwise.
                Coords(i, 0) = CentreX + Math.Sin(CurrentInterval * i) * Radius
                Coords(i, 1) = CentreY + Math.Cos(CurrentInterval * i) * Radius
            Next

            Return True
        End Function

    End Class

End Namespace
