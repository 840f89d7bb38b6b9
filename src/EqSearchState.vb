''' <summary>
''' State shared by the parallel latency searches of FIR.APFirFilterGen: the summed phase to
''' compensate, its bin-to-bin drops, the phase grid size and the tap ceiling.
''' </summary>
Friend Class EqSearchState
    Friend FftLength As Integer
    Friend [Variant] As Integer
    Friend TargetPhase() As Double
    Friend TargetMagnitude() As Double

    ''' <summary>
    ''' One result slot per Parallel.For index. Slot i tries the latency (i + 1) * FftLength \ 30 - 1,
    ''' so slot 29 has the most latency.
    ''' </summary>
    Friend MustInherit Class ParallelSearch
        Friend Owner As EqSearchState
        Friend ResultCodes() As Integer
        Friend IterationCounts() As Integer
        Friend ErrorValues() As Double
        Friend Results()() As Double

        Protected Sub ComputeSlot(ByVal i As Integer)
            Dim L As Integer = (i + 1) * Owner.FftLength \ 30 - 1
            Dim nPiShift As Integer
            Results(i) = New Double(Owner.FftLength - 1) {}
            ResultCodes(i) = mMath.ComputeModifiedFilter(Owner.TargetPhase, Owner.TargetMagnitude, L, Owner.FftLength, Results(i), ErrorValues(i), nPiShift, Owner.[Variant])
            IterationCounts(i) = L
        End Sub
    End Class

    Friend Class ParallelSearchFirst
        Inherits ParallelSearch

        Friend Sub ComputeSweepFilter(ByVal i As Integer)
            ComputeSlot(i)
        End Sub
    End Class

    Friend Class ParallelSearchSecond
        Inherits ParallelSearch

        Friend Sub ComputeCopyFilter(ByVal i As Integer)
            ComputeSlot(i)
        End Sub
    End Class

    Friend Class ParallelSearchBoth
        Inherits ParallelSearch

        Friend Sub ComputePassFilter(ByVal i As Integer)
            ComputeSlot(i)
        End Sub
    End Class
End Class
