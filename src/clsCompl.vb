' Holds one complex number as real and imaginary parts, with its modulus.
Option Explicit On 
Option Strict On

Public Class clsCompl
    Public Re As Double
    Public Im As Double

    Public Function modulo() As Double
        modulo = System.Math.Sqrt(Re * Re + Im * Im)
    End Function
End Class
