' Turns per-event simulation records into fixed-interval SEIRV time series. EventLogMultisiteSEIRV
' appends one record per event, holding the site, the time and that site's compartment counts, in
' growable parallel arrays. DiscretisedLogMultisiteSEIRV reads those records and places each in
' interval Int(time / timeintvl). For each site and interval it keeps either the largest or the
' last count, then carries values forward into intervals with no events. DiscretisedLogSimpleSEIRV
' does the same for a single-population log. CalculateBinaryArrays must run after construction
' before the binary grids hold anything.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi

    ''' <summary>
    ''' Used to store discretised simulation results
    ''' </summary>
    Friend Class DiscretisedLogSimpleSEIRV

        ''' <summary>
        ''' One slot per interval: index j covers times from j·timeintvl up to (j + 1)·timeintvl.
        ''' </summary>
        Private nS(), nI(), nE(), nR(), nV(), N() As Integer
        Private Cnt As Integer = 0
        Private INCREMENT As Integer = 1000

        Friend Sub New(ByVal PLog As EventLogSimpleSEIRV, _
                       ByVal timeintvl As Double, _
                       ByVal totaltime As Double, _
                       Optional ByVal ReturnMaxValue As Boolean = True)

            ' Only whole intervals are counted. With totaltime 10 and timeintvl 3, Cnt is 3, so
            ' events from time 9 onward map to j = 3 and are skipped by the j < Cnt test.
            Cnt = CInt(Int(totaltime / timeintvl))
            ReDim nS(Cnt - 1)
            ReDim nE(Cnt - 1)
            ReDim nI(Cnt - 1)
            ReDim nR(Cnt - 1)
            ReDim nV(Cnt - 1)
            ReDim N(Cnt - 1)

            Try
                Dim i, j As Integer
                ' Marks intervals that received at least one event; unmarked ones are filled by
                ' the carry-forward loop below.
                Dim bLogged(Cnt - 1) As Boolean

                ' In max mode a count only replaces the stored value when it is larger than it.
                If ReturnMaxValue = True Then

                    For i = 0 To PLog.TimeSeries.GetUpperBound(0)
                        ' With timeintvl 3, an event at time 4.5 lands in interval 1.
                        j = CInt(Int(PLog.TimeSeries(i) / timeintvl))
                        If j < Cnt Then
                            bLogged(j) = True
                            ' The arrays start at zero, so in max mode the first event of an
                            ' interval sets any positive count.
                            If PLog.NSusceptible(i) > nS(j) Then nS(j) = CInt(PLog.NSusceptible(i))
                            If PLog.NExposed(i) > nE(j) Then nE(j) = CInt(PLog.NExposed(i))
                            If PLog.NInfected(i) > nI(j) Then nI(j) = CInt(PLog.NInfected(i))
                            If PLog.NRecovered(i) > nR(j) Then nR(j) = CInt(PLog.NRecovered(i))
                            If PLog.NVaccinated(i) > nV(j) Then nV(j) = CInt(PLog.NVaccinated(i))

                            If PLog.NTotal(i) > N(j) Then N(j) = CInt(PLog.NTotal(i))
                        End If
                    Next i

                Else

                    For i = 0 To PLog.TimeSeries.GetUpperBound(0)
                        j = CInt(Int(PLog.TimeSeries(i) / timeintvl))
                        If j < Cnt Then
                            bLogged(j) = True
                            ' Later events in the same interval overwrite earlier ones, so each
                            ' interval ends with the last record in log order.
                            nS(j) = PLog.NSusceptible(i)
                            nE(j) = PLog.NExposed(i)
                            nI(j) = PLog.NInfected(i)
                            nR(j) = PLog.NRecovered(i)
                            nV(j) = PLog.NVaccinated(i)

                            N(j) = PLog.NTotal(i)
                        End If
                    Next i
                End If
                ' An interval with no events carries the state of the interval before.
                For j = 1 To Cnt - 1
                    ' The loop starts at 1, so an interval 0 with no events stays at zero. Because
                    ' j ascends, a run of empty intervals all copy the same earlier value.
                    If Not bLogged(j) Then
                        nS(j) = nS(j - 1) : nE(j) = nE(j - 1) : nI(j) = nI(j - 1)
                        nR(j) = nR(j - 1) : nV(j) = nV(j - 1) : N(j) = N(j - 1)
                    End If
                Next j
            Catch ex As Exception
                ' On failure the arrays keep whatever was filled so far, and the object is still
                ' constructed.
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Returns the stored array itself rather than a copy, so writes by a caller change this
        ''' log; the other count properties behave the same way.
        ''' </summary>
        Friend ReadOnly Property NSusceptible() As Array
            Get
                Return nS
            End Get
        End Property

        Friend ReadOnly Property NExposed() As Array
            Get
                Return nE
            End Get
        End Property

        Friend ReadOnly Property NInfected() As Array
            Get
                Return nI
            End Get
        End Property

        Friend ReadOnly Property NRecovered() As Array
            Get
                Return nR
            End Get
        End Property

        Friend ReadOnly Property NVaccinated() As Array
            Get
                Return nV
            End Get
        End Property

        Friend ReadOnly Property NTotal() As Array
            Get
                Return N
            End Get
        End Property

        ''' <summary>
        ''' Number of intervals, equal to the length of every count array.
        ''' </summary>
        Friend ReadOnly Property TimeStepCount() As Integer
            Get
                Return Cnt
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Stores individual state changes for a multisite simulation.
    ''' </summary>
    Friend Class EventLogMultisiteSEIRV

        ''' <summary>
        ''' Site index of each record, parallel by position to the count arrays and to t.
        ''' </summary>
        Private Site() As Integer
        Private NSites As Integer
        Private nS(), nE(), nI(), nR(), nV(), N() As Integer
        Private t() As Double
        ''' <summary>
        ''' Number of records written, which is also the next free slot.
        ''' </summary>
        Private Cnt As Integer = 0
        Private INCREMENT As Integer = 1000
        ''' <summary>
        ''' Per-site counts at time zero, kept as the caller's arrays rather than copies;
        ''' DiscretisedLogMultisiteSEIRV uses them to seed interval 0.
        ''' </summary>
        Private initnS(), initnE(), initnI(), initnR(), initnV(), initN() As Integer

        ''' <param name="Sites">the number of sites in the simulation</param>
        ''' <param name="initialS">the number of susceptibles in each site at time zero</param>
        ''' <param name="initialI">the number of infected in each site at time zero</param>
        ''' <param name="initialE">the number of exposed in each site at time zero</param>
        ''' <param name="initialR">the number of recovered in each site at time zero</param>
        ''' <param name="initialV">the number of vaccinated in each site at time zero</param>
        ''' <param name="initialTotal">the total number of individuals in each site at time zero</param>
        Friend Sub New(ByVal Sites As Integer, _
                       ByVal initialS() As Integer, _
                       ByVal initialE() As Integer, _
                       ByVal initialI() As Integer, _
                       ByVal initialR() As Integer, _
                       ByVal initialV() As Integer, _
                       ByVal initialTotal() As Integer)

            NSites = Sites
            ' ReDim with INCREMENT as the upper bound gives INCREMENT + 1 slots, indices 0 to
            ' 1000.
            ReDim Site(INCREMENT)
            ReDim nS(INCREMENT)
            ReDim nE(INCREMENT)
            ReDim nI(INCREMENT)
            ReDim nR(INCREMENT)
            ReDim nV(INCREMENT)
            ReDim N(INCREMENT)
            ReDim t(INCREMENT)
            initnS = initialS
            initnE = initialE
            initnI = initialI
            initnR = initialR
            initnV = initialV
            initN = initialTotal

        End Sub

        ''' <summary>
        ''' Called after an epidemic event to add the current state of the simulation for a site.
        ''' </summary>
        ''' <param name="SiteIndex">the index of the site which has been changed by the event.</param>
        ''' <param name="simulationtime">the simulation time at which the event occurred.</param>
        ''' <param name="nSusceptible">the number of susceptible individuals at the site.</param>
        ''' <param name="nExposed">the number of exposed individuals at the site.</param>
        ''' <param name="nInfected">the number of infected individuals at the site.</param>
        ''' <param name="nRecovered">the number of recovered individuals at the site.</param>
        ''' <param name="nVaccinated">the number of vaccinated individuals at the site.</param>
        ''' <param name="nTotal">the total number of individuals at the site.</param>
        Friend Sub AddValues(ByVal SiteIndex As Integer, _
                             ByVal simulationtime As Double, _
                             ByVal nSusceptible As Integer, _
                             ByVal nExposed As Integer, _
                             ByVal nInfected As Integer, _
                             ByVal nRecovered As Integer, _
                             ByVal nVaccinated As Integer, _
                             ByVal nTotal As Integer)

            ' Growth happens when the write index reaches nS's last slot, so the write below stays
            ' in bounds. With the initial 1001 slots, the first growth comes at Cnt = 1000 and
            ' raises nS's upper bound to 2000.
            If Cnt = nS.GetUpperBound(0) Then

                ' ReDim Preserve carries the existing entries into the larger array, so records
                ' already written are kept.
                ReDim Preserve Site(Site.GetUpperBound(0) + INCREMENT)
                ReDim Preserve nS(nS.GetUpperBound(0) + INCREMENT)
                ReDim Preserve nE(nS.GetUpperBound(0) + INCREMENT)
                ReDim Preserve nI(nI.GetUpperBound(0) + INCREMENT)
                ReDim Preserve nR(nR.GetUpperBound(0) + INCREMENT)
                ReDim Preserve nV(nV.GetUpperBound(0) + INCREMENT)
                ReDim Preserve N(N.GetUpperBound(0) + INCREMENT)
                ReDim Preserve t(t.GetUpperBound(0) + INCREMENT)

            End If
            ' Records are appended in call order and nothing sorts them, so every getter returns
            ' them in the order AddValues was called.
            Site(Cnt) = SiteIndex
            nS(Cnt) = nSusceptible
            nE(Cnt) = nExposed
            nI(Cnt) = nInfected
            nR(Cnt) = nRecovered
            nV(Cnt) = nVaccinated
            N(Cnt) = nTotal
            t(Cnt) = simulationtime
            Cnt += 1

        End Sub

        Friend ReadOnly Property SiteCount() As Integer
            Get
                Return NSites
            End Get
        End Property

        ''' <summary>
        ''' Returns the array given to the constructor.
        ''' </summary>
        Friend ReadOnly Property InitialS() As Integer()
            Get
                Return initnS
            End Get
        End Property

        Friend ReadOnly Property InitialE() As Integer()
            Get
                Return initnE
            End Get
        End Property

        Friend ReadOnly Property InitialI() As Integer()
            Get
                Return initnI
            End Get
        End Property

        Friend ReadOnly Property InitialR() As Integer()
            Get
                Return initnR
            End Get
        End Property

        Friend ReadOnly Property InitialV() As Integer()
            Get
                Return initnV
            End Get
        End Property

        Friend ReadOnly Property InitialN() As Integer()
            Get
                Return initN
            End Get
        End Property

        ''' <summary>
        ''' Unlike the count properties, this returns the whole backing array, including the unused
        ''' slots past Cnt. Its length can therefore exceed the record count, so loops over it
        ''' should be bounded by the length of TimeSeries.
        ''' </summary>
        Friend ReadOnly Property SiteIndex() As Integer()
            Get
                Return Site
            End Get
        End Property

        Friend ReadOnly Property NSusceptible() As Array
            Get
                ' Copies only the Cnt written records and drops the spare capacity. With no
                ' records it returns Nothing, not an empty array. The following getters follow the
                ' same rule.
                If Cnt > 0 Then
                    Dim results(Cnt - 1) As Integer
                    Dim i As Long
                    For i = 0 To Cnt - 1
                        results(i) = nS(i)
                    Next
                    Return results
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend ReadOnly Property NExposed() As Array
            Get
                If Cnt > 0 Then
                    Dim results(Cnt - 1) As Integer
                    Dim i As Long
                    For i = 0 To Cnt - 1
                        results(i) = nE(i)
                    Next
                    Return results
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend ReadOnly Property NInfected() As Array
            Get
                If Cnt > 0 Then
                    Dim results(Cnt - 1) As Integer
                    Dim i As Long
                    For i = 0 To Cnt - 1
                        results(i) = nI(i)
                    Next
                    Return results
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend ReadOnly Property NRecovered() As Array
            Get
                If Cnt > 0 Then
                    Dim results(Cnt - 1) As Integer
                    Dim i As Long
                    For i = 0 To Cnt - 1
                        results(i) = nR(i)
                    Next
                    Return results
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend ReadOnly Property NVaccinated() As Array
            Get
                If Cnt > 0 Then
                    Dim results(Cnt - 1) As Integer
                    Dim i As Long
                    For i = 0 To Cnt - 1
                        results(i) = nV(i)
                    Next
                    Return results
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend ReadOnly Property NTotal() As Array
            Get
                If Cnt > 0 Then
                    Dim results(Cnt - 1) As Integer
                    Dim i As Long
                    For i = 0 To Cnt - 1
                        results(i) = N(i)
                    Next
                    Return results
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Event times in append order, parallel to the count arrays and SiteIndex.
        ''' </summary>
        Friend ReadOnly Property TimeSeries() As Array
            Get
                If Cnt > 0 Then
                    Dim results(Cnt - 1) As Double
                    Dim i As Long
                    For i = 0 To Cnt - 1
                        results(i) = t(i)
                    Next
                    Return results
                Else
                    Return Nothing
                End If
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Used to store Multisite discretised simulation results.
    ''' </summary>
    ''' <remarks>
    ''' This is the data that should be output to text and analysed/graphed.
    ''' </remarks>
    Friend Class DiscretisedLogMultisiteSEIRV

        ''' <summary>
        ''' Count grids indexed (site, interval).
        ''' </summary>
        Private nS, nI, nE, nR, nV, N As Integer(,)
        ''' <summary>
        ''' Presence/absence grids, filled only by CalculateBinaryArrays and Nothing until then.
        ''' </summary>
        Private nSB, nIB, nEB, nRB, nVB, NB As Integer(,)
        Private Cnt, NSites As Integer
        Private INCREMENT As Integer = 1000

        ''' <summary>
        ''' Creates a new discretised logfile for Multisite simulations.
        ''' </summary>
        ''' <param name="ELog">The raw logfile.</param>
        ''' <param name="timeintvl">The analysis time interval.</param>
        ''' <param name="totaltime">The total duration of the logfile.</param>
        ''' <param name="ReturnMaxValue">Determines whether to return the maximum value in each time interval (default), or the last value in each time interval.</param>
        Friend Sub New(ByVal ELog As EventLogMultisiteSEIRV, ByVal timeintvl As Double, ByVal totaltime As Double, Optional ByVal ReturnMaxValue As Boolean = True)

            ' Same interval rule as the single-population log: events at or after Cnt · timeintvl
            ' are skipped.
            Cnt = CInt(Int(totaltime / timeintvl))
            NSites = ELog.SiteCount

            ReDim nS(NSites - 1, Cnt - 1)
            ReDim nE(NSites - 1, Cnt - 1)
            ReDim nI(NSites - 1, Cnt - 1)
            ReDim nR(NSites - 1, Cnt - 1)
            ReDim nV(NSites - 1, Cnt - 1)
            ReDim N(NSites - 1, Cnt - 1)


            Try
                Dim i, j, k As Integer
                ' Flags, per site and interval, whether any event arrived.
                Dim bLogged(NSites - 1, Cnt - 1) As Boolean

                For i = 0 To NSites - 1
                    nS(i, 0) = ELog.InitialS(i)
                    nE(i, 0) = ELog.InitialE(i)
                    nI(i, 0) = ELog.InitialI(i)
                    N(i, 0) = ELog.InitialN(i)

                Next i

                If ReturnMaxValue = True Then

                    ' The copies are taken once before the loop, because each getter builds a
                    ' fresh array on every call. CType turns the returned Array into a typed
                    ' array.
                    Dim ts() As Double = CType(ELog.TimeSeries, Double())
                    Dim logS() As Integer = CType(ELog.NSusceptible, Integer())
                    Dim logE() As Integer = CType(ELog.NExposed, Integer())
                    Dim logI() As Integer = CType(ELog.NInfected, Integer())
                    Dim logT() As Integer = CType(ELog.NTotal, Integer())
                    Dim SiteIndex() As Integer = ELog.SiteIndex


                    For j = 0 To ts.GetUpperBound(0)
                        ' Each event updates only its own site's cell. SiteIndex values must lie
                        ' in 0 to NSites - 1.
                        k = CInt(Int(ts(j) / timeintvl))
                        If k < Cnt Then
                            i = SiteIndex(j)
                            bLogged(i, k) = True
                            ' Example: a site starting with 10 susceptible whose interval-0 events
                            ' log 9 and then 8 keeps 10 here, while last-value mode would leave 8.
                            If logS(j) > nS(i, k) Then nS(i, k) = logS(j)
                            If logE(j) > nE(i, k) Then nE(i, k) = logE(j)
                            If logI(j) > nI(i, k) Then nI(i, k) = logI(j)
                            If logT(j) > N(i, k) Then N(i, k) = logT(j)
                        End If
                    Next

                Else

                    ' Same one-time copies as in the max branch.
                    Dim ts() As Double = CType(ELog.TimeSeries, Double())
                    Dim logS() As Integer = CType(ELog.NSusceptible, Integer())
                    Dim logE() As Integer = CType(ELog.NExposed, Integer())
                    Dim logI() As Integer = CType(ELog.NInfected, Integer())
                    Dim logT() As Integer = CType(ELog.NTotal, Integer())
                    Dim SiteIndex() As Integer = ELog.SiteIndex


                    For j = 0 To ts.GetUpperBound(0)
                        k = CInt(Int(ts(j) / timeintvl))
                        If k < Cnt Then
                            i = SiteIndex(j)
                            bLogged(i, k) = True
                            ' Overwrites, so the last record for this site and interval wins.
                            nS(i, k) = logS(j)
                            nE(i, k) = logE(j)
                            nI(i, k) = logI(j)
                            N(i, k) = logT(j)
                        End If
                    Next
                End If
                ' A site's interval with no event carries the state of its interval before.
                For i = 0 To NSites - 1
                    ' Runs per site in ascending interval order, so a site with no events after
                    ' interval 0 holds its initial counts throughout.
                    For k = 1 To Cnt - 1
                        If Not bLogged(i, k) Then
                            nS(i, k) = nS(i, k - 1) : nE(i, k) = nE(i, k - 1)
                            nI(i, k) = nI(i, k - 1) : N(i, k) = N(i, k - 1)
                        End If
                    Next k
                Next i

            Catch ex As Exception
                ' On failure the grids keep whatever was filled so far.
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
            End Try
        End Sub

        'Data is stored here in 2 dimensional arrays of (sites, time).

        Friend Sub CalculateBinaryArrays()
            ' Each binary grid has the same shape as its count grid, so this must run after the
            ' constructor has set NSites and Cnt.
            ReDim nSB(NSites - 1, Cnt - 1)
            ReDim nEB(NSites - 1, Cnt - 1)
            ReDim nIB(NSites - 1, Cnt - 1)
            ReDim nRB(NSites - 1, Cnt - 1)
            ReDim nVB(NSites - 1, Cnt - 1)
            ReDim NB(NSites - 1, Cnt - 1)

            Try

                Dim i, j As Integer

                For i = 0 To NSites - 1
                    For j = 0 To Cnt - 1
                        ' Any nonzero count, negative ones included, becomes 1; for example,
                        ' counts 0, 3 and 12 become 0, 1 and 1.
                        If nS(i, j) = 0 Then nSB(i, j) = 0 Else nSB(i, j) = 1
                        If nE(i, j) = 0 Then nEB(i, j) = 0 Else nEB(i, j) = 1
                        If nI(i, j) = 0 Then nIB(i, j) = 0 Else nIB(i, j) = 1
                        If nR(i, j) = 0 Then nRB(i, j) = 0 Else nRB(i, j) = 1
                        If nV(i, j) = 0 Then nVB(i, j) = 0 Else nVB(i, j) = 1
                        If N(i, j) = 0 Then NB(i, j) = 0 Else NB(i, j) = 1
                    Next j
                Next i

            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
            End Try

        End Sub

        ''' <summary>
        ''' Returns the stored grid itself rather than a copy.
        ''' </summary>
        Friend ReadOnly Property NSusceptible() As Integer(,)
            Get
                Return nS
            End Get
        End Property

        Friend ReadOnly Property NExposed() As Integer(,)
            Get
                Return nE
            End Get
        End Property

        Friend ReadOnly Property NInfected() As Integer(,)
            Get
                Return nI
            End Get
        End Property

        Friend ReadOnly Property NRecovered() As Integer(,)
            Get
                Return nR
            End Get
        End Property

        Friend ReadOnly Property NVaccinated() As Integer(,)
            Get
                Return nV
            End Get
        End Property

        Friend ReadOnly Property NTotal() As Integer(,)
            Get
                Return N
            End Get
        End Property

        Friend ReadOnly Property TimeStepCount() As Integer
            Get
                Return Cnt
            End Get
        End Property

        Friend ReadOnly Property SiteCount() As Integer
            Get
                Return NSites
            End Get
        End Property

        ''' <summary>
        ''' Nothing until CalculateBinaryArrays runs; each later run replaces the grid with a new
        ''' one.
        ''' </summary>
        Friend ReadOnly Property BinarySusceptible() As Integer(,)
            Get
                Return nSB
            End Get
        End Property

        Friend ReadOnly Property BinaryExposed() As Integer(,)
            Get
                Return nEB
            End Get
        End Property

        Friend ReadOnly Property BinaryInfected() As Integer(,)
            Get
                Return nIB
            End Get
        End Property

        Friend ReadOnly Property BinaryRecovered() As Integer(,)
            Get
                Return nRB
            End Get
        End Property

        Friend ReadOnly Property BinaryVaccinated() As Integer(,)
            Get
                Return nVB
            End Get
        End Property

        Friend ReadOnly Property BinaryTotal() As Integer(,)
            Get
                Return NB
            End Get
        End Property

    End Class

End Namespace
