Partial Public Class FIR
    Implements _FIR

    ''' <summary>
    ''' The result is the tap count reported by the filter routine or the search, and the
    ''' coefficients are left in fCoeff. The method returns 0 when _Seed is 0 or when neither filter
    ''' type is recognised.
    ''' </summary>
    Public Function APFirFilterGen(MaxTaps As Integer, FType1 As Integer, Fc1 As Double, Q1 As Double, FType2 As Integer, Fc2 As Double, Q2 As Double, _
                                   WType As Integer, Fs As Integer) As Integer Implements _FIR.APFirFilterGen
        Dim State As New EqSearchState()
        ' MaxTaps is kept in State.FftLength and is the upper limit on the tap count in every
        ' branch below.
        State.FftLength = MaxTaps

        ' When _Seed is 0, the method returns before any work and fCoeff is left as it was.
        If _Seed = 0 Then
            Return 0
        End If

        Dim iirCoefs As Utils.IirCoefs
        Dim gTaps As Integer = 0
        ' The phase grid is 8192 points. Each phase call asks for 8192 \ 2 + 1 = 4097 bins, from
        ' DC to half the grid.
        State.[Variant] = 8192

        Dim Ripple10 As Short() = Nothing
        Dim Offset2 As Short() = Nothing
        Dim Ripple25 As Short() = Nothing
        Dim Offset1 As Short() = Nothing
        Dim GRipple10 As Short() = Nothing
        Dim GOffset2 As Short() = Nothing
        Dim GRipple25 As Short() = Nothing
        Dim GOffset1 As Short() = Nothing
        Dim OffsetTaps, OffsetTaps30 As Integer
        Dim OffsetTapsEx, OffsetTableEx As Short()
        Dim PhaseResponse As Double()
        Dim ii As Integer
        Dim TapErrorEstimage As Double
        Dim TempError1 As Double = 0
        Dim MinError1 As Double
        Dim MinError1TapIndex As Integer
        Dim Search1 As EqSearchState.ParallelSearchFirst
        Dim TapErrorEstimage21 As Double
        Dim TapErrorEstimage1 As Double = 0
        Dim MinError3 As Double
        Dim MinError3TapIndex As Integer
        Dim Search2 As EqSearchState.ParallelSearchSecond
        Dim TapErrorEstimage01, TapErrorEstimage02 As Double
        Dim TapsTry As Integer
        Dim Search3 As EqSearchState.ParallelSearchBoth
        Dim MinError13 As Double
        Dim MinError13TapIndex As Integer

        ' TargetPhase starts at all zeros, so band 1 adds onto zero and band 2 adds onto band 1.
        ' Only indices 0 to State.[Variant] \ 2 (4096) are written; the upper half stays 0.
        ReDim State.TargetPhase(State.[Variant] - 1)
        Dim GSingleBandOnly As Boolean = False
        Dim GAPFilterOnly As Boolean = False

        Select Case FType1
            Case 2
                Ripple10 = APFIR_Tables.APFIR_TapsTableBW2Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableBW2Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableBW2Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableBW2Ripple010Fs48

                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 0.707, Fs)
                ' Each returned array must hold at least State.[Variant] \ 2 + 1 entries, because
                ' the loop reads indices 0 to 4096.
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 3
                Ripple10 = APFIR_Tables.APFIR_TapsTableLR2Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableLR2Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableLR2Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableLR2Ripple010Fs48

                iirCoefs = Utils.ComputeHpLp(0, 1, Fc1, 0, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    ' The first-order section is added twice, so its phase counts double.
                    State.TargetPhase(ii) = State.TargetPhase(ii) + 2 * PhaseResponse(ii)
                Next
                ' A bin that is exactly 0 next to a bin beyond ±π/2 (1.5707963267948966) is set to
                ' ±π with its neighbour's sign. This keeps the summed phase from dropping to 0 in
                ' the middle of a run near ±π. Bin 0 has no left neighbour, so it is checked
                ' against bin 1.
                If State.TargetPhase(0) = 0 AndAlso Math.Abs(State.TargetPhase(1)) > 1.5707963267948966 Then
                    State.TargetPhase(0) = Math.Sign(State.TargetPhase(1)) * Pi
                End If
                For ii = 1 To State.[Variant] \ 2
                    ' This pass runs forward over bins that may already have been replaced, so a
                    ' whole run of zeros after a bin beyond π/2 becomes ±π.
                    If State.TargetPhase(ii) = 0 AndAlso Math.Abs(State.TargetPhase(ii - 1)) > 1.5707963267948966 Then
                        State.TargetPhase(ii) = Math.Sign(State.TargetPhase(ii - 1)) * Pi
                    End If
                Next

            Case 4
                Ripple10 = APFIR_Tables.APFIR_TapsTableBS2Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableBS2Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableBS2Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableBS2Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 0.48, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 6
                Ripple10 = APFIR_Tables.APFIR_TapsTableBW4Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableBW4Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableBW4Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableBW4Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 1.3, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 7
                Ripple10 = APFIR_Tables.APFIR_TapsTableLR4Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableLR4Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableLR4Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableLR4Ripple010Fs48

                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.707, Fs)
                ' This case adds one section and passes 2, not 1, as the second argument of
                ' ComputeHpLpPhase.
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 2, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 8
                Ripple10 = APFIR_Tables.APFIR_TapsTableBS4Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableBS4Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableBS4Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableBS4Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.806, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 9
                Ripple10 = APFIR_Tables.APFIR_TapsTableBW6Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableBW6Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableBW6Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableBW6Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 0.518, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 0.7, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 1.932, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 10
                Ripple10 = APFIR_Tables.APFIR_TapsTableLR6Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableLR6Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableLR6Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableLR6Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 0.707, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 1.3, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 11
                Ripple10 = APFIR_Tables.APFIR_TapsTableBW8Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableBW8Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableBW8Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableBW8Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.51, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.6, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.9, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 2.563, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 12
                Ripple10 = APFIR_Tables.APFIR_TapsTableLR8Ripple002Fs48
                Offset2 = APFIR_Tables.APFIR_OffsetTableLR8Ripple002Fs48
                Ripple25 = APFIR_Tables.APFIR_TapsTableLR8Ripple010Fs48
                Offset1 = APFIR_Tables.APFIR_OffsetTableLR8Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                ' The same section is computed and added twice, so its phase counts double. The
                ' 1.3 sections below are added twice in the same way.
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 1.3, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 1.3, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 15
                ' Q1 is compared for exact equality with these literals. Any other value,
                ' including one that differs only by rounding, falls to the last table set.
                If Q1 = 1.0 Then
                    Ripple10 = APFIR_Tables.APFIR_TapsTableNXF75Ripple002Fs48
                    Offset2 = APFIR_Tables.APFIR_OffsetTableNXF75Ripple002Fs48
                    Ripple25 = APFIR_Tables.APFIR_TapsTableNXF75Ripple010Fs48
                    Offset1 = APFIR_Tables.APFIR_OffsetTableNXF75Ripple010Fs48
                ElseIf Q1 = 1.15 Then
                    Ripple10 = APFIR_Tables.APFIR_TapsTableNXF70Ripple002Fs48
                    Offset2 = APFIR_Tables.APFIR_OffsetTableNXF70Ripple002Fs48
                    Ripple25 = APFIR_Tables.APFIR_TapsTableNXF70Ripple010Fs48
                    Offset1 = APFIR_Tables.APFIR_OffsetTableNXF70Ripple010Fs48
                ElseIf Q1 = 1.19 Then
                    Ripple10 = APFIR_Tables.APFIR_TapsTableNXF65Ripple002Fs48
                    Offset2 = APFIR_Tables.APFIR_OffsetTableNXF65Ripple002Fs48
                    Ripple25 = APFIR_Tables.APFIR_TapsTableNXF65Ripple010Fs48
                    Offset1 = APFIR_Tables.APFIR_OffsetTableNXF65Ripple010Fs48
                ElseIf Q1 = 1.23 Then
                    Ripple10 = APFIR_Tables.APFIR_TapsTableNXF60Ripple002Fs48
                    Offset2 = APFIR_Tables.APFIR_OffsetTableNXF60Ripple002Fs48
                    Ripple25 = APFIR_Tables.APFIR_TapsTableNXF60Ripple010Fs48
                    Offset1 = APFIR_Tables.APFIR_OffsetTableNXF60Ripple010Fs48
                ElseIf Q1 = 1.3 Then
                    Ripple10 = APFIR_Tables.APFIR_TapsTableNXF55Ripple002Fs48
                    Offset2 = APFIR_Tables.APFIR_OffsetTableNXF55Ripple002Fs48
                    Ripple25 = APFIR_Tables.APFIR_TapsTableNXF55Ripple010Fs48
                    Offset1 = APFIR_Tables.APFIR_OffsetTableNXF55Ripple010Fs48
                ElseIf Q1 = 1.39 Then
                    Ripple10 = APFIR_Tables.APFIR_TapsTableNXF50Ripple002Fs48
                    Offset2 = APFIR_Tables.APFIR_OffsetTableNXF50Ripple002Fs48
                    Ripple25 = APFIR_Tables.APFIR_TapsTableNXF50Ripple010Fs48
                    Offset1 = APFIR_Tables.APFIR_OffsetTableNXF50Ripple010Fs48
                ElseIf Q1 = 1.5 Then
                    Ripple10 = APFIR_Tables.APFIR_TapsTableNXF45Ripple002Fs48
                    Offset2 = APFIR_Tables.APFIR_OffsetTableNXF45Ripple002Fs48
                    Ripple25 = APFIR_Tables.APFIR_TapsTableNXF45Ripple010Fs48
                    Offset1 = APFIR_Tables.APFIR_OffsetTableNXF45Ripple010Fs48
                Else
                    Ripple10 = APFIR_Tables.APFIR_TapsTableNXF40Ripple002Fs48
                    Offset2 = APFIR_Tables.APFIR_OffsetTableNXF40Ripple002Fs48
                    Ripple25 = APFIR_Tables.APFIR_TapsTableNXF40Ripple010Fs48
                    Offset1 = APFIR_Tables.APFIR_OffsetTableNXF40Ripple010Fs48
                End If

                ' The phase for this type comes straight from Fc1 and Q1 rather than from summed
                ' second-order sections.
                PhaseResponse = Utils.ComputeNXFPhase(Fc1, Q1, State.[Variant] \ 2 + 1, State.[Variant], Fs)
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            ' An unrecognised FType1 adds no phase and leaves band 1's tables as Nothing. The
            ' branches below then must not read them.
            Case Else
                GSingleBandOnly = True

        End Select
        ' Band 2's phase is added on top of band 1's in the same TargetPhase array.
        Select Case FType2
            Case 2
                GRipple10 = APFIR_Tables.APFIR_TapsTableBW2Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableBW2Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableBW2Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableBW2Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.707, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 3
                GRipple10 = APFIR_Tables.APFIR_TapsTableLR2Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableLR2Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableLR2Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableLR2Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 1, Fc2, 0, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + 2 * PhaseResponse(ii)
                Next
                ' The same zero fix-up runs here over the combined phase of both bands, because
                ' band 1 has already been added into TargetPhase.
                If State.TargetPhase(0) = 0 AndAlso Math.Abs(State.TargetPhase(1)) > 1.5707963267948966 Then
                    State.TargetPhase(0) = Math.Sign(State.TargetPhase(1)) * Pi
                End If

                For ii = 1 To State.[Variant] \ 2
                    If State.TargetPhase(ii) = 0 AndAlso Math.Abs(State.TargetPhase(ii - 1)) > 1.5707963267948966 Then
                        State.TargetPhase(ii) = Math.Sign(State.TargetPhase(ii - 1)) * Pi
                    End If
                Next

            Case 4
                GRipple10 = APFIR_Tables.APFIR_TapsTableBS2Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableBS2Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableBS2Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableBS2Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.48, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 6
                GRipple10 = APFIR_Tables.APFIR_TapsTableBW4Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableBW4Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableBW4Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableBW4Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 1.3, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 7
                GRipple10 = APFIR_Tables.APFIR_TapsTableLR4Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableLR4Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableLR4Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableLR4Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.707, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 2, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 8
                GRipple10 = APFIR_Tables.APFIR_TapsTableBS4Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableBS4Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableBS4Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableBS4Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.806, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 9
                GRipple10 = APFIR_Tables.APFIR_TapsTableBW6Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableBW6Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableBW6Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableBW6Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.518, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.7, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 1.932, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 10
                GRipple10 = APFIR_Tables.APFIR_TapsTableLR6Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableLR6Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableLR6Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableLR6Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.707, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 1.3, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 11
                GRipple10 = APFIR_Tables.APFIR_TapsTableBW8Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableBW8Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableBW8Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableBW8Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.51, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.6, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.9, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 2.563, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 12
                GRipple10 = APFIR_Tables.APFIR_TapsTableLR8Ripple002Fs48
                GOffset2 = APFIR_Tables.APFIR_OffsetTableLR8Ripple002Fs48
                GRipple25 = APFIR_Tables.APFIR_TapsTableLR8Ripple010Fs48
                GOffset1 = APFIR_Tables.APFIR_OffsetTableLR8Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 1.3, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 1.3, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case 15
                ' The same exact matching on Q2 as for band 1.
                If Q2 = 1.0 Then
                    GRipple10 = APFIR_Tables.APFIR_TapsTableNXF75Ripple002Fs48
                    GOffset2 = APFIR_Tables.APFIR_OffsetTableNXF75Ripple002Fs48
                    GRipple25 = APFIR_Tables.APFIR_TapsTableNXF75Ripple010Fs48
                    GOffset1 = APFIR_Tables.APFIR_OffsetTableNXF75Ripple010Fs48
                ElseIf Q2 = 1.15 Then
                    GRipple10 = APFIR_Tables.APFIR_TapsTableNXF70Ripple002Fs48
                    GOffset2 = APFIR_Tables.APFIR_OffsetTableNXF70Ripple002Fs48
                    GRipple25 = APFIR_Tables.APFIR_TapsTableNXF70Ripple010Fs48
                    GOffset1 = APFIR_Tables.APFIR_OffsetTableNXF70Ripple010Fs48
                ElseIf Q2 = 1.19 Then
                    GRipple10 = APFIR_Tables.APFIR_TapsTableNXF65Ripple002Fs48
                    GOffset2 = APFIR_Tables.APFIR_OffsetTableNXF65Ripple002Fs48
                    GRipple25 = APFIR_Tables.APFIR_TapsTableNXF65Ripple010Fs48
                    GOffset1 = APFIR_Tables.APFIR_OffsetTableNXF65Ripple010Fs48
                ElseIf Q2 = 1.23 Then
                    GRipple10 = APFIR_Tables.APFIR_TapsTableNXF60Ripple002Fs48
                    GOffset2 = APFIR_Tables.APFIR_OffsetTableNXF60Ripple002Fs48
                    GRipple25 = APFIR_Tables.APFIR_TapsTableNXF60Ripple010Fs48
                    GOffset1 = APFIR_Tables.APFIR_OffsetTableNXF60Ripple010Fs48
                ElseIf Q2 = 1.3 Then
                    GRipple10 = APFIR_Tables.APFIR_TapsTableNXF55Ripple002Fs48
                    GOffset2 = APFIR_Tables.APFIR_OffsetTableNXF55Ripple002Fs48
                    GRipple25 = APFIR_Tables.APFIR_TapsTableNXF55Ripple010Fs48
                    GOffset1 = APFIR_Tables.APFIR_OffsetTableNXF55Ripple010Fs48
                ElseIf Q2 = 1.39 Then
                    GRipple10 = APFIR_Tables.APFIR_TapsTableNXF50Ripple002Fs48
                    GOffset2 = APFIR_Tables.APFIR_OffsetTableNXF50Ripple002Fs48
                    GRipple25 = APFIR_Tables.APFIR_TapsTableNXF50Ripple010Fs48
                    GOffset1 = APFIR_Tables.APFIR_OffsetTableNXF50Ripple010Fs48
                ElseIf Q2 = 1.5 Then
                    GRipple10 = APFIR_Tables.APFIR_TapsTableNXF45Ripple002Fs48
                    GOffset2 = APFIR_Tables.APFIR_OffsetTableNXF45Ripple002Fs48
                    GRipple25 = APFIR_Tables.APFIR_TapsTableNXF45Ripple010Fs48
                    GOffset1 = APFIR_Tables.APFIR_OffsetTableNXF45Ripple010Fs48
                Else
                    GRipple10 = APFIR_Tables.APFIR_TapsTableNXF40Ripple002Fs48
                    GOffset2 = APFIR_Tables.APFIR_OffsetTableNXF40Ripple002Fs48
                    GRipple25 = APFIR_Tables.APFIR_TapsTableNXF40Ripple010Fs48
                    GOffset1 = APFIR_Tables.APFIR_OffsetTableNXF40Ripple010Fs48
                End If

                PhaseResponse = Utils.ComputeNXFPhase(Fc2, Q2, State.[Variant] \ 2 + 1, State.[Variant], Fs)
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            ' An unrecognised FType2 adds no phase and leaves band 2's tables as Nothing.
            Case Else
                GAPFilterOnly = True

        End Select

        ' When neither type is recognised, fCoeff becomes a one-tap unit impulse, but the return
        ' value is 0, not 1.
        If GSingleBandOnly And GAPFilterOnly Then
            ReDim fCoeff(0)
            fCoeff(0) = 1
            Return 0
        End If

        ' Entry ii holds the phase drop from bin ii - 1 to bin ii, and entry 0 stays 0. It must be
        ' filled after both bands have been summed and before any search, because the searches
        ' only get it through State.
        ReDim State.TargetMagnitude(State.[Variant] \ 2)
        For ii = 1 To State.[Variant] \ 2
            State.TargetMagnitude(ii) = State.TargetPhase(ii - 1) - State.TargetPhase(ii)
        Next

        ' Not binds tighter than And, so this reads as (Not GSingleBandOnly) And GAPFilterOnly,
        ' which means only band 1 is active.
        If Not GSingleBandOnly And GAPFilterOnly Then
            OffsetTapsEx = Ripple10
            OffsetTableEx = Offset2
            ' WType 0 uses the Ripple10 and Offset2 pair; any other value uses Ripple25 and
            ' Offset1.
            If WType <> 0 Then
                OffsetTapsEx = Ripple25
                OffsetTableEx = Offset1
            End If
            ' Entry k of a table serves Fc1 = k + 1, and CInt rounds to the nearest integer. For
            ' example, Fc1 = 1000.4 reads entry 999. Frequencies that round past the table end use
            ' its last entry. Fc1 below 0.5 gives a negative index.
            If CInt(Fc1 - 1) >= OffsetTapsEx.Length Then
                OffsetTaps30 = OffsetTapsEx(OffsetTapsEx.Length - 1)
                OffsetTaps = OffsetTableEx(OffsetTableEx.Length - 1)
            Else
                OffsetTaps30 = OffsetTapsEx(CInt(Fc1 - 1))
                OffsetTaps = OffsetTableEx(CInt(Fc1 - 1))
            End If

            ' When the tabulated tap count fits within MaxTaps, it is used as is, with no error
            ' check. Otherwise the filter is clipped to MaxTaps and its error decides whether the
            ' parallel search runs.
            If OffsetTaps30 <= State.FftLength Then
                ReDim fCoeff(OffsetTaps30 - 1)
                gTaps = mMath.ComputeFilter(State.TargetPhase, OffsetTaps, OffsetTaps30, fCoeff, State.[Variant])
            Else
                ReDim fCoeff(State.FftLength - 1)
                TapErrorEstimage = 0.1
                ' TempError1 is read back after the call as the error reached with State.FftLength
                ' taps.
                gTaps = mMath.ComputeBestFilter(State.TargetPhase, State.FftLength, fCoeff, TempError1, State.[Variant])
                If TempError1 > TapErrorEstimage Then
                    Search1 = New EqSearchState.ParallelSearchFirst()
                    Search1.Owner = State
                    ' Every result array has one slot per Parallel.For index 0 to 29. These sizes
                    ' and the loop count of 30 must change together.
                    ReDim Search1.ResultCodes(29)
                    ReDim Search1.IterationCounts(29)
                    MinError1TapIndex = 0
                    ReDim Search1.ErrorValues(29)
                    MinError1 = 1.0E+20
                    ReDim Search1.Results(29)
                    ' Parallel.For returns only after all 30 iterations have finished, so the
                    ' arrays can be read straight afterwards. An exception in any iteration comes
                    ' out of this call.
                    Parallel.For(0, 30, New Action(Of Integer)(AddressOf Search1.ComputeSweepFilter))
                    ' Slot 29 is always the starting choice, even if its error is above the limit;
                    ' the loop then walks down from slot 28 to 0. A slot with the same
                    ' IterationCounts replaces the current choice only if its error is strictly
                    ' lower, so on equal error the higher slot stays. A slot with a smaller
                    ' IterationCounts replaces it whenever its error is below 2 * 0.1 = 0.2, even
                    ' if that error is higher than the current one. Slots with a larger count are
                    ' never taken. Example: slot 29 has count 40 and error 0.3; slot 28 has count
                    ' 36 and error 0.15, so it is taken; slot 27 has count 36 and error 0.12, so
                    ' it replaces slot 28; slot 26 has count 32 and error 0.25, so it is skipped.
                    ' The result is count 36 with error 0.12.
                    MinError1TapIndex = Search1.IterationCounts(29)
                    MinError1 = Search1.ErrorValues(29)
                    gTaps = Search1.ResultCodes(29)
                    ' From here on, fCoeff is the array held by the chosen slot. Its length comes
                    ' from the search, not from the earlier ReDim.
                    fCoeff = Search1.Results(29)
                    For ii = 28 To 0 Step -1
                        If Search1.IterationCounts(ii) = MinError1TapIndex Then
                            If Search1.ErrorValues(ii) < MinError1 Then
                                MinError1 = Search1.ErrorValues(ii)
                                gTaps = Search1.ResultCodes(ii)
                                fCoeff = Search1.Results(ii)
                            End If
                        Else
                            If Search1.IterationCounts(ii) < MinError1TapIndex Then
                                If Search1.ErrorValues(ii) < (2 * TapErrorEstimage) Then
                                    MinError1TapIndex = Search1.IterationCounts(ii)
                                    MinError1 = Search1.ErrorValues(ii)
                                    gTaps = Search1.ResultCodes(ii)
                                    fCoeff = Search1.Results(ii)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        ElseIf GSingleBandOnly And Not GAPFilterOnly Then
            OffsetTapsEx = GRipple10
            OffsetTableEx = GOffset2
            If WType <> 0 Then
                OffsetTapsEx = GRipple25
                OffsetTableEx = GOffset1
            End If
            ' The same table lookup as band 1, but keyed on Fc2 and band 2's tables.
            If CInt(Fc2 - 1) >= OffsetTapsEx.Length Then
                OffsetTaps30 = OffsetTapsEx(OffsetTapsEx.Length - 1)
                OffsetTaps = OffsetTableEx(OffsetTableEx.Length - 1)
            Else
                OffsetTaps30 = OffsetTapsEx(CInt(Fc2 - 1))
                OffsetTaps = OffsetTableEx(CInt(Fc2 - 1))
            End If

            If OffsetTaps30 <= State.FftLength Then
                ReDim fCoeff(OffsetTaps30 - 1)
                gTaps = mMath.ComputeFilter(State.TargetPhase, OffsetTaps, OffsetTaps30, fCoeff, State.[Variant])
            Else
                ReDim fCoeff(State.FftLength - 1)
                TapErrorEstimage21 = 0.1
                ' TapErrorEstimage1 plays the role TempError1 plays for band 1. The limit is again
                ' 0.1, and the acceptance limit below is 0.2.
                gTaps = mMath.ComputeBestFilter(State.TargetPhase, State.FftLength, fCoeff, TapErrorEstimage1, State.[Variant])
                If TapErrorEstimage1 > TapErrorEstimage21 Then
                    Search2 = New EqSearchState.ParallelSearchSecond()
                    Search2.Owner = State
                    ReDim Search2.ResultCodes(29)
                    ReDim Search2.IterationCounts(29)
                    MinError3TapIndex = 0
                    ReDim Search2.ErrorValues(29)
                    MinError3 = 1.0E+20
                    ReDim Search2.Results(29)
                    Parallel.For(0, 30, New Action(Of Integer)(AddressOf Search2.ComputeCopyFilter))
                    ' The selection rule is the same as for band 1: prefer fewer IterationCounts
                    ' when the error is under 0.2, otherwise take the lowest error at an equal
                    ' count.
                    MinError3TapIndex = Search2.IterationCounts(29)
                    MinError3 = Search2.ErrorValues(29)
                    gTaps = Search2.ResultCodes(29)
                    fCoeff = Search2.Results(29)
                    For ii = 28 To 0 Step -1
                        If Search2.IterationCounts(ii) = MinError3TapIndex Then
                            If Search2.ErrorValues(ii) < MinError3 Then
                                MinError3 = Search2.ErrorValues(ii)
                                gTaps = Search2.ResultCodes(ii)
                                fCoeff = Search2.Results(ii)
                            End If
                        Else
                            If Search2.IterationCounts(ii) < MinError3TapIndex Then
                                If Search2.ErrorValues(ii) < (2 * TapErrorEstimage21) Then
                                    MinError3TapIndex = Search2.IterationCounts(ii)
                                    MinError3 = Search2.ErrorValues(ii)
                                    gTaps = Search2.ResultCodes(ii)
                                    fCoeff = Search2.Results(ii)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Else
            ' When both bands are set, the starting tap count always comes from band 1's Ripple25
            ' table at Fc1, whatever WType is. If that count already exceeds State.FftLength,
            ' neither loop runs and only the parallel pass can set fCoeff and gTaps.
            If CInt(Fc1 - 1) >= Ripple25.Length Then
                OffsetTaps30 = Ripple25(Ripple25.Length - 1)
            Else
                OffsetTaps30 = Ripple25(CInt(Fc1 - 1))
            End If
            TapErrorEstimage01 = 0.1
            TapErrorEstimage02 = 1.0E+20
            ' With WType = 0, the tap count grows by one from the table value until the error is
            ' at most 0.04. If no count up to State.FftLength meets it, OffsetTaps30 keeps the
            ' table value and TapErrorEstimage02 keeps the error of the last count tried.
            If WType = 0 Then
                TapErrorEstimage01 = 0.04
                TapsTry = OffsetTaps30
                ' The tap count goes up to State.FftLength inclusive.
                Do Until (TapsTry > State.FftLength)
                    ReDim fCoeff(TapsTry - 1)
                    gTaps = mMath.ComputeBestFilter(State.TargetPhase, TapsTry, fCoeff, TapErrorEstimage02, State.[Variant])
                    If (TapErrorEstimage02 > TapErrorEstimage01) Then
                        TapsTry = TapsTry + 1
                    Else
                        ' OffsetTaps30 records the count that met the 0.04 limit, so the checks
                        ' below see that count.
                        OffsetTaps30 = TapsTry
                        Exit Do
                    End If
                Loop
            End If
            ' If WType <> 0, TapErrorEstimage02 still holds 1.0E+20, so this pass always runs. If
            ' WType = 0, it runs only when the 0.04 search failed, and it starts again from the
            ' table count with the looser 0.1 limit.
            If (TapErrorEstimage02 > TapErrorEstimage01) Then
                TapErrorEstimage01 = 0.1
                ' This loop also stops once the count passes State.FftLength. The error from the
                ' last count tried is then left in TapErrorEstimage02.
                Do While OffsetTaps30 <= State.FftLength
                    ReDim fCoeff(OffsetTaps30 - 1)
                    gTaps = mMath.ComputeBestFilter(State.TargetPhase, OffsetTaps30, fCoeff, TapErrorEstimage02, State.[Variant])
                    If (TapErrorEstimage02 > TapErrorEstimage01) Then
                        OffsetTaps30 += 1
                    Else
                        Exit Do
                    End If
                Loop
            End If
            ' This pass runs only after the relaxed pass above, so TapErrorEstimage01 is always
            ' 0.1 here and the acceptance limit below is 0.2.
            If (TapErrorEstimage02 > TapErrorEstimage01) Then
                Search3 = New EqSearchState.ParallelSearchBoth()
                Search3.Owner = State
                ReDim Search3.ResultCodes(29)
                ReDim Search3.IterationCounts(29)
                MinError13TapIndex = 0
                ReDim Search3.ErrorValues(29)
                MinError13 = 1.0E+20
                ReDim Search3.Results(29)
                Parallel.For(0, 30, New Action(Of Integer)(AddressOf Search3.ComputePassFilter))
                ' The selection rule is the same as in the single-band branches.
                MinError13TapIndex = Search3.IterationCounts(29)
                MinError13 = Search3.ErrorValues(29)
                gTaps = Search3.ResultCodes(29)
                fCoeff = Search3.Results(29)
                For ii = 28 To 0 Step -1
                    If Search3.IterationCounts(ii) = MinError13TapIndex Then
                        If Search3.ErrorValues(ii) < MinError13 Then
                            MinError13 = Search3.ErrorValues(ii)
                            gTaps = Search3.ResultCodes(ii)
                            fCoeff = Search3.Results(ii)
                        End If
                    Else
                        If Search3.IterationCounts(ii) < MinError13TapIndex Then
                            If Search3.ErrorValues(ii) < (2 * TapErrorEstimage01) Then
                                MinError13TapIndex = Search3.IterationCounts(ii)
                                MinError13 = Search3.ErrorValues(ii)
                                gTaps = Search3.ResultCodes(ii)
                                fCoeff = Search3.Results(ii)
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' gTaps is still 0 only if no filter routine ran, for example when the table count exceeds
        ' MaxTaps and the search below was skipped.
        Return gTaps

    End Function

End Class
