''' <summary>
''' This class generates numbers using a cryptographic RNG, and has methods to return all of the numeric datatypes.
''' </summary>
''' <remarks>So much slower than System.Random. Remember to Call Dispose when finished with this class</remarks>
Public Class SecureRandom
    Implements IDisposable

    ''' <summary>
    ''' One shared instance serves all Shared helpers. It lives for the process and this class never
    ''' disposes it.
    ''' </summary>
    Private Shared _SRand As New BelviRo.SecureRandom
    Private _Rnd As System.Security.Cryptography.RandomNumberGenerator

    ''' <summary>
    ''' Creates new instance of SecureRandom
    ''' </summary>
    Public Sub New()
        ' Each instance owns its generator until Dispose is called.
        _Rnd = System.Security.Cryptography.RandomNumberGenerator.Create()
    End Sub

    ''' <summary>
    ''' Return a random 32-bit integer
    ''' </summary>
    Public Function [Next]() As Integer
        Dim b As Byte() = New Byte(3) {}
        _Rnd.GetBytes(b)

        ' All 2^32 bit patterns are possible, so negative values are included.
        Return BitConverter.ToInt32(b, 0)
    End Function

    ''' <summary>
    ''' Return a random 32-bit integer between 0 and <c>maxValue</c>.
    ''' </summary>
    ''' <remarks>This method is not cryptographly secure, since it divides a number</remarks>
    Public Function [Next](MaxValue As Integer) As Integer
        If MaxValue <= 0 Then
            Throw New ArgumentException()
        End If

        ' Rounds down, so each result is equally likely. For example, MaxValue 10 gives 0
        ' through 9, and MaxValue 1 always gives 0.
        Return CInt(Math.Floor(NextDouble() * MaxValue))
    End Function

    ''' <summary>
    ''' Returns a random number between two integers
    ''' </summary>
    Public Function [Next](MinValue As Integer, MaxValue As Integer) As Integer
        If MaxValue <= MinValue Then
            Throw New ArgumentException()
        End If

        Dim range As Integer = MaxValue - MinValue
        ' For example, MinValue 5 and MaxValue 15 give range 10, so the result is 5 through 14.
        Return MinValue + [Next](range)
    End Function

    ''' <summary>
    ''' Returns a random number between 0 and <c>MaxValue</c>
    ''' </summary>
    ''' <remarks>This method is not cryptographly secure, since it divides a number</remarks>
    Public Function [Next](MaxValue As Long) As Long
        If MaxValue <= 0 Then
            Throw New ArgumentException()
        End If

        ' Rounds the same way as the Integer overload. MaxValue 1 always gives 0.
        Return CLng(Math.Floor(NextDouble() * MaxValue))
    End Function

    ''' <summary>
    ''' Returns a random number between two longs
    ''' </summary>
    Public Function [Next](MinValue As Long, MaxValue As Long) As Long
        If MaxValue <= MinValue Then
            Throw New ArgumentException()
        End If

        Dim range As Long = MaxValue - MinValue
        Return MinValue + [Next](range)
    End Function

    ''' <summary>
    ''' Returns 0.0 to just below 1.0... not including 1.0 itself.
    ''' </summary>
    ''' <remarks>This method is not cryptographly secure, since it divides a number</remarks>
    Public Function NextDouble() As Double
        Dim b As Byte() = New Byte(7) {}
        _Rnd.GetBytes(b)

        ' The divisor is 2^64, which is UInt64.MaxValue plus one, as a Double.
        Return CDbl(BitConverter.ToUInt64(b, 0)) / (CDbl(ULong.MaxValue) + 1)
    End Function

    ''' <summary>
    ''' Returns a random number between two doubles
    ''' </summary>
    Public Function [Next](MinValue As Double, MaxValue As Double) As Double
        If MaxValue <= MinValue OrElse Double.IsNaN(MinValue) OrElse Double.IsInfinity(MinValue) OrElse Double.IsNaN(maxValue) OrElse
            Double.IsInfinity(maxValue) Then
            Throw New ArgumentException()
        End If

        Dim range As Double = MaxValue - MinValue
        ' For example, MinValue 0 and MaxValue 10 yield values from 0 up to 10.
        Dim result As Double = MinValue + [Next](range)

        ' edge case
        If result < MinValue Then
            Return MinValue
        ElseIf result > MaxValue Then
            Return MaxValue
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Returns a random number between 0 and <c>MaxValue</c>
    ''' </summary>
    ''' <remarks>This method is not cryptographly secure, since it divides a number</remarks>
    Public Function [Next](ByVal MaxValue As Double) As Double
        If MaxValue <= 0 OrElse Double.IsNaN(maxValue) OrElse Double.IsInfinity(maxValue) Then
            Throw New ArgumentException()
        End If

        Dim result As Double = NextDouble() * MaxValue
        ' Caps the result at MaxValue.
        If result > maxValue Then
            Return MaxValue
        Else
            Return result
        End If
    End Function

    ''' <summary>
    ''' Randomly return true or false
    ''' </summary>
    Public Shared Function NextBoolean() As Boolean
        ' Strictly greater, so exactly 0.5 returns False.
        If _SRand.NextDouble() > 0.5 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns a random 32-bit integer
    ''' </summary>
    Public Shared Function NextInteger() As Integer
        Return _SRand.Next
    End Function

    ''' <summary>
    ''' Returns a random 32-bit integer between <c>MinValue</c> and <c>MaxValue</c>
    ''' </summary>
    ''' <remarks>This method is not cryptographly secure, since it divides by a non-0 number</remarks>
    Public Shared Function NextInteger(MinValue As Integer, MaxValue As Integer) As Integer
        Return _SRand.Next(MinValue, MaxValue)
    End Function

    ''' <summary>
    ''' Returns a random number between two doubles
    ''' </summary>
    ''' <remarks>This method is not cryptographly secure, since it divides by a non-0 number</remarks>
    Public Shared Function NextDouble(MinValue As Double, MaxValue As Double) As Double
        Return _SRand.Next(MinValue, MaxValue)
    End Function

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Makes the Random Number Generator unusable
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag is set even when disposing is False, so later calls do nothing.
        If Not disposedValue Then
            If disposing Then
                _Rnd.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' This class declares no finalizer. The call matters only to a derived class that adds
        ' one.
        GC.SuppressFinalize(Me)
    End Sub

End Class
