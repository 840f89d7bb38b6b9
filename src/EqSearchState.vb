''' <summary>
''' State shared by the parallel latency searches of FIR.APFirFilterGen: the summed phase to
''' compensate, its bin-to-bin drops, the phase grid size and the tap ceiling.
''' </summary>
Friend Class EqSearchState
    Friend MaxTaps As Integer
    Friend [Variant] As Integer
    Friend TargetPhase() As Double
    Friend TargetPhaseDiff() As Double

    ''' <summary>
    ''' One result slot per Parallel.For index. Slot i tries the latency (i + 1) * MaxTaps \ 30 - 1,
    ''' so slot 29 has the most latency.
    ''' </summary>
    Friend Class ParallelSearch
        Friend Owner As EqSearchState
        Friend TapCounts() As Integer
        Friend Latencies() As Integer
        Friend Errors() As Double
        Friend Coeffs()() As Double

        Friend Sub ComputeSlot(ByVal i As Integer)
            Dim L As Integer = (i + 1) * Owner.MaxTaps \ 30 - 1
            Dim nPiShift As Integer
            Coeffs(i) = New Double(Owner.MaxTaps - 1) {}
            TapCounts(i) = mMath.ComputeModifiedFilter(Owner.TargetPhase, Owner.TargetPhaseDiff, L, Owner.MaxTaps, Coeffs(i), Errors(i), nPiShift, Owner.[Variant])
            Latencies(i) = L
        End Sub
    End Class
End Class
