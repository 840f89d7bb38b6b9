' Generates the fCoeff taps of an FIR filter whose target phase is the sum of the phase responses
' of up to two bands, and returns the tap count reported by whichever call produced those taps.
' Each band type picks a pair of taps and offset lookup tables and adds its phase to
' State.TargetPhase over bins 0 to 4096, with the phase computed by Utils from Fc, Q and Fs. With
' one band, a table entry chosen by the rounded cutoff gives the tap count. ComputeFilter runs
' when that count fits MaxTaps; otherwise ComputeBestFilter runs at MaxTaps, followed by a 30-slot
' EqSearchState.ParallelSearch if the error stays above 0.1. With two bands, the tap count grows
' from band 1's table value until ComputeBestFilter meets an error limit, and the same parallel
' search is the last resort. With no band, fCoeff becomes a single tap of 1.
Partial Public Class FIR
    Implements _FIR

    ''' <summary>
    ''' Returns 0 when _Seed is 0 or when neither type matches a band case; otherwise it returns the
    ''' tap count from the last mMath call or search slot that set fCoeff. FType1 and FType2 choose
    ''' each band's case, Fc and Q feed the phase and the table choice, WType picks the table set
    ''' and the two-band error limits, and Fs reaches only the phase calls.
    ''' </summary>
    Public Function APFirFilterGen(MaxTaps As Integer, FType1 As Integer, Fc1 As Double, Q1 As Double, FType2 As Integer, Fc2 As Double, Q2 As Double, _
                                   WType As Integer, Fs As Integer) As Integer Implements _FIR.APFirFilterGen
        ' A fresh EqSearchState is built on every call, so no target phase or limits carry over
        ' from a previous call. The same object is later given to every ParallelSearch as its
        ' Owner.
        Dim State As New EqSearchState()
        ' MaxTaps is kept in State.MaxTaps and is the upper limit on the tap count in every
        ' branch below.
        State.MaxTaps = MaxTaps

        ' The method returns here before TargetPhase is built or fCoeff is resized, so fCoeff
        ' keeps whatever an earlier call left in it.
        If _Seed = 0 Then
            Return 0
        End If

        Dim iirCoefs As Utils.IirCoefs
        Dim gTaps As Integer = 0
        ' Variant fixes the size of TargetPhase at 8192. The phase calls receive Variant \ 2 + 1 =
        ' 4097 as the number of bins to fill and Variant as the full size, so only bins 0 to 4096
        ' are summed and the upper half stays 0.
        State.[Variant] = 8192

        ' A band whose type falls to Case Else leaves its four tables as Nothing. The branches
        ' after the band selection read tables only for bands that were set.
        Dim Band1TapsRipple002 As Short() = Nothing
        Dim Band1OffsetsRipple002 As Short() = Nothing
        Dim Band1TapsRipple010 As Short() = Nothing
        Dim Band1OffsetsRipple010 As Short() = Nothing
        Dim Band2TapsRipple002 As Short() = Nothing
        Dim Band2OffsetsRipple002 As Short() = Nothing
        Dim Band2TapsRipple010 As Short() = Nothing
        Dim Band2OffsetsRipple010 As Short() = Nothing
        Dim PeakOffset, TableTaps As Integer
        Dim TapsTable, OffsetTable As Short()
        Dim PhaseResponse As Double()
        Dim ii As Integer
        Dim ErrorLimit1 As Double
        Dim Error1 As Double = 0
        Dim MinError1 As Double
        Dim MinError1Latency As Integer
        Dim Search1 As EqSearchState.ParallelSearch
        Dim ErrorLimit2 As Double
        Dim Error2 As Double = 0
        Dim MinError2 As Double
        Dim MinError2Latency As Integer
        Dim Search2 As EqSearchState.ParallelSearch
        Dim ErrorLimit12, Error12 As Double
        Dim TapsTry As Integer
        Dim Search3 As EqSearchState.ParallelSearch
        Dim MinError12 As Double
        Dim MinError12Latency As Integer

        ' ReDim gives an all-zero array, which is why every band case can add into TargetPhase.
        ' Band 2 adds on top of what band 1 left, and the resulting sum is the phase that the FIR
        ' is fitted to.
        ReDim State.TargetPhase(State.[Variant] - 1)
        Dim NoBand1 As Boolean = False
        Dim NoBand2 As Boolean = False

        ' Each case picks four tables and adds the phase of one or more sections at Fc1. The table
        ' choice never depends on Fs; only the phase calls receive it, so the same table entry is
        ' used at any sample rate.
        Select Case FType1
            Case HpLpFilterType.HPLP_BW_2
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableBW2Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBW2Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableBW2Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBW2Ripple010Fs48

                ' A single section is used here, and the first ComputeHpLp argument is 0. Band 2's
                ' HPLP_BW_2 case passes 1 in that position, with the other arguments unchanged.
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 0.707, Fs)
                ' The call receives the bin count of 4097 and the full size of 8192, and its
                ' result is read at indices 0 to 4096 by the loop below.
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                ' The loop adds rather than assigns, so it must cover exactly the bins the phase
                ' call filled; a longer loop would read past PhaseResponse.
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case HpLpFilterType.HPLP_LR_2
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableLR2Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableLR2Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableLR2Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableLR2Ripple010Fs48

                ' One section is computed with the arguments 1 and Q 0, and its phase is counted
                ' twice in the loop below instead of building a second section.
                iirCoefs = Utils.ComputeHpLp(0, 1, Fc1, 0, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + 2 * PhaseResponse(ii)
                Next
                ' Bin 0 is patched first because the scan below starts at bin 1. If bin 0 is
                ' exactly 0 and bin 1's magnitude exceeds pi/2, bin 0 takes pi with bin 1's sign.
                ' For example, bin 1 = -2.0 sets bin 0 to -pi.
                If State.TargetPhase(0) = 0 AndAlso Math.Abs(State.TargetPhase(1)) > 1.5707963267948966 Then
                    State.TargetPhase(0) = Math.Sign(State.TargetPhase(1)) * Pi
                End If
                ' Any bin that is exactly 0 next to a lower bin whose magnitude exceeds pi/2
                ' becomes pi with that neighbour's sign. The scan runs upward, so a patched bin
                ' becomes the neighbour of the next bin, and a run of zeros all take the same
                ' value. Example: bins 10 to 12 holding -2.5, 0, 0 become -2.5, -pi, -pi.
                For ii = 1 To State.[Variant] \ 2
                    If State.TargetPhase(ii) = 0 AndAlso Math.Abs(State.TargetPhase(ii - 1)) > 1.5707963267948966 Then
                        State.TargetPhase(ii) = Math.Sign(State.TargetPhase(ii - 1)) * Pi
                    End If
                Next

            Case HpLpFilterType.HPLP_BS_2
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableBS2Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBS2Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableBS2Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBS2Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(0, 2, Fc1, 0.48, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case HpLpFilterType.HPLP_BW_4
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableBW4Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBW4Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableBW4Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBW4Ripple010Fs48
                ' Two sections at the same Fc1, with Q 0.54 and then 1.3, are added one after the
                ' other. The first ComputeHpLp argument is 1 here, in both bands.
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

            Case HpLpFilterType.HPLP_LR_4
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableLR4Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableLR4Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableLR4Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableLR4Ripple010Fs48

                ' One section at Q 0.707 is used. The phase call passes 2 instead of 1 as its
                ' second argument, as band 2's HPLP_LR_4 case also does.
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.707, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 2, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case HpLpFilterType.HPLP_BS_4
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableBS4Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBS4Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableBS4Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBS4Ripple010Fs48
                ' Two sections with Q 0.54 and then 0.806 are added. The first argument is 1, as
                ' in band 2's HPLP_BS_4 case.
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

            Case HpLpFilterType.HPLP_BW_6
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableBW6Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBW6Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableBW6Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBW6Ripple010Fs48
                ' Three sections with Q 0.518, 0.7 and 1.932 are added. The first ComputeHpLp
                ' argument is 0 here and 1 in band 2's HPLP_BW_6 case.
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

            Case HpLpFilterType.HPLP_LR_6
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableLR6Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableLR6Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableLR6Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableLR6Ripple010Fs48
                ' Three sections with Q 0.54, 0.707 and 1.3 are added. The first argument is 0
                ' here and 1 in band 2's HPLP_LR_6 case.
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

            Case HpLpFilterType.HPLP_BW_8
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableBW8Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBW8Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableBW8Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBW8Ripple010Fs48
                ' Four sections with Q 0.51, 0.6, 0.9 and 2.563 are added in turn, all with the
                ' first argument 1.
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

            Case HpLpFilterType.HPLP_LR_8
                Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableLR8Ripple002Fs48
                Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableLR8Ripple002Fs48
                Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableLR8Ripple010Fs48
                Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableLR8Ripple010Fs48
                ' Four sections are added: two identical ones at Q 0.54 and two identical ones at
                ' Q 1.3. Each is computed and added separately, so each pair contributes its phase
                ' twice.
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc1, 0.54, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next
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

            Case HpLpFilterType.HPLP_HARDMAN
                ' Q1 is compared with seven literals by exact Double equality. Any other value,
                ' such as 1.151 or 1.149, falls to the NXF40 tables. This ladder affects only the
                ' table choice.
                If Q1 = 1.0 Then
                    Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF75Ripple002Fs48
                    Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF75Ripple002Fs48
                    Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF75Ripple010Fs48
                    Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF75Ripple010Fs48
                ElseIf Q1 = 1.15 Then
                    Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF70Ripple002Fs48
                    Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF70Ripple002Fs48
                    Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF70Ripple010Fs48
                    Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF70Ripple010Fs48
                ElseIf Q1 = 1.19 Then
                    Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF65Ripple002Fs48
                    Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF65Ripple002Fs48
                    Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF65Ripple010Fs48
                    Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF65Ripple010Fs48
                ElseIf Q1 = 1.23 Then
                    Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF60Ripple002Fs48
                    Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF60Ripple002Fs48
                    Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF60Ripple010Fs48
                    Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF60Ripple010Fs48
                ElseIf Q1 = 1.3 Then
                    Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF55Ripple002Fs48
                    Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF55Ripple002Fs48
                    Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF55Ripple010Fs48
                    Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF55Ripple010Fs48
                ElseIf Q1 = 1.39 Then
                    Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF50Ripple002Fs48
                    Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF50Ripple002Fs48
                    Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF50Ripple010Fs48
                    Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF50Ripple010Fs48
                ElseIf Q1 = 1.5 Then
                    Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF45Ripple002Fs48
                    Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF45Ripple002Fs48
                    Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF45Ripple010Fs48
                    Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF45Ripple010Fs48
                Else
                    Band1TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF40Ripple002Fs48
                    Band1OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF40Ripple002Fs48
                    Band1TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF40Ripple010Fs48
                    Band1OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF40Ripple010Fs48
                End If

                ' The phase is computed from Fc1 and Q1 directly, not from the table picked above.
                ' A Q1 that matches none of the literals therefore still gets its own phase while
                ' using the NXF40 tables.
                PhaseResponse = Utils.ComputeNXFPhase(Fc1, Q1, State.[Variant] \ 2 + 1, State.[Variant], Fs)
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case Else
                ' Any FType1 value not listed above marks band 1 as absent: no tables are set and
                ' no phase is added.
                NoBand1 = True

        End Select
        ' Band 2 follows the same cases with Fc2 and Q2. Its phase lands on top of band 1's in the
        ' same TargetPhase, so with both bands set the fit targets the combined phase.
        Select Case FType2
            Case HpLpFilterType.HPLP_BW_2
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableBW2Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBW2Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableBW2Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBW2Ripple010Fs48
                ' The first ComputeHpLp argument here is 1, where band 1's HPLP_BW_2 case passes
                ' 0.
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.707, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case HpLpFilterType.HPLP_LR_2
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableLR2Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableLR2Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableLR2Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableLR2Ripple010Fs48
                ' As in band 1, one section's phase is doubled.
                iirCoefs = Utils.ComputeHpLp(1, 1, Fc2, 0, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + 2 * PhaseResponse(ii)
                Next
                ' The zero-to-pi patch now runs on the sum of both bands. It can therefore also
                ' rewrite bins where band 1's and band 2's phases together came to exactly 0.
                If State.TargetPhase(0) = 0 AndAlso Math.Abs(State.TargetPhase(1)) > 1.5707963267948966 Then
                    State.TargetPhase(0) = Math.Sign(State.TargetPhase(1)) * Pi
                End If

                For ii = 1 To State.[Variant] \ 2
                    If State.TargetPhase(ii) = 0 AndAlso Math.Abs(State.TargetPhase(ii - 1)) > 1.5707963267948966 Then
                        State.TargetPhase(ii) = Math.Sign(State.TargetPhase(ii - 1)) * Pi
                    End If
                Next

            Case HpLpFilterType.HPLP_BS_2
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableBS2Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBS2Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableBS2Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBS2Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.48, Fs)
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 1, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case HpLpFilterType.HPLP_BW_4
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableBW4Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBW4Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableBW4Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBW4Ripple010Fs48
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

            Case HpLpFilterType.HPLP_LR_4
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableLR4Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableLR4Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableLR4Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableLR4Ripple010Fs48
                iirCoefs = Utils.ComputeHpLp(1, 2, Fc2, 0.707, Fs)
                ' The second argument of 2 matches band 1's HPLP_LR_4 case.
                PhaseResponse = Utils.ComputeHpLpPhase(iirCoefs, 2, State.[Variant] \ 2 + 1, State.[Variant])
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case HpLpFilterType.HPLP_BS_4
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableBS4Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBS4Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableBS4Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBS4Ripple010Fs48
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

            Case HpLpFilterType.HPLP_BW_6
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableBW6Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBW6Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableBW6Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBW6Ripple010Fs48
                ' The first argument is 1 here, while band 1's HPLP_BW_6 case uses 0.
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

            Case HpLpFilterType.HPLP_LR_6
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableLR6Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableLR6Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableLR6Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableLR6Ripple010Fs48
                ' The first argument is 1 here, while band 1's HPLP_LR_6 case uses 0.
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

            Case HpLpFilterType.HPLP_BW_8
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableBW8Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableBW8Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableBW8Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableBW8Ripple010Fs48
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

            Case HpLpFilterType.HPLP_LR_8
                Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableLR8Ripple002Fs48
                Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableLR8Ripple002Fs48
                Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableLR8Ripple010Fs48
                Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableLR8Ripple010Fs48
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

            Case HpLpFilterType.HPLP_HARDMAN
                ' This is the same exact-equality ladder applied to Q2; any unlisted Q2 uses the
                ' NXF40 tables.
                If Q2 = 1.0 Then
                    Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF75Ripple002Fs48
                    Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF75Ripple002Fs48
                    Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF75Ripple010Fs48
                    Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF75Ripple010Fs48
                ElseIf Q2 = 1.15 Then
                    Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF70Ripple002Fs48
                    Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF70Ripple002Fs48
                    Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF70Ripple010Fs48
                    Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF70Ripple010Fs48
                ElseIf Q2 = 1.19 Then
                    Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF65Ripple002Fs48
                    Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF65Ripple002Fs48
                    Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF65Ripple010Fs48
                    Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF65Ripple010Fs48
                ElseIf Q2 = 1.23 Then
                    Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF60Ripple002Fs48
                    Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF60Ripple002Fs48
                    Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF60Ripple010Fs48
                    Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF60Ripple010Fs48
                ElseIf Q2 = 1.3 Then
                    Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF55Ripple002Fs48
                    Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF55Ripple002Fs48
                    Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF55Ripple010Fs48
                    Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF55Ripple010Fs48
                ElseIf Q2 = 1.39 Then
                    Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF50Ripple002Fs48
                    Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF50Ripple002Fs48
                    Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF50Ripple010Fs48
                    Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF50Ripple010Fs48
                ElseIf Q2 = 1.5 Then
                    Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF45Ripple002Fs48
                    Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF45Ripple002Fs48
                    Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF45Ripple010Fs48
                    Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF45Ripple010Fs48
                Else
                    Band2TapsRipple002 = APFIR_Tables.APFIR_TapsTableNXF40Ripple002Fs48
                    Band2OffsetsRipple002 = APFIR_Tables.APFIR_OffsetTableNXF40Ripple002Fs48
                    Band2TapsRipple010 = APFIR_Tables.APFIR_TapsTableNXF40Ripple010Fs48
                    Band2OffsetsRipple010 = APFIR_Tables.APFIR_OffsetTableNXF40Ripple010Fs48
                End If

                ' As in band 1, the phase follows Fc2 and Q2 regardless of which tables were
                ' chosen.
                PhaseResponse = Utils.ComputeNXFPhase(Fc2, Q2, State.[Variant] \ 2 + 1, State.[Variant], Fs)
                For ii = 0 To State.[Variant] \ 2
                    State.TargetPhase(ii) = State.TargetPhase(ii) + PhaseResponse(ii)
                Next

            Case Else
                ' Any unlisted FType2 value leaves band 2 absent.
                NoBand2 = True

        End Select

        ' With no band, no mMath call runs. fCoeff becomes one coefficient of 1, yet the method
        ' returns 0 rather than that length of 1.
        If NoBand1 And NoBand2 Then
            ReDim fCoeff(0)
            fCoeff(0) = 1
            Return 0
        End If

        ' TargetPhaseDiff has 4097 entries. Entry 0 stays 0, and entry ii holds bin ii - 1 minus
        ' bin ii, so it is positive where the phase falls. For example, bins 0.5 and 0.2 give a
        ' difference of 0.3. Nothing in this method reads it; it stays on State, which each search
        ' gets as Owner.
        ReDim State.TargetPhaseDiff(State.[Variant] \ 2)
        For ii = 1 To State.[Variant] \ 2
            State.TargetPhaseDiff(ii) = State.TargetPhase(ii - 1) - State.TargetPhase(ii)
        Next

        ' Not binds tighter than And, so this reads as (Not NoBand1) And NoBand2, which means only
        ' band 1 is active.
        If Not NoBand1 And NoBand2 Then
            ' Ripple002 is the default pair, and the If below swaps in Ripple010 for any nonzero
            ' WType.
            TapsTable = Band1TapsRipple002
            OffsetTable = Band1OffsetsRipple002
            ' WType 0 uses the Ripple002 pair of tables; any other value uses the Ripple010 pair.
            If WType <> 0 Then
                TapsTable = Band1TapsRipple010
                OffsetTable = Band1OffsetsRipple010
            End If
            ' Entry k of a table serves Fc1 = k + 1, and CInt rounds to the nearest integer. For
            ' example, Fc1 = 1000.4 reads entry 999. Frequencies that round past the table end use
            ' its last entry. Fc1 below 0.5 gives a negative index.
            If CInt(Fc1 - 1) >= TapsTable.Length Then
                ' The taps and offset for the same index are always read together, so a maintainer
                ' adding a table must keep both arrays the same length.
                TableTaps = TapsTable(TapsTable.Length - 1)
                PeakOffset = OffsetTable(OffsetTable.Length - 1)
            Else
                TableTaps = TapsTable(CInt(Fc1 - 1))
                PeakOffset = OffsetTable(CInt(Fc1 - 1))
            End If

            ' When the table count fits, fCoeff is sized to exactly that count and ComputeFilter
            ' also receives the table's peak offset. For example, a count of 200 with MaxTaps 256
            ' gives a 200-tap array.
            If TableTaps <= State.MaxTaps Then
                ReDim fCoeff(TableTaps - 1)
                gTaps = mMath.ComputeFilter(State.TargetPhase, PeakOffset, TableTaps, fCoeff, State.[Variant])
            Else
                ' If the table count is too large, fCoeff is capped at MaxTaps, and
                ' ComputeBestFilter runs without the peak offset.
                ReDim fCoeff(State.MaxTaps - 1)
                ErrorLimit1 = 0.1
                ' Error1 is read back after the call as the error reached with State.MaxTaps
                ' taps.
                gTaps = mMath.ComputeBestFilter(State.TargetPhase, State.MaxTaps, fCoeff, Error1, State.[Variant])
                ' An error of at most 0.1 keeps the MaxTaps result as it is; only a larger error
                ' starts the parallel search.
                If Error1 > ErrorLimit1 Then
                    ' Owner gives the search the State built above, including TargetPhase and
                    ' MaxTaps. It is assigned before Parallel.For starts.
                    Search1 = New EqSearchState.ParallelSearch()
                    Search1.Owner = State
                    ' All four arrays are sized 0 to 29, matching Parallel.For(0, 30), whose upper
                    ' bound is exclusive. Every index handed to ComputeSlot therefore exists.
                    ReDim Search1.TapCounts(29)
                    ReDim Search1.Latencies(29)
                    MinError1Latency = 0
                    ReDim Search1.Errors(29)
                    MinError1 = 1.0E+20
                    ReDim Search1.Coeffs(29)
                    ' Parallel.For returns only after all 30 iterations have finished, so the
                    ' selection below reads completed slots.
                    Parallel.For(0, 30, New Action(Of Integer)(AddressOf Search1.ComputeSlot))
                    ' Slot 29 is always the starting choice, even if its error is above the limit;
                    ' the loop then walks down from slot 28 to 0. A slot with the same latency
                    ' replaces the current choice only if its error is strictly lower, so on
                    ' equal error the higher slot stays. A slot with a smaller latency replaces
                    ' it whenever its error is below 2 * 0.1 = 0.2, even if that error is higher
                    ' than the current one. Slots with a larger latency are never taken.
                    ' Example: slot 29 has latency 40 and error 0.3; slot 28 has latency 36 and
                    ' error 0.15, so it is taken; slot 27 has latency 36 and error 0.12, so it
                    ' replaces slot 28; slot 26 has latency 32 and error 0.25, so it is skipped.
                    ' The result is latency 36 with error 0.12.
                    MinError1Latency = Search1.Latencies(29)
                    MinError1 = Search1.Errors(29)
                    gTaps = Search1.TapCounts(29)
                    ' fCoeff is rebound to the slot's own array, so its length becomes whatever
                    ' that slot produced rather than the MaxTaps size set above.
                    fCoeff = Search1.Coeffs(29)
                    For ii = 28 To 0 Step -1
                        If Search1.Latencies(ii) = MinError1Latency Then
                            If Search1.Errors(ii) < MinError1 Then
                                MinError1 = Search1.Errors(ii)
                                gTaps = Search1.TapCounts(ii)
                                fCoeff = Search1.Coeffs(ii)
                            End If
                        Else
                            If Search1.Latencies(ii) < MinError1Latency Then
                                If Search1.Errors(ii) < (2 * ErrorLimit1) Then
                                    MinError1Latency = Search1.Latencies(ii)
                                    MinError1 = Search1.Errors(ii)
                                    gTaps = Search1.TapCounts(ii)
                                    fCoeff = Search1.Coeffs(ii)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        ElseIf NoBand1 And Not NoBand2 Then
            ' Only band 2 is present. This branch repeats band 1's logic with band 2's tables and
            ' Fc2.
            TapsTable = Band2TapsRipple002
            OffsetTable = Band2OffsetsRipple002
            If WType <> 0 Then
                TapsTable = Band2TapsRipple010
                OffsetTable = Band2OffsetsRipple010
            End If
            ' CInt rounds halves to the even integer. For example, Fc2 = 1001.5 gives CInt(1000.5)
            ' = 1000, while Fc2 = 1002.5 gives CInt(1001.5) = 1002.
            If CInt(Fc2 - 1) >= TapsTable.Length Then
                TableTaps = TapsTable(TapsTable.Length - 1)
                PeakOffset = OffsetTable(OffsetTable.Length - 1)
            Else
                TableTaps = TapsTable(CInt(Fc2 - 1))
                PeakOffset = OffsetTable(CInt(Fc2 - 1))
            End If

            ' ComputeFilter with the table offset runs if the count fits, as for band 1; otherwise
            ' the MaxTaps fallback below runs.
            If TableTaps <= State.MaxTaps Then
                ReDim fCoeff(TableTaps - 1)
                gTaps = mMath.ComputeFilter(State.TargetPhase, PeakOffset, TableTaps, fCoeff, State.[Variant])
            Else
                ReDim fCoeff(State.MaxTaps - 1)
                ErrorLimit2 = 0.1
                ' Error2 plays the role Error1 plays for band 1. The limit is again 0.1, and the
                ' acceptance limit below is 0.2.
                gTaps = mMath.ComputeBestFilter(State.TargetPhase, State.MaxTaps, fCoeff, Error2, State.[Variant])
                ' A result at or below 0.1 is kept; a larger error starts the search.
                If Error2 > ErrorLimit2 Then
                    Search2 = New EqSearchState.ParallelSearch()
                    Search2.Owner = State
                    ReDim Search2.TapCounts(29)
                    ReDim Search2.Latencies(29)
                    MinError2Latency = 0
                    ReDim Search2.Errors(29)
                    MinError2 = 1.0E+20
                    ReDim Search2.Coeffs(29)
                    ' The 30 slots run in parallel, and the call returns only once all of them are
                    ' done.
                    Parallel.For(0, 30, New Action(Of Integer)(AddressOf Search2.ComputeSlot))
                    ' The selection rule is the same as for band 1: prefer a smaller latency
                    ' when the error is under 0.2, otherwise take the lowest error at an equal
                    ' latency.
                    MinError2Latency = Search2.Latencies(29)
                    MinError2 = Search2.Errors(29)
                    gTaps = Search2.TapCounts(29)
                    fCoeff = Search2.Coeffs(29)
                    ' Slot 29 seeds the choice, and this loop walks downward with the same
                    ' latency-first rule used for band 1.
                    For ii = 28 To 0 Step -1
                        If Search2.Latencies(ii) = MinError2Latency Then
                            If Search2.Errors(ii) < MinError2 Then
                                MinError2 = Search2.Errors(ii)
                                gTaps = Search2.TapCounts(ii)
                                fCoeff = Search2.Coeffs(ii)
                            End If
                        Else
                            If Search2.Latencies(ii) < MinError2Latency Then
                                If Search2.Errors(ii) < (2 * ErrorLimit2) Then
                                    MinError2Latency = Search2.Latencies(ii)
                                    MinError2 = Search2.Errors(ii)
                                    gTaps = Search2.TapCounts(ii)
                                    fCoeff = Search2.Coeffs(ii)
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Else
            ' When both bands are set, the starting tap count always comes from band 1's Ripple010
            ' taps table at Fc1, whatever WType is. If that count already exceeds State.MaxTaps,
            ' neither loop runs and only the parallel pass can set fCoeff and gTaps.
            If CInt(Fc1 - 1) >= Band1TapsRipple010.Length Then
                ' An Fc1 past the table end takes the last entry, as in the single-band branch. No
                ' offset table is read in this branch.
                TableTaps = Band1TapsRipple010(Band1TapsRipple010.Length - 1)
            Else
                TableTaps = Band1TapsRipple010(CInt(Fc1 - 1))
            End If
            ' Error12 starts at 1.0E+20, so each later check passes unless a ComputeBestFilter
            ' call has lowered it.
            ErrorLimit12 = 0.1
            Error12 = 1.0E+20
            ' With WType = 0, the tap count grows by one from the table value until the error is
            ' at most 0.04. If no count up to State.MaxTaps meets it, TableTaps keeps the
            ' table value and Error12 keeps the error of the last count tried.
            If WType = 0 Then
                ErrorLimit12 = 0.04
                TapsTry = TableTaps
                ' The tap count goes up to State.MaxTaps inclusive.
                Do Until (TapsTry > State.MaxTaps)
                    ' fCoeff is reallocated at every tried count, so only the last attempt's array
                    ' survives the loop.
                    ReDim fCoeff(TapsTry - 1)
                    gTaps = mMath.ComputeBestFilter(State.TargetPhase, TapsTry, fCoeff, Error12, State.[Variant])
                    If (Error12 > ErrorLimit12) Then
                        TapsTry = TapsTry + 1
                    Else
                        ' TableTaps records the count that met the 0.04 limit, so the checks
                        ' below see that count.
                        TableTaps = TapsTry
                        Exit Do
                    End If
                Loop
            End If
            ' If WType <> 0, Error12 still holds 1.0E+20, so this pass always runs. If
            ' WType = 0, it runs only when the 0.04 search failed, and it starts again from the
            ' table count with the looser 0.1 limit.
            If (Error12 > ErrorLimit12) Then
                ErrorLimit12 = 0.1
                ' This loop also stops once the count passes State.MaxTaps. The error from the
                ' last count tried is then left in Error12.
                Do While TableTaps <= State.MaxTaps
                    ReDim fCoeff(TableTaps - 1)
                    ' Each attempt overwrites fCoeff, gTaps and Error12. When the loop exits on
                    ' success, all three describe that count.
                    gTaps = mMath.ComputeBestFilter(State.TargetPhase, TableTaps, fCoeff, Error12, State.[Variant])
                    If (Error12 > ErrorLimit12) Then
                        TableTaps += 1
                    Else
                        Exit Do
                    End If
                Loop
            End If
            ' This pass runs only after the relaxed pass above, so ErrorLimit12 is always
            ' 0.1 here and the acceptance limit below is 0.2.
            If (Error12 > ErrorLimit12) Then
                ' Error12 here is either the error of the last count tried or still 1.0E+20 if no
                ' count was tried.
                Search3 = New EqSearchState.ParallelSearch()
                Search3.Owner = State
                ReDim Search3.TapCounts(29)
                ReDim Search3.Latencies(29)
                MinError12Latency = 0
                ReDim Search3.Errors(29)
                MinError12 = 1.0E+20
                ReDim Search3.Coeffs(29)
                ' As for the single bands, the search starts only after Owner and all four arrays
                ' are in place, and the call waits for every slot.
                Parallel.For(0, 30, New Action(Of Integer)(AddressOf Search3.ComputeSlot))
                MinError12Latency = Search3.Latencies(29)
                MinError12 = Search3.Errors(29)
                gTaps = Search3.TapCounts(29)
                fCoeff = Search3.Coeffs(29)
                ' The selection rule is the same: a lower latency wins when its error is under
                ' 0.2, and at equal latency the lower error wins.
                For ii = 28 To 0 Step -1
                    If Search3.Latencies(ii) = MinError12Latency Then
                        If Search3.Errors(ii) < MinError12 Then
                            MinError12 = Search3.Errors(ii)
                            gTaps = Search3.TapCounts(ii)
                            fCoeff = Search3.Coeffs(ii)
                        End If
                    Else
                        If Search3.Latencies(ii) < MinError12Latency Then
                            If Search3.Errors(ii) < (2 * ErrorLimit12) Then
                                MinError12Latency = Search3.Latencies(ii)
                                MinError12 = Search3.Errors(ii)
                                gTaps = Search3.TapCounts(ii)
                                fCoeff = Search3.Coeffs(ii)
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' The returned value is the count reported by whichever call last set fCoeff; this method
        ' doesn't compare it with fCoeff's length.
        Return gTaps

    End Function

End Class
