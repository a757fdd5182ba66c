''' <summary>
''' Stores an unsigned numerator and denominator and renders them as reduced text. ToString treats a
''' zero denominator as 1 and divides both parts by their greatest common divisor, found by repeated
''' subtraction. It then returns "0", the bare numerator when the denominator is 1, or "n/d".
''' Example: for 6/4 the GCD steps go 2,4 then 2,2, so the divisor is 2 and the text is "3/2"; 5/0
''' prints "5".
''' </summary>
Public Class UFraction
    Private _numer As UInt32      ' numerator
    Private _denom As UInt32      ' denominator

    Public Sub New(numer As UInt32, denom As UInt32)
        Me._numer = numer
        Me._denom = denom
    End Sub

    Public Overrides Function ToString() As String
        ' Normalize
        Dim numer2 As UInt32 = Me._numer
        Dim denom2 As UInt32 = If(Me._denom = 0, 1UI, Me._denom)
        UFraction.Reduce(numer2, denom2)

        If numer2 = 0 Then
            Return "0"

        ElseIf denom2 = 1UI Then
            Return numer2.ToString()

        Else
            Return numer2.ToString() & "/" & denom2.ToString()

        End If
    End Function

    Private Shared Sub Reduce(ByRef numer As UInt32, ByRef denom As UInt32)
        If numer <> 0 Then
            ' Divides with Greatest Common Divisor
            Dim divisor As UInt32 = UFraction.GCD(numer, denom)
            numer = CUInt(numer / divisor)
            denom = CUInt(denom / divisor)
        End If
    End Sub

    Private Shared Function GCD(num1 As UInt32, num2 As UInt32) As UInt32
        Do Until num1 = num2
            If num1 > num2 Then
                num1 = num1 - num2
            Else
                num2 = num2 - num1
            End If
        Loop

        Return num1
    End Function
End Class
