''' <summary>
''' Builds symmetric tapering windows and applies them in place to a coefficient array. TukeyWin,
''' HanningWin and HammingWin return a standalone window. Windowing fills the window chosen by
''' eWindowType, the Kaiser and sinc branches over every point and the rest over the first half,
''' mirrors it, and multiplies Data element by element. The Kaiser, sinc and sine windows derive
''' their exponent or beta from StopBandAtt in dB, using Bessel and Sinc from Utils.
''' </summary>
Module Window
#Enable Warning BC42322 ' Runtime errors might occur when converting 'Double' to 'Integer'.
    Public Enum eWindowType As UInteger
        WT_RECT = 0
        WT_KAISER
        WT_SINC
        WT_HANNING
        WT_HAMMING
        WT_BLACKMAN
        WT_BLACKMAN_HARRIS
        WT_BLACKMAN_NUTTALL
        WT_NUTTALL
        WT_KAISER_BESSEL
        WT_SINE
    End Enum

    ''' <summary>
    ''' Ratio is the tapered fraction of the length, half at each end. Example: N = 5, Ratio = 0.5
    ''' gives {0, 1, 1, 1, 0}: i = 0 is below the taper limit 1, i = 1 and 2 are below 3, and i = 3
    ''' and 4 take the falling cosine.
    ''' </summary>
    Public Function TukeyWin(ByVal N As Integer, ByVal Ratio As Double) As Double()
        Dim Win(N - 1) As Double
        Dim i As Integer

        For i = 0 To N - 1
            If (i < (Ratio * (N - 1) / 2)) Then
                Win(i) = 0.5 * (1 + Math.Cos(Math.PI * ((2 * i / (Ratio * (N - 1))) - 1)))
            ElseIf (i < (N - 1) * (1 - (Ratio / 2))) Then
                Win(i) = 1
            Else
                Win(i) = 0.5 * (1 + Math.Cos(Math.PI * ((2 * i / (Ratio * (N - 1))) - (2 / Ratio) + 1)))
            End If
        Next

        Return Win
    End Function

    ''' <summary>
    ''' Uses (i+1) over N+1 so neither end reaches zero: N = 3 gives {0.5, 1, 0.5}. The mirror loop
    ''' copies Win(i) into Win(N-1-i), overwriting any upper-half point the first loop reached,
    ''' which keeps the result symmetric.
    ''' </summary>
    Public Function HanningWin(ByVal N As Integer) As Double()
        Dim Win(N - 1) As Double
        Dim i As Integer
        For i = 0 To N / 2
            Win(i) = 0.5 - 0.5 * Math.Cos((i + 1) * 2 * Math.PI / (N + 1))
        Next
        For i = 0 To N / 2 - 1
            Win(N - i - 1) = Win(i)
        Next
        Return Win
    End Function

    ''' <summary>
    ''' Same point spacing and mirroring as HanningWin with Hamming weights; N = 3 gives {0.54, 1,
    ''' 0.54}.
    ''' </summary>
    Public Function HammingWin(ByVal N As Integer) As Double()
        Dim Win(N - 1) As Double
        Dim i As Integer

        For i = 0 To N / 2
            Win(i) = 0.54 - 0.46 * Math.Cos((i + 1) * 2 * Math.PI / (N + 1))
        Next
        For i = 0 To N / 2 - 1
            Win(N - i - 1) = Win(i)
        Next

        Return Win
    End Function

    ''' <summary>
    ''' Multiplies the first N elements of Data in place and returns 0, or returns 1 with Data
    ''' unchanged for an unknown WType; WT_RECT returns 0 without touching Data. Win has N+2 slots,
    ''' and Data must hold at least N.
    ''' </summary>
    Public Function Windowing(ByVal Data() As Double, ByVal N As Integer, ByVal WType As UInteger, ByVal StopBandAtt As Double) As Integer
        Dim Win(N + 1) As Double
        Dim Arg As Double
        Dim Alpha As Double = 0
        Dim Xf As Double = N + 1

        Select Case WType
            Case eWindowType.WT_RECT

                Return 0

            Case eWindowType.WT_KAISER
                ' Kaiser beta from the stop-band attenuation in dB. Example: 60 dB gives Alpha =
                ' 0.1102 * 51.3 = 5.65. At 21 dB or less Alpha stays 0 and the window is flat.
                If (StopBandAtt > 50) Then
                    Alpha = 0.1102 * (StopBandAtt - 8.7)
                ElseIf (StopBandAtt > 21) Then
                    Alpha = 0.5842 * (StopBandAtt - 21) ^ 0.4 + 0.07886 * (StopBandAtt - 21)
                End If

                For i As Integer = 0 To N - 1
                    ' The normalised position (2i+2-Xf)/Xf runs from (1-N)/(N+1) to (N-1)/(N+1),
                    ' so the end points stay above zero; dividing by Bessel(Alpha) makes the point
                    ' at position 0 exactly 1.
                    Arg = Alpha * Math.Sqrt(1 - ((2 * i + 2 - Xf) / Xf) ^ 2)
                    Win(i) = Bessel(Arg) / Bessel(Alpha)
                Next

            Case eWindowType.WT_SINC
                ' Uses half the attenuation: 60 dB gives Alpha = 0.1102 * (30 - 8.7) = 2.35; Alpha
                ' = 0 makes every point 1.
                If (StopBandAtt > 21) Then
                    Alpha = 0.1102 * (StopBandAtt / 2 - 8.7)
                Else
                    Alpha = 0
                End If

                For i As Integer = 0 To N - 1
                    ' The sinc argument goes from about -pi to +pi across the window, so the main
                    ' lobe spans it and the centre is 1.
                    Win(i) = Sinc((2 * i + 1 - N) / Xf * Math.PI)
                    Win(i) = Win(i) ^ Alpha
                Next

            Case eWindowType.WT_SINE
                ' Example: 60 dB gives Alpha = 0.1102 * 36.3 = 4.0, a sine raised to the fourth
                ' power.
                If (StopBandAtt > 25) Then
                    Alpha = 0.1102 * (StopBandAtt - 23.7)
                ElseIf (StopBandAtt > 21) Then
                    Alpha = 0.1102 * (StopBandAtt - 21.7)
                Else
                    Alpha = 0
                End If

                For i As Integer = 0 To N / 2
                    Win(i) = Math.Sin(((i + 1) * Math.PI) / Xf)
                    Win(i) = Win(i) ^ Alpha
                Next
            Case eWindowType.WT_HANNING
                For i As Integer = 0 To N / 2
                    Win(i) = 0.5 - 0.5 * Math.Cos((i + 1) * 2 * Math.PI / Xf)
                Next
            Case eWindowType.WT_HAMMING
                For i As Integer = 0 To N / 2
                    Win(i) = 0.54 - 0.46 * Math.Cos((i + 1) * 2 * Math.PI / Xf)
                Next
            Case eWindowType.WT_BLACKMAN
                For i As Integer = 0 To N / 2
                    Win(i) = 0.42 - 0.5 * Math.Cos((i + 1) * 2 * Math.PI / Xf) + 0.08 * Math.Cos((i + 1) * 4 * Math.PI / Xf)
                Next
            Case eWindowType.WT_BLACKMAN_HARRIS
                For i As Integer = 0 To N / 2
                    Win(i) = 0.35875 - 0.48829 * Math.Cos((i + 1) * 2 * Math.PI / Xf) + 0.14128 * Math.Cos((i + 1) * 4 * Math.PI / Xf) - 0.01168 * Math.Cos((i + 1) * 6 * Math.PI / Xf)
                Next

            Case eWindowType.WT_BLACKMAN_NUTTALL
                For i As Integer = 0 To N / 2
                    Win(i) = 0.3635819 - 0.4891775 * Math.Cos((i + 1) * 2 * Math.PI / Xf) + 0.1365995 * Math.Cos((i + 1) * 4 * Math.PI / Xf) - 0.0106411 * Math.Cos((i + 1) * 6 * Math.PI / Xf)
                Next
            Case eWindowType.WT_NUTTALL
                For i As Integer = 0 To N / 2
                    Win(i) = 0.355768 - 0.487396 * Math.Cos((i + 1) * 2 * Math.PI / Xf) + 0.144232 * Math.Cos((i + 1) * 4 * Math.PI / Xf) - 0.012604 * Math.Cos((i + 1) * 6 * Math.PI / Xf)
                Next
            Case eWindowType.WT_KAISER_BESSEL
                For i As Integer = 0 To N / 2
                    Win(i) = 0.402 - 0.498 * Math.Cos((i + 1) * 2 * Math.PI / Xf) + 0.098 * Math.Cos((i + 1) * 4 * Math.PI / Xf) + 0.001 * Math.Cos((i + 1) * 6 * Math.PI / Xf)
                Next
            Case Else
                Return 1
        End Select
        ' Mirrors the first half into the second; the Kaiser and sinc branches already filled
        ' every point, so for them this rewrites values with their symmetric counterparts.
        For i As Integer = 0 To N / 2 - 1
            Win(N - i - 1) = Win(i)
        Next
        For i As Integer = 0 To N - 1 'WINDOWING THE BANK:
            Data(i) = Data(i) * Win(i)
        Next
        Return 0
    End Function
End Module
