' Defines a complex-number type with double-precision parts, nested in a module that the editor
' and designers are told not to show. Its operators accept ComplexDouble or Double operands, and
' each returns a new instance without changing its operands. The integer power operator is built
' from repeated multiplication, and uses Power for negative exponents. FromDouble turns real
' numbers into complex values with a zero imaginary part, either one at a time or for a whole
' array through LINQ.
Imports System.Linq.Enumerable

<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> <System.ComponentModel.Browsable(False)> _
Public Module Complex
    Public Class ComplexDouble
        ''' <summary>
        ''' Both parts can be set, and the FFT code in this program writes them in place on result
        ''' elements.
        ''' </summary>
        Public Property Real As Double
        Public Property Imaginary As Double

        ''' <summary>
        ''' Leaves both parts at 0.0.
        ''' </summary>
        Sub New()
        End Sub

        Sub New(r As Double)
            Me.Real = r
        End Sub

        Sub New(r As Double, i As Double)
            Me.Real = r
            Me.Imaginary = i
        End Sub

        ''' <summary>
        ''' Returns the squared modulus, with no square root, so PowerRoot and Abs give the same
        ''' value.
        ''' </summary>
        Public Function Power() As Double
            Return Real ^ 2 + Imaginary ^ 2
        End Function

        ''' <summary>
        ''' Returns the sum of absolute parts, not the squared modulus; for 3-4i it gives 7 where
        ''' Power gives 25.
        ''' </summary>
        Public Function Power2() As Double
            Return Math.Abs(Real) + Math.Abs(Imaginary)
        End Function

        Public Function Power2Root() As Double
            Return Math.Sqrt(Power2)
        End Function

        Public Function PowerRoot() As Double
            Return Math.Sqrt(Power)
        End Function

        Public Function Conjugate() As ComplexDouble
            Return New ComplexDouble(Me.Real, -Me.Imaginary)
        End Function

        Public Function Abs() As Double
            Return Math.Sqrt(Me.Real ^ 2 + Me.Imaginary ^ 2)
        End Function

        Public Shared Operator +(ByVal n1 As ComplexDouble, ByVal n2 As ComplexDouble) As ComplexDouble
            Return New ComplexDouble(n1.Real + n2.Real, n1.Imaginary + n2.Imaginary)
        End Operator

        Public Shared Operator +(ByVal n1 As ComplexDouble, ByVal n2 As Double) As ComplexDouble
            Return New ComplexDouble(n1.Real + n2, n1.Imaginary)
        End Operator

        Public Shared Operator +(ByVal n1 As Double, ByVal n2 As ComplexDouble) As ComplexDouble
            Return New ComplexDouble(n1 + n2.Real, n2.Imaginary)
        End Operator

        Public Shared Operator -(ByVal n1 As ComplexDouble, ByVal n2 As ComplexDouble) As ComplexDouble
            Return New ComplexDouble(n1.Real - n2.Real, n1.Imaginary - n2.Imaginary)
        End Operator

        Public Shared Operator -(ByVal n1 As ComplexDouble, ByVal n2 As Double) As ComplexDouble
            Return New ComplexDouble(n1.Real - n2, n1.Imaginary)
        End Operator

        Public Shared Operator -(ByVal n1 As Double, ByVal n2 As ComplexDouble) As ComplexDouble
            Return New ComplexDouble(n1 - n2.Real, -n2.Imaginary)
        End Operator

        Public Shared Operator *(ByVal n1 As ComplexDouble, ByVal n2 As ComplexDouble) As ComplexDouble
            ' Example: (1+2i)*(3+4i) gives 1*3-2*4 = -5 and 2*3+4*1 = 10, so the result is -5+10i.
            Return New ComplexDouble(n1.Real * n2.Real - n1.Imaginary * n2.Imaginary, (n1.Imaginary * n2.Real + n2.Imaginary * n1.Real))
        End Operator

        Public Shared Operator *(ByVal n1 As ComplexDouble, ByVal n2 As Double) As ComplexDouble
            Return New ComplexDouble(n1.Real * n2, n1.Imaginary * n2)
        End Operator

        Public Shared Operator *(ByVal n1 As Double, ByVal n2 As ComplexDouble) As ComplexDouble
            Return New ComplexDouble(n1 * n2.Real, n1 * n2.Imaginary)
        End Operator

        Public Shared Operator /(ByVal n1 As ComplexDouble, ByVal n2 As Double) As ComplexDouble
            ' Dividing by 0 follows IEEE rules, so the parts become infinities or NaN and no
            ' exception is thrown.
            Return New ComplexDouble(n1.Real / n2, n1.Imaginary / n2)
        End Operator

        Public Shared Operator ^(ByVal n1 As ComplexDouble, ByVal n2 As Integer) As ComplexDouble
            Dim rRes As ComplexDouble

            ' A new value from 1; a negative power is the reciprocal, conj(z) / |z|^2.
            rRes = New ComplexDouble(1)
            ' An exponent of 0 skips the loop and returns 1+0i; Math.Abs lets a negative exponent
            ' use the same multiplications.
            For i = 1 To Math.Abs(n2)
                rRes *= n1
            Next
            ' Example: i^-1 multiplies once to give i, then conjugates to -i and divides by Power
            ' 1, giving -i.
            If n2 < 0 Then rRes = New ComplexDouble(rRes.Real, -rRes.Imaginary) / rRes.Power()

            Return rRes
        End Operator

        Public Shared Function FromDouble(ByVal value As Double) As ComplexDouble
            Return New ComplexDouble(value)
        End Function

        Public Shared Function FromDouble(ByVal array() As Double) As ComplexDouble()
            ' Maps each element through the single-value overload, so the output has the input's
            ' length and order.
            Return array.Select(Function(d As Double) Complex.ComplexDouble.FromDouble(d)).ToArray()
        End Function
    End Class
End Module
