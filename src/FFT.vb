Imports System

<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> <System.ComponentModel.Browsable(False)> _
Public Module FFT
    Private Const PI2 As Double = 6.283185307179586

    Public Function IsPowerOfTwo(ByVal x As Integer) As Boolean
        If (x And (x - 1)) <> 0 Then
            Return False
        Else
            If x < 2 Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    '''     Calculates the number of bits needed to calculate the FFT : 2 for 4-point FFT.
    ''' </summary>
    Private Function NumberOfBitsNeeded(ByVal powerOfTwo As Integer) As Integer
        ' Lowest set bit position, which for a power of two is its base-2 logarithm: 16 gives 4.
        For i As Integer = 0 To 32
            If (powerOfTwo And CType((2 ^ i), Integer)) <> 0 Then
                Return i
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    '''     Reverse the order of the lowest numBits bits of the given number
    ''' </summary>
    Private Function ReverseBits(ByVal index As Integer, ByVal numBits As Integer) As Integer
        Dim rev As Integer
        For I As Integer = 0 To numBits - 1
            rev = (rev * 2) Or (index And 1)
            index = index \ 2
        Next
        Return rev
    End Function

    ''' <summary>
    ''' Recursive decimation in time: kx and ks are start and stride in x, ky and os in y. n must be
    ''' a power of two, and y must already hold non-null elements.
    ''' </summary>
    Private Sub Rec_FFT(ByVal doInverse As Boolean, ByVal n As Integer, ByVal x() As Complex.ComplexDouble, ByVal kx As Integer, ByVal y() As Complex.ComplexDouble, ByVal ky As Integer, ByVal ks As Integer, ByVal os As Double)
        'Local variables. These are all used in computation and hence allocated altogether.

        Dim ty As Double, tx As Double, c As Double, s As Double, tcy As Double, tcx As Double
        Dim ts As Integer = -1

        If doInverse Then ts = 1

        If n = 1 Then
            'The inverse transform is scaled by 1/N at the leaves
            If doInverse Then
                ' ks doubles at every level, so at the leaves it equals n; with n = 8 each input
                ' is scaled by 1/8 exactly once.
                s = 1.0 / ks
            Else
                s = 1.0
            End If

            y(ky).Real = x(kx).Real * s
            y(ky).Imaginary = x(kx).Imaginary * s
        Else

            Dim m As Integer = n \ 2
            Rec_FFT(doInverse, m, x, kx, y, ky, ks * 2, os)
            Rec_FFT(doInverse, m, x, kx + ks, y, ky + os * m, ks * 2, os)

            c = 1.0
            s = 0.0
            Dim wr As Double = Math.Cos(PI2 / n)
            Dim ws As Double = Math.Sin(ts * PI2 / n)
            Dim jy1 As Integer, jy2 As Integer

            For j As Integer = 0 To m - 1

                jy1 = ky + os * j
                jy2 = ky + os * (j + m)

                ' The first slot is saved before being overwritten because both butterfly outputs
                ' use it.
                tcy = y(jy1).Real
                tcx = y(jy1).Imaginary

                ty = c * y(jy2).Real - s * y(jy2).Imaginary
                tx = c * y(jy2).Imaginary + s * y(jy2).Real

                y(jy1).Real = tcy + ty
                y(jy1).Imaginary = tcx + tx

                y(jy2).Real = tcy - ty
                y(jy2).Imaginary = tcx - tx

                ' c and s advance by 2π/n; both are computed before either is stored because each
                ' needs the old pair.
                tcy = c * wr - s * ws
                tx = s * wr + ws * c

                c = tcy
                s = tx
            Next
        End If

    End Sub

    ''' <summary>
    ''' Calculates the FFT
    ''' </summary>
    ''' <param name="doInverse">boolean indicating whether to do the inverse FFT</param>
    ''' <param name="x">Array of values to take the FFT of.</param>
    ''' <param name="n">The number of values to take the FFT of.</param>
    ''' <returns>Returns the transformed values.</returns>
    Public Function FFT_Radix2(ByVal doInverse As Boolean, ByVal x() As Double, ByVal n As Integer) As Complex.ComplexDouble()
        Dim i As Integer
        Dim result(0 To n - 1) As Complex.ComplexDouble

        ' x.Length must not exceed n, or this copy runs past result.
        For i = 0 To x.Length - 1
            result(i) = New Complex.ComplexDouble(x(i))
        Next

        For i = x.Length To n - 1
            result(i) = New Complex.ComplexDouble(0)
        Next

        Return FFT_Radix2(doInverse, result, n)
    End Function

    ''' <summary>
    ''' Calculates the FFT of a given Complex-data.
    ''' </summary>
    ''' <param name="doInverse">Flag stating whether the inverse FFT is desired</param>
    ''' <param name="x">Data to be mapped from</param>
    ''' <param name="n">Length of the FFT</param>
    ''' <returns>Complex-transformation of vector x</returns>
    Public Function FFT_Radix2(ByVal doInverse As Boolean, ByVal x() As Complex.ComplexDouble, ByVal n As Integer) As Complex.ComplexDouble()

        Dim i As Integer
        Dim result(0 To n - 1) As Complex.ComplexDouble

        For i = 0 To n - 1
            result(i) = New Complex.ComplexDouble()
        Next

        If x.Length < n Then
            'Pad with zeros
            Dim x2(0 To n - 1) As Complex.ComplexDouble

            For i = 0 To n - 1
                x2(i) = New Complex.ComplexDouble(0, 0)
            Next
            ' Nothing entries count as zero only on this padded path; otherwise the first n
            ' entries of x must be non-null.
            For i = 0 To x.Length - 1
                If x(i) IsNot Nothing Then x2(i) = x(i)
            Next

            Rec_FFT(doInverse, n, x2, 0, result, 0, 1, 1.0)
        Else
            Rec_FFT(doInverse, n, x, 0, result, 0, 1, 1.0) 'Recursive version
        End If

        Return result
    End Function

End Module
