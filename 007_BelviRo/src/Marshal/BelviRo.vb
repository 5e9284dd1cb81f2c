' Provides small shared helpers: a remotable snapshot of a sequence, an equality comparer keyed by
' a projection, a table of organization names and addresses loaded from an embedded XML resource,
' a temperature held in three scales, and a data rate that turns bytes per second into a scaled
' display string. The types do not call one another, apart from DataSpeedInfo building its nested
' HumanSpeed for display. Oui's table is filled by its shared constructor before any lookup and is
' read under a lock afterward. TemperatureInfo and DataSpeedInfo do their arithmetic in their
' constructors, so later reads are plain field access. DataSpeedInfo's IsDecimal and SpeedType can
' still change afterward; both change formatting, and IsDecimal also changes equality.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Marshal

    ''' <summary>
    ''' Wraps a set of remotable objects so the collection itself can cross an application-domain
    ''' boundary by reference; T is constrained to MarshalByRefObject, so each element also travels
    ''' as a proxy.
    ''' </summary>
    Public Class ByRefItems(Of T As MarshalByRefObject)
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Array captured once at construction; Items hands out this same instance, so a caller
        ''' that writes into it changes what every other holder sees.
        ''' </summary>
        Private ItemsValue As T()

        Public ReadOnly Property Items As T()
            Get
                Return ItemsValue
            End Get
        End Property

        ''' <summary>
        ''' ToArray enumerates TheItems immediately, so later changes to the source sequence are not
        ''' reflected; a Nothing argument throws from ToArray.
        ''' </summary>
        Public Sub New(TheItems As IEnumerable(Of T))
            ItemsValue = TheItems.ToArray
        End Sub

    End Class


End Namespace

''' <summary>
''' Compares items of T by a key projected from each; for example, a Function(o) o.Name extractor
''' over Oui makes two entries equal when their names match, so Distinct or a Dictionary treats them
''' as one.
''' </summary>
Public Class KeyEqualityComparer(Of T, TKey)
    Implements IEqualityComparer(Of T)

    ''' <summary>
    ''' Called on every Equals and GetHashCode, so it should be cheap and give the same key for the
    ''' same item each time.
    ''' </summary>
    Protected ReadOnly keyExtractor As Func(Of T, TKey)

    Public Sub New(keyExtractor As Func(Of T, TKey))
        Me.keyExtractor = keyExtractor
    End Sub

    ''' <summary>
    ''' Calls Equals on x's key, so a reference-type key must not be Nothing. This is Overridable
    ''' while GetHashCode is not, so a subclass that changes equality must stay consistent with the
    ''' key's hash or hashed collections will misplace items.
    ''' </summary>
    Public Overridable Overloads Function Equals(x As T, y As T) As Boolean Implements IEqualityComparer(Of T).Equals
        Return keyExtractor(x).Equals(keyExtractor(y))
    End Function

    ''' <summary>
    ''' Hashes the key alone, matching the base Equals so that equal items land in the same bucket.
    ''' </summary>
    Public Overloads Function GetHashCode(obj As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
        Return keyExtractor(obj).GetHashCode()
    End Function

End Class


Namespace Info

    ''' <summary>
    ''' One organization record plus a process-wide table from numeric keys to records; the shared
    ''' constructor builds the table and LookupOrganization reads it.
    ''' </summary>
    <DebuggerDisplay("{Name}")>
    Public Class Oui

        Public Name As String
        Public Address As String
        Public AsOf As DateTime
        ''' <summary>
        ''' Written only by the shared constructor, then read under a lock in LookupOrganization.
        ''' </summary>
        Private Shared _Lookup As Dictionary(Of UInt32, Oui)

        ''' <summary>
        ''' Runs once, before the first use of Oui, and fills the table from the embedded resource
        ''' "BelviRo.oui.xml". An exception here makes every later use of the type fail, so the
        ''' resource must be embedded under exactly this name.
        ''' </summary>
        Shared Sub New()
            ' Created before the resource is opened, so any early Exit Sub still leaves a usable,
            ' possibly empty, table rather than Nothing.
            _Lookup = New Dictionary(Of UInt32, Oui)
            Dim ResourceStream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("BelviRo.oui.xml")
            Using ResourceStream
                Dim xs As XmlReaderSettings = New XmlReaderSettings
                xs.IgnoreWhitespace = True
                Dim xr As XmlReader = XmlReader.Create(New StreamReader(ResourceStream, True), xs)
                ' The root must be an oui element with version "2" and a date in yyyyMMdd form; if
                ' any check fails, loading stops silently with no entries and every lookup returns
                ' Nothing.
                If Not xr.ReadToFollowing("oui") Then Exit Sub
                If xr.GetAttribute("version") <> "2" Then Exit Sub
                Dim AsOf As DateTime
                ' Passing Nothing as the provider uses the current culture; the same AsOf date is
                ' stamped on every record from this file.
                If Not DateTime.TryParseExact(xr.GetAttribute("date"), "yyyyMMdd", Nothing, System.Globalization.DateTimeStyles.None, AsOf) Then Exit Sub

                ' Each organization element yields one record; ReadToFollowing only moves forward,
                ' so elements are consumed in file order.
                Do While xr.ReadToFollowing("organization")
                    Dim Key As UInt32
                    Dim KeyText As String = xr.GetAttribute("key")
                    Try
                        ' Keys are hexadecimal text, e.g. "1A2B" parses to 6699.
                        Key = UInt32.Parse(KeyText, System.Globalization.NumberStyles.HexNumber)
                    Catch ex As Exception
                        ' A bad key is logged and stored under 0, so several malformed keys
                        ' overwrite one another and the last of them wins.
                        Trace.TraceWarning("Unable to parse OUI organization key. {0}", ex.Message)
                        Key = 0
                    End Try
                    ' Name and address are expected as the first child elements; a missing name,
                    ' or a non-address element after it, ends the whole load and keeps the entries
                    ' read so far.
                    If Not xr.ReadToDescendant("name") Then Exit Sub
                    Dim entry As New Oui With {.AsOf = AsOf,
                                               .Name = xr.ReadElementContentAsString}
                    If Not xr.IsStartElement("address") Then Exit Sub
                    ' Outer whitespace is trimmed first, so the regex only touches line breaks
                    ' inside the address.
                    entry.Address = xr.ReadElementContentAsString.Trim
                    ' Collapses each line break plus the indentation after it into one line feed,
                    ' e.g. "1 Road\n      Town" becomes "1 Road\nTown"; \s also matches line
                    ' breaks, so blank lines in between are removed too.
                    entry.Address = Regex.Replace(entry.Address, "\n\s+", vbLf, RegexOptions.IgnoreCase)
                    ' Item assignment overwrites, so a repeated key keeps the later record.
                    _Lookup.Item(Key) = entry
                Loop

            End Using

        End Sub

        ''' <summary>
        ''' Returns the record for a numeric key, or Nothing when the key was never loaded or
        ''' loading stopped early.
        ''' </summary>
        Public Shared Function LookupOrganization(TheOrganization As UInt32) As Oui
            ' Locks on the table itself; writes happen only during type initialization, which
            ' completes before this can run.
            SyncLock _Lookup
                Dim foundOui As Oui = Nothing
                If _Lookup.TryGetValue(TheOrganization, foundOui) Then
                    Return foundOui
                End If
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the name alone, so lists and string concatenation show just the organization.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>
    ''' A temperature fixed at construction and precomputed in all three scales, so reading any
    ''' scale is a field access. A default instance skips the constructor and reports zero in every
    ''' scale.
    ''' </summary>
    <DebuggerDisplay("{ToString()}")>
    Public Structure TemperatureInfo

        ''' <summary>
        ''' Keeps the input in whichever scale it was given.
        ''' </summary>
        Private ReadOnly _temperature As Double

        Public ReadOnly Property ValueKelvin As Double
        Public ReadOnly Property ValueCelsius As Double
        Public ReadOnly Property ValueFahrenheit As Double

        ''' <summary>
        ''' Converts from the given scale into each of the three, e.g. 100 Celsius gives 373.15
        ''' Kelvin and 212 Fahrenheit. An undefined TemperatureTypes value throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Public Sub New(TemperatureValue As Double, TemperatureType As TemperatureTypes)
            _temperature = TemperatureValue
            ValueKelvin = ToKelvin(TemperatureValue, TemperatureType)
            ValueCelsius = ToCelsius(TemperatureValue, TemperatureType)
            ValueFahrenheit = ToFahrenheit(TemperatureValue, TemperatureType)
        End Sub

        ''' <summary>
        ''' In Visual Basic, 9 / 5 is floating-point division, so the factor is 1.8; e.g. 300 Kelvin
        ''' gives 300*1.8-459.67 = 80.33.
        ''' </summary>
        Private Function ToFahrenheit(Temperature As Double, TemperatureType As TemperatureTypes) As Double
            Select Case TemperatureType
                Case TemperatureInfo.TemperatureTypes.Kelvin
                    Return Temperature * (9 / 5) - 459.67
                Case TemperatureInfo.TemperatureTypes.Celsius
                    Return Temperature * (9 / 5) + 32
                Case TemperatureInfo.TemperatureTypes.Fahrenheit
                    Return Temperature
                Case Else
                    Throw New ArgumentOutOfRangeException("TemperatureType")
            End Select
        End Function

        ''' <summary>
        ''' E.g. 212 Fahrenheit gives (212-32)*5/9 = 100.
        ''' </summary>
        Private Function ToCelsius(Temperature As Double, TemperatureType As TemperatureTypes) As Double
            Select Case TemperatureType
                Case TemperatureInfo.TemperatureTypes.Kelvin
                    Return Temperature - 273.15
                Case TemperatureInfo.TemperatureTypes.Celsius
                    Return Temperature
                Case TemperatureInfo.TemperatureTypes.Fahrenheit
                    Return (Temperature - 32) * (5 / 9)
                Case Else
                    Throw New ArgumentOutOfRangeException("TemperatureType")
            End Select
        End Function

        ''' <summary>
        ''' Shifts Fahrenheit to its absolute scale before scaling, e.g. 32 Fahrenheit gives
        ''' 491.67*5/9 = 273.15.
        ''' </summary>
        Private Function ToKelvin(Temperature As Double, TemperatureType As TemperatureTypes) As Double
            Select Case TemperatureType
                Case TemperatureInfo.TemperatureTypes.Kelvin
                    Return Temperature
                Case TemperatureInfo.TemperatureTypes.Celsius
                    Return Temperature + 273.15
                Case TemperatureInfo.TemperatureTypes.Fahrenheit
                    Return (Temperature + 459.67) * (5 / 9)
                Case Else
                    Throw New ArgumentOutOfRangeException("TemperatureType")
            End Select
        End Function

        ''' <summary>
        ''' FormatString is a custom numeric format; with the default "0.#", 77.04 prints as "77 ˚F"
        ''' and 77.06 as "77.1 ˚F".
        ''' </summary>
        Public Overloads Function ToString(TemperatureType As TemperatureInfo.TemperatureTypes, Optional FormatString As String = "0.#") As String
            Select Case TemperatureType
                Case TemperatureInfo.TemperatureTypes.Celsius
                    Return String.Format("{0} ˚C", Me.ValueCelsius.ToString(FormatString))
                Case TemperatureInfo.TemperatureTypes.Fahrenheit
                    Return String.Format("{0} ˚F", Me.ValueFahrenheit.ToString(FormatString))
                Case TemperatureInfo.TemperatureTypes.Kelvin
                    Return String.Format("{0} ˚K", Me.ValueKelvin.ToString(FormatString))
                Case Else
                    Throw New ArgumentOutOfRangeException("TemperatureType")
            End Select
        End Function

        ''' <summary>
        ''' Defaults to Fahrenheit with one optional decimal, which is also what the debugger shows.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ToString(TemperatureInfo.TemperatureTypes.Fahrenheit)
        End Function

        ''' <summary>
        ''' Kelvin is 0, so an uninitialized TemperatureTypes reads as Kelvin.
        ''' </summary>
        Public Enum TemperatureTypes
            Kelvin
            Fahrenheit
            Celsius
        End Enum

    End Structure

    ''' <summary>
    ''' A transfer rate held as bytes per second, displayed in decimal (1000-based) or binary
    ''' (1024-based) units, as bits or as bytes.
    ''' </summary>
    Public Class DataSpeedInfo

        ''' <summary>
        ''' Binary multiples of 1024; from TB upward they exceed the UInt32 range, so they are
        ''' UInt64.
        ''' </summary>
        Public Const KBBinary As UInt32 = 1024
        Public Const MBBinary As UInt32 = 1048576
        Public Const GBBinary As UInt32 = 1073741824
        Public Const TBBinary As UInt64 = 1099511627776
        Public Const PBBinary As UInt64 = 1125899906842624
        Public Const EBBinary As UInt64 = 1152921504606846976

        ''' <summary>
        ''' Decimal multiples of 1000, with the same split between UInt32 and UInt64.
        ''' </summary>
        Public Const KBDecimal As UInt32 = 1000
        Public Const MBDecimal As UInt32 = 1000000
        Public Const GBDecimal As UInt32 = 1000000000
        Public Const TBDecimal As UInt64 = 1000000000000
        Public Const PBDecimal As UInt64 = 1000000000000000
        Public Const EBDecimal As UInt64 = 1000000000000000000

        ''' <summary>
        ''' The only stored rate; BitsPerSecond is derived from it on each read.
        ''' </summary>
        Private _BytesPerSecond As Double
        ''' <summary>
        ''' Read by ToHumanSpeed, Equals and GetHashCode.
        ''' </summary>
        Private _IsNegative As Boolean
        Private _IsDecimal As Boolean
        Private _SpeedType As SpeedTypes

        Public ReadOnly Property BytesPerSecond As Double
            Get
                Return _BytesPerSecond
            End Get
        End Property

        Public ReadOnly Property BitsPerSecond As Double
            Get
                Return _BytesPerSecond * 8.0
            End Get
        End Property

        Public ReadOnly Property IsNegative As Boolean
            Get
                Return _IsNegative
            End Get
        End Property

        ''' <summary>
        ''' Settable after construction; changes both the unit family ToHumanSpeed picks and the
        ''' result of Equals.
        ''' </summary>
        Public Property IsDecimal As Boolean
            Get
                Return _IsDecimal
            End Get
            Set(value As Boolean)
                _IsDecimal = value
            End Set
        End Property

        ''' <summary>
        ''' Settable after construction; affects display only, not Equals or GetHashCode.
        ''' </summary>
        Public Property SpeedType As SpeedTypes
            Get
                Return _SpeedType
            End Get
            Set(value As SpeedTypes)
                _SpeedType = value
            End Set
        End Property

        ''' <summary>
        ''' When non-empty, ToString returns this text verbatim instead of the computed rate.
        ''' </summary>
        Private OverrideHumanStringValue As String

        Public ReadOnly Property OverrideHumanString As String
            Get
                Return OverrideHumanStringValue
            End Get
        End Property

        ''' <summary>
        ''' Averages the count over the duration, e.g. 1,000,000 bytes over 2 seconds stores 500,000
        ''' bytes per second. Negative counts and zero or negative durations throw.
        ''' </summary>
        Public Sub New(Bytes As Long,
                       Duration As TimeSpan,
                       Optional IsDecimal As Boolean = False,
                       Optional SpeedType As SpeedTypes = SpeedTypes.BitsPerSecond)

            If Bytes < 0 Then Throw New ArgumentException("Bytes must be >= 0.", "Bytes")
            If Duration.TotalSeconds <= 0 Then Throw New ArgumentException("Duration must be > 0.", "Duration")

            Me._BytesPerSecond = Bytes / Duration.TotalSeconds

            Me._IsDecimal = IsDecimal
            Me._SpeedType = SpeedType

        End Sub

        ''' <summary>
        ''' Same as the Long overload without a sign check, since ULong cannot be negative.
        ''' </summary>
        Public Sub New(Bytes As ULong,
               Duration As TimeSpan,
               Optional IsDecimal As Boolean = False,
               Optional SpeedType As SpeedTypes = SpeedTypes.BitsPerSecond)

            If Duration.TotalSeconds <= 0 Then Throw New ArgumentException("Duration must be > 0.", "Duration")

            Me._BytesPerSecond = Bytes / Duration.TotalSeconds

            Me._IsDecimal = IsDecimal
            Me._SpeedType = SpeedType

        End Sub

        ''' <summary>
        ''' Rejects NaN and negatives; positive infinity passes both checks and falls into the last,
        ''' largest-unit branch when formatted.
        ''' </summary>
        Public Sub New(BytesPerSecond As Double,
                       Optional IsDecimal As Boolean = False,
                       Optional SpeedType As SpeedTypes = SpeedTypes.BitsPerSecond)

            If Double.IsNaN(BytesPerSecond) Then Throw New ArgumentException("BytesPerSecond must be a number.", "BytesPerSecond")
            If BytesPerSecond < 0 Then Throw New ArgumentException("BytesPerSecond must be >= 0.", "BytesPerSecond")

            Me._BytesPerSecond = BytesPerSecond

            Me._IsDecimal = IsDecimal
            Me._SpeedType = SpeedType

        End Sub

        ''' <summary>
        ''' Same checks as the rate-only overload; the text is used only by ToString, while
        ''' BytesPerSecond still drives ToHumanSpeed, Equals and GetHashCode.
        ''' </summary>
        Public Sub New(OverrideHumanText As String,
                       BytesPerSecond As Double,
                       Optional IsDecimal As Boolean = False,
                       Optional SpeedType As SpeedTypes = SpeedTypes.BitsPerSecond)

            If Double.IsNaN(BytesPerSecond) Then Throw New ArgumentException("BytesPerSecond must be a number.", "BytesPerSecond")
            If BytesPerSecond < 0 Then Throw New ArgumentException("BytesPerSecond must be >= 0.", "BytesPerSecond")

            Me._BytesPerSecond = BytesPerSecond

            Me._IsDecimal = IsDecimal
            Me._SpeedType = SpeedType
            Me.OverrideHumanStringValue = OverrideHumanText

        End Sub

        ''' <summary>
        ''' Formats the magnitude first, then prepends the current culture's negative sign to the
        ''' number when _IsNegative is set, leaving the unit untouched.
        ''' </summary>
        Public Function ToHumanSpeed() As HumanSpeed

            Dim result As HumanSpeed = ToHumanSpeedPositive()

            If _IsNegative Then

                result.Value = NumberFormatInfo.CurrentInfo.NegativeSign & result.Value

            End If

            Return result

        End Function

        ''' <summary>
        ''' Picks a unit so the scaled number has one to three integer digits, with fewer decimals
        ''' as it grows: two below 10 units, one below 100, none otherwise. Bytes mode tests
        ''' _BytesPerSecond; bits mode tests BitsPerSecond, which is eight times larger.
        ''' </summary>
        Private Function ToHumanSpeedPositive() As HumanSpeed

            If Me.SpeedType = SpeedTypes.BytesPerSecond Then

                If _IsDecimal Then

                    ' E.g. 12,345 bytes per second fails the first two tests, is below 100,000 and
                    ' prints 12.345 as "12.3 kBytes/s".
                    If _BytesPerSecond < 1000 Then

                        Return New HumanSpeed(_BytesPerSecond.ToString("#,0"), "Bytes/s")

                    ElseIf _BytesPerSecond < 10000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000).ToString("#,0.00"), "kBytes/s")

                    ElseIf _BytesPerSecond < 100000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000).ToString("#,0.0"), "kBytes/s")

                    ElseIf _BytesPerSecond < 1000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000).ToString("#,0"), "kBytes/s")

                    ElseIf _BytesPerSecond < 10000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000).ToString("#,0.00"), "mBytes/s")

                    ElseIf _BytesPerSecond < 100000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000).ToString("#,0.0"), "mBytes/s")

                    ElseIf _BytesPerSecond < 1000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000).ToString("#,0"), "mBytes/s")

                    ElseIf _BytesPerSecond < 10000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000).ToString("#,0.00"), "gBytes/s")

                    ElseIf _BytesPerSecond < 100000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000).ToString("#,0.0"), "gBytes/s")

                    ElseIf _BytesPerSecond < 1000000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000).ToString("#,0"), "gBytes/s")

                    ElseIf _BytesPerSecond < 10000000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000).ToString("#,0.00"), "tBytes/s")

                    ElseIf _BytesPerSecond < 100000000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000).ToString("#,0.0"), "tBytes/s")

                    ElseIf _BytesPerSecond < 1000000000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000).ToString("#,0"), "tBytes/s")

                    ElseIf _BytesPerSecond < 10000000000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000000).ToString("#,0.00"), "pBytes/s")

                    ElseIf _BytesPerSecond < 100000000000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000000).ToString("#,0.0"), "pBytes/s")

                    ElseIf _BytesPerSecond < 1000000000000000000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000000).ToString("#,0"), "pBytes/s")

                    ElseIf _BytesPerSecond < 10000000000000000000R Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000000000).ToString("#,0.00"), "eBytes/s")

                    ElseIf _BytesPerSecond < 100000000000000000000R Then

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000000000).ToString("#,0.0"), "eBytes/s")

                    Else

                        Return New HumanSpeed((_BytesPerSecond / 1000000000000000000).ToString("#,0"), "eBytes/s")

                    End If

                Else

                    ' Powers of 1024, e.g. 1,500,000 bytes per second is below 10,485,760, so
                    ' 1,500,000/1,048,576 = 1.4305 prints "1.43 MBytes/s".
                    If _BytesPerSecond < 1024 Then

                        Return New HumanSpeed(_BytesPerSecond.ToString("#,0"), "Bytes/s")

                    ElseIf _BytesPerSecond < 10240 Then

                        Return New HumanSpeed((_BytesPerSecond / 1024).ToString("#,0.00"), "KBytes/s")

                    ElseIf _BytesPerSecond < 102400 Then

                        Return New HumanSpeed((_BytesPerSecond / 1024).ToString("#,0.0"), "KBytes/s")

                    ElseIf _BytesPerSecond < 1048576 Then

                        Return New HumanSpeed((_BytesPerSecond / 1024).ToString("#,0"), "KBytes/s")

                    ElseIf _BytesPerSecond < 10485760 Then

                        Return New HumanSpeed((_BytesPerSecond / 1048576).ToString("#,0.00"), "MBytes/s")

                    ElseIf _BytesPerSecond < 104857600 Then

                        Return New HumanSpeed((_BytesPerSecond / 1048576).ToString("#,0.0"), "MBytes/s")

                    ElseIf _BytesPerSecond < 1073741824 Then

                        Return New HumanSpeed((_BytesPerSecond / 1048576).ToString("#,0"), "MBytes/s")

                    ElseIf _BytesPerSecond < 10737418240 Then

                        Return New HumanSpeed((_BytesPerSecond / 1073741824).ToString("#,0.00"), "GBytes/s")

                    ElseIf _BytesPerSecond < 107374182400 Then

                        Return New HumanSpeed((_BytesPerSecond / 1073741824).ToString("#,0.0"), "GBytes/s")

                    ElseIf _BytesPerSecond < 1099511627776 Then

                        Return New HumanSpeed((_BytesPerSecond / 1073741824).ToString("#,0"), "GBytes/s")

                    ElseIf _BytesPerSecond < 10995116277760 Then

                        Return New HumanSpeed((_BytesPerSecond / 1099511627776).ToString("#,0.00"), "TBytes/s")

                    ElseIf _BytesPerSecond < 109951162777600 Then

                        Return New HumanSpeed((_BytesPerSecond / 1099511627776).ToString("#,0.0"), "TBytes/s")

                    ElseIf _BytesPerSecond < 1125899906842624 Then

                        Return New HumanSpeed((_BytesPerSecond / 1099511627776).ToString("#,0"), "TBytes/s")

                    ElseIf _BytesPerSecond < 11258999068426240 Then

                        Return New HumanSpeed((_BytesPerSecond / 1125899906842624).ToString("#,0.00"), "PBytes/s")

                    ElseIf _BytesPerSecond < 112589990684262400 Then

                        Return New HumanSpeed((_BytesPerSecond / 1125899906842624).ToString("#,0.0"), "PBytes/s")

                    ElseIf _BytesPerSecond < 1152921504606847000 Then

                        Return New HumanSpeed((_BytesPerSecond / 1125899906842624).ToString("#,0"), "PBytes/s")

                    ElseIf _BytesPerSecond < 11529215046068470000R Then

                        Return New HumanSpeed((_BytesPerSecond / 1152921504606847000).ToString("#,0.00"), "EBytes/s")

                    ElseIf _BytesPerSecond < 115292150460684700000R Then

                        Return New HumanSpeed((_BytesPerSecond / 1152921504606847000).ToString("#,0.0"), "EBytes/s")

                    Else

                        Return New HumanSpeed((_BytesPerSecond / 1152921504606847000).ToString("#,0"), "EBytes/s")

                    End If

                End If

            Else

                ' E.g. 5,000 bytes per second is 40,000 bits, below 100,000, so 40,000/1000 prints
                ' "40.0 kbit/s".
                If _IsDecimal Then

                    If BitsPerSecond < 1000 Then

                        Return New HumanSpeed(BitsPerSecond.ToString("#,0"), "bit/s")

                    ElseIf BitsPerSecond < 10000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000).ToString("#,0.00"), "kbit/s")

                    ElseIf BitsPerSecond < 100000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000).ToString("#,0.0"), "kbit/s")

                    ElseIf BitsPerSecond < 1000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000).ToString("#,0"), "kbit/s")

                    ElseIf BitsPerSecond < 10000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000).ToString("#,0.00"), "mbit/s")

                    ElseIf BitsPerSecond < 100000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000).ToString("#,0.0"), "mbit/s")

                    ElseIf BitsPerSecond < 1000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000).ToString("#,0"), "mbit/s")

                    ElseIf BitsPerSecond < 10000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000).ToString("#,0.00"), "gbit/s")

                    ElseIf BitsPerSecond < 100000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000).ToString("#,0.0"), "gbit/s")

                    ElseIf BitsPerSecond < 1000000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000).ToString("#,0"), "gbit/s")

                    ElseIf BitsPerSecond < 10000000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000000).ToString("#,0.00"), "tbit/s")

                    ElseIf BitsPerSecond < 100000000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000000).ToString("#,0.0"), "tbit/s")

                    ElseIf BitsPerSecond < 1000000000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000000).ToString("#,0"), "tbit/s")

                    ElseIf BitsPerSecond < 10000000000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000000000).ToString("#,0.00"), "pbit/s")

                    ElseIf BitsPerSecond < 100000000000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000000000).ToString("#,0.0"), "pbit/s")

                    ElseIf BitsPerSecond < 1000000000000000000 Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000000000).ToString("#,0"), "pbit/s")

                    ElseIf BitsPerSecond < 10000000000000000000R Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000000000000).ToString("#,0.00"), "ebit/s")

                    ElseIf BitsPerSecond < 100000000000000000000R Then

                        Return New HumanSpeed((BitsPerSecond / 1000000000000000000).ToString("#,0.0"), "ebit/s")

                    Else

                        Return New HumanSpeed((BitsPerSecond / 1000000000000000000).ToString("#,0"), "ebit/s")

                    End If

                Else

                    ' The same 40,000 bits is below 102,400, so 40,000/1024 = 39.0625 rounds to
                    ' "39.1 Kbit/s".
                    If BitsPerSecond < 1024 Then

                        Return New HumanSpeed(BitsPerSecond.ToString("#,0"), "bit/s")

                    ElseIf BitsPerSecond < 10240 Then

                        Return New HumanSpeed((BitsPerSecond / 1024).ToString("#,0.00"), "Kbit/s")

                    ElseIf BitsPerSecond < 102400 Then

                        Return New HumanSpeed((BitsPerSecond / 1024).ToString("#,0.0"), "Kbit/s")

                    ElseIf BitsPerSecond < 1048576 Then

                        Return New HumanSpeed((BitsPerSecond / 1024).ToString("#,0"), "Kbit/s")

                    ElseIf BitsPerSecond < 10485760 Then

                        Return New HumanSpeed((BitsPerSecond / 1048576).ToString("#,0.00"), "Mbit/s")

                    ElseIf BitsPerSecond < 104857600 Then

                        Return New HumanSpeed((BitsPerSecond / 1048576).ToString("#,0.0"), "Mbit/s")

                    ElseIf BitsPerSecond < 1073741824 Then

                        Return New HumanSpeed((BitsPerSecond / 1048576).ToString("#,0"), "Mbit/s")

                    ElseIf BitsPerSecond < 10737418240 Then

                        Return New HumanSpeed((BitsPerSecond / 1073741824).ToString("#,0.00"), "Gbit/s")

                    ElseIf BitsPerSecond < 107374182400 Then

                        Return New HumanSpeed((BitsPerSecond / 1073741824).ToString("#,0.0"), "Gbit/s")

                    ElseIf BitsPerSecond < 1099511627776 Then

                        Return New HumanSpeed((BitsPerSecond / 1073741824).ToString("#,0"), "Gbit/s")

                    ElseIf BitsPerSecond < 10995116277760 Then

                        Return New HumanSpeed((BitsPerSecond / 1099511627776).ToString("#,0.00"), "Tbit/s")

                    ElseIf BitsPerSecond < 109951162777600 Then

                        Return New HumanSpeed((BitsPerSecond / 1099511627776).ToString("#,0.0"), "Tbit/s")

                    ElseIf BitsPerSecond < 1125899906842624 Then

                        Return New HumanSpeed((BitsPerSecond / 1099511627776).ToString("#,0"), "Tbit/s")

                    ElseIf BitsPerSecond < 11258999068426240 Then

                        Return New HumanSpeed((BitsPerSecond / 1125899906842624).ToString("#,0.00"), "Pbit/s")

                    ElseIf BitsPerSecond < 112589990684262400 Then

                        Return New HumanSpeed((BitsPerSecond / 1125899906842624).ToString("#,0.0"), "Pbit/s")

                    ElseIf BitsPerSecond < 1152921504606847000 Then

                        Return New HumanSpeed((BitsPerSecond / 1125899906842624).ToString("#,0"), "Pbit/s")

                    ElseIf BitsPerSecond < 11529215046068470000R Then

                        Return New HumanSpeed((BitsPerSecond / 1152921504606847000).ToString("#,0.00"), "Ebit/s")

                    ElseIf BitsPerSecond < 115292150460684700000R Then

                        Return New HumanSpeed((BitsPerSecond / 1152921504606847000).ToString("#,0.0"), "Ebit/s")

                    Else

                        Return New HumanSpeed((BitsPerSecond / 1152921504606847000).ToString("#,0"), "Ebit/s")

                    End If

                End If

            End If

        End Function

        ''' <summary>
        ''' Nothing and "" compare equal in Visual Basic, so both fall through to the computed text;
        ''' e.g. 500,000 bytes per second with default options is 4,000,000 bits and gives "3.81
        ''' Mbit/s".
        ''' </summary>
        Public Overrides Function ToString() As String

            If OverrideHumanString <> "" Then

                Return OverrideHumanString

            End If

            Return ToHumanSpeed.ToString

        End Function

        ''' <summary>
        ''' Compares the rate, the sign flag and IsDecimal only; SpeedType and the override text are
        ''' ignored, so a bits instance equals a bytes instance with the same rate. The Double
        ''' comparison is exact.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean

            Dim other As DataSpeedInfo = TryCast(obj, DataSpeedInfo)
            If other Is Nothing Then Return False
            Return _BytesPerSecond = other.BytesPerSecond AndAlso
                _IsNegative = other.IsNegative AndAlso
                _IsDecimal = other.IsDecimal

        End Function

        ''' <summary>
        ''' Combines the same three fields that Equals uses, so equal instances share a hash code.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Return _BytesPerSecond.GetHashCode Xor
                _IsNegative.GetHashCode Xor
                _IsDecimal.GetHashCode

        End Function

        ''' <summary>
        ''' Number text and unit are held separately; Value is a writable field, which ToHumanSpeed
        ''' relies on to add the sign afterward.
        ''' </summary>
        Public Class HumanSpeed

            Public Value As String
            Public Unit As String

            Public Sub New(TheValue As String, TheUnit As String)

                Value = TheValue
                Unit = TheUnit

            End Sub

            ''' <summary>
            ''' Joins with a single space, e.g. "12.3 kBytes/s".
            ''' </summary>
            Public Overrides Function ToString() As String

                Return Value & " " & Unit

            End Function

        End Class

        ''' <summary>
        ''' BitsPerSecond is 0 and is the default in every constructor.
        ''' </summary>
        Public Enum SpeedTypes
            BitsPerSecond
            BytesPerSecond
        End Enum

    End Class

End Namespace
