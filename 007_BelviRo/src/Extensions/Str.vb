Imports BelviRo.Info

Namespace Extensions
    Public Module Str
        ''' <summary>
        ''' Mean length of the year in days. ToHumanTimespan uses it to count years, so 365 days
        ''' gives 0 years and 365 days, while 366 days gives 1 year and about 18 hours.
        ''' </summary>
        Public ReadOnly DaysInYear As Double = 365.242199

#Region "Common Formatters"
        ''' <summary>
        ''' Checks if the sentence ends with a period. If not, adds one and returns
        ''' </summary>
        ''' <param name="Text">The text to check</param>
        ''' <returns>Text with the period added if necessary</returns>
        Public Function EnsurePeriodAtEnd(Text As String) As String
            ' In VB, Nothing = "" is True, so Nothing is returned unchanged.
            If Text = "" Then Return Text
            ' Only a final "." counts, so "Done!" becomes "Done!.".
            If Not Text.EndsWith(".") Then
                Return Text & "."
            Else
                Return Text
            End If
        End Function

        ''' <summary>
        ''' Trims a string to convenient text bounds
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function TrimToText(TheDirtyText As String) As String
            ' Only these five characters are trimmed from the ends. Other Unicode whitespace
            ' stays. Nothing throws.
            Return TheDirtyText.Trim({" "c, CChar(vbCr), CChar(vbLf), CChar(vbTab), CChar(vbNullChar)})
        End Function

        ''' <summary>
        ''' Trims non-printable ascii characters from the specified string
        ''' </summary>
        ''' <param name="Text">The string to search for non printable ascii characters</param>
        ''' <param name="TrimSpace">Specifies whether to trim whitespace as well</param>
        ''' <returns>Trimmed string</returns>
        <Runtime.CompilerServices.Extension>
        Public Function TrimNonPrintableAscii(Text As String, Optional TrimSpace As Boolean = True) As String
            ' Nothing passes through as Nothing.
            If Text Is Nothing Then Return Nothing

            ' The output is never longer than the input, so the input length is enough capacity.
            Dim CleanText As New Text.StringBuilder(Text.Length)
            For l = 0 To Text.Length - 1
                ' Only 0x20 through 0x7E are kept. Tabs, line breaks and all non-ASCII characters
                ' are removed rather than replaced, so "a\tb" becomes "ab".
                If Text(l) >= " "c Then
                    If Text(l) <= "~"c Then
                        CleanText.Append(Text(l))
                    End If
                End If
            Next

            If TrimSpace Then
                ' Spaces are the only whitespace that can remain at this point.
                Return CleanText.ToString.Trim
            Else
                Return CleanText.ToString
            End If

        End Function
#End Region

        ''' <summary>
        ''' Ensures the Text is unique in the list of all other potential values
        ''' </summary>
        ''' <param name="TheText">The text to make unique</param>
        ''' <param name="TheExistingTexts">The list of existing texts to check for uniqueness against</param>
        ''' <param name="Comparer">Optional custom comparer [Default StringComparer.Ordinal]</param>
        ''' <returns>The unique text</returns>
        <Runtime.CompilerServices.Extension>
        Public Function MakeUnique(TheText As String, TheExistingTexts As IEnumerable(Of String), Optional Comparer As IEqualityComparer(Of String) = Nothing) As String
            ' The default comparison is ordinal and case-sensitive, so "a" and "A" do not collide.
            If Comparer Is Nothing Then Comparer = StringComparer.Ordinal
            Dim Result = TheText
            Dim Index = 1
            ' The suffix is always added to the original text, never stacked: "Doc" against
            ' {"Doc", "Doc (1)"} gives "Doc (2)". Contains re-enumerates the sequence on every
            ' probe, so a lazy source is re-evaluated each time.
            Do While TheExistingTexts.Contains(Result, Comparer)
                Result = TheText & " (" & Index.ToString & ")"
                Index += 1
            Loop
            Return Result
        End Function

#Region "Hash String"
        ''' <summary>
        ''' Gets the SHA256 string in hexadecimal form
        ''' </summary>
        ''' <param name="Text"></param>
        ''' <returns></returns>
        Public Function GetHashString(Text As String) As String
            ' The result is lowercase hex, 64 characters for SHA-256.
            Using Algorithm = Security.Cryptography.SHA256.Create
                Return GetHashString(Text, Algorithm)
            End Using
        End Function
        ''' <summary>
        ''' Gets the hash string using the specified algorithm
        ''' </summary>
        ''' <param name="Text"></param>
        ''' <param name="Algorithm">!REQUIRED! Create the algorithm like Security.Cryptography.SHA256.Create</param>
        ''' <returns></returns>
        Public Function GetHashString(Text As String, Algorithm As Security.Cryptography.HashAlgorithm) As String
            ' The text is hashed as UTF-8 bytes, so equal strings give equal hashes on any
            ' platform. Nothing text throws. This method does not dispose the algorithm.
            Return ToHex(Algorithm.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Text)))
        End Function
        ''' <summary>
        ''' Converts the byte array into text in Hex
        ''' </summary>
        <Runtime.CompilerServices.Extension()>
        Public Function ToHex(Bytes As Byte(), Optional Offset As Integer = 0, Optional Length As Integer = 0) As String
            Dim Result As New Text.StringBuilder(Bytes.Length * 2)
            ' A Length of 0 means the whole array length regardless of Offset, so a non-zero
            ' Offset needs an explicit Length. Each byte becomes two lowercase hex digits.
            If Length = 0 Then Length = Bytes.Length
            For b = Offset To Offset + Length - 1
                Result.Append(Bytes(b).ToString("x2"))
            Next
            Return Result.ToString
        End Function
#End Region

#Region "Temperature"
        ''' <summary>
        ''' Converts the specified temperature to celsius
        ''' </summary>
        ''' <param name="Temperature">Temperature input</param>
        ''' <param name="InputType">The type of temperature input</param>
        ''' <returns>Returns the temperature in Celsius</returns>
        Public Function ToCelsius(Temperature As Double, InputType As TemperatureInfo.TemperatureTypes) As Double
            Dim Converter As New TemperatureInfo(Temperature, InputType)
            Return Converter.ValueCelsius
        End Function

        ''' <summary>
        ''' Converts the specified temperature to Kelvin
        ''' </summary>
        ''' <param name="Temperature">Temperature input</param>
        ''' <param name="InputType">The type of temperature input</param>
        ''' <returns>Returns the temperature in Kelvin</returns>
        Public Function ToKelvin(Temperature As Double, InputType As TemperatureInfo.TemperatureTypes) As Double
            Dim Converter As New TemperatureInfo(Temperature, InputType)
            Return Converter.ValueKelvin
        End Function

        ''' <summary>
        ''' Converts the specified temperature to Fahrenheit
        ''' </summary>
        ''' <param name="Temperature">Temperature input</param>
        ''' <param name="InputType">The type of temperature input</param>
        ''' <returns>Returns the temperature in Fahrenheit</returns>
        Public Function ToFahrenheit(Temperature As Double, InputType As TemperatureInfo.TemperatureTypes) As Double
            Dim Converter As New TemperatureInfo(Temperature, InputType)
            Return Converter.ValueFahrenheit
        End Function

        ''' <summary>
        ''' Converts the value to user-readable text
        ''' </summary>
        ''' <param name="Temperature">Input value - if Nothing, returns "--".</param>
        ''' <param name="IsOutputFahrenheit">Specifies whether the output is fahrenheit</param>
        ''' <param name="IsInputCelsius">Specifies whether the input is celsius - if False. the input is fahrenheit</param>
        ''' <param name="IsTemperatureRelative">Specifies whether the temperature is a relative temperature (true) or a general temperature (false)</param>
        ''' <param name="FormatString">Formatting string for the output value</param>
        ''' <param name="useUnit">When False, the scale symbol (˚C or ˚F) is left off</param>
        ''' <param name="formatValue">When False, FormatString is not applied and the number is written as is</param>
        ''' <returns>User-presentable string for the input value</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function ToTemperatureText(Temperature As Double?, Optional IsOutputFahrenheit As Boolean = False, Optional IsInputCelsius As Boolean = True, Optional IsTemperatureRelative As Boolean = False, Optional FormatString As String = "0.#", Optional useUnit As Boolean = True, Optional formatValue As Boolean = True) As String
            If Temperature Is Nothing Then
                ' An absent value shows as "--" rather than as a number.
                Return "--"
            Else
                Return ToTemperatureText(Temperature.Value, IsOutputFahrenheit, IsInputCelsius, IsTemperatureRelative, FormatString, useUnit, formatValue)
            End If
        End Function

        ''' <summary>
        ''' Converts the value to user-readable text
        ''' </summary>
        ''' <param name="Temperature">Input value</param>
        ''' <param name="IsOutputFahrenheit">Specifies whether the output is fahrenheit</param>
        ''' <param name="IsInputCelsius">Specifies whether the input is celsius - if False. the input is fahrenheit</param>
        ''' <param name="IsTemperatureRelative">Specifies whether the temperature is a relative temperature (true) or a general temperature (false)</param>
        ''' <param name="FormatString">Formatting string for the output value</param>
        ''' <param name="useUnit">When False, the scale symbol (˚C or ˚F) is left off</param>
        ''' <param name="formatValue">When False, FormatString is not applied and the number is written as is</param>
        ''' <returns>User-presentable string for the input value</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function ToTemperatureText(Temperature As Double, Optional IsOutputFahrenheit As Boolean = False, Optional IsInputCelsius As Boolean = True, Optional IsTemperatureRelative As Boolean = False, Optional FormatString As String = "0.#", Optional useUnit As Boolean = True, Optional formatValue As Boolean = True) As String
            If Not formatValue Then FormatString = ""
            Dim Unit = If(useUnit, If(IsOutputFahrenheit, "˚F", "˚C"), "")
            If IsOutputFahrenheit Then
                If IsInputCelsius Then
                    ' FormatString is spliced into a composite format item, so it must not contain
                    ' braces. The current culture decides the decimal separator. A relative value
                    ' is a difference and gets no 32 offset: 10 °C gives 50 °F, but a 10 °C rise
                    ' gives 18 °F.
                    Return String.Format("{0:" & FormatString & "}" & Unit, Temperature * 1.8 + If(IsTemperatureRelative, 0, 32))
                Else
                    ' When input and output are both Fahrenheit the value is not converted, and
                    ' IsTemperatureRelative has no effect.
                    Return String.Format("{0:" & FormatString & "}" & Unit, Temperature)
                End If
            Else
                If IsInputCelsius Then
                    Return String.Format("{0:" & FormatString & "}" & Unit, Temperature)
                Else
                    ' The factor is 5/9. For example, 212 °F gives (212 - 32) × 5/9 = 100 °C, and
                    ' a relative 18 °F gives 10 °C.
                    Return String.Format("{0:" & FormatString & "}" & Unit, (Temperature - If(IsTemperatureRelative, 0, 32)) * 0.5555555555555556)
                End If
            End If
        End Function

        ''' <summary>
        ''' Converts the value into the correct scale of temperature
        ''' </summary>
        ''' <param name="Temperature">Input value</param>
        ''' <param name="IsOutputFahrenheit">Specifies whether the output is fahrenheit</param>
        ''' <param name="IsInputCelsius">Specifies whether the input is celsius - if False. the input is fahrenheit</param>
        ''' <param name="IsTemperatureRelative">Specifies whether the temperature is a relative temperature (true) or a general temperature (false)</param>
        ''' <returns>Input value formatted as the output scale</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function ToTemperature(Temperature As Integer, IsOutputFahrenheit As Boolean, Optional IsInputCelsius As Boolean = True, Optional IsTemperatureRelative As Boolean = False) As Double
            Return ToTemperature(CDbl(Temperature), IsOutputFahrenheit, IsInputCelsius, IsTemperatureRelative)
        End Function
        ''' <summary>
        ''' Converts the value into the correct scale of temperature
        ''' </summary>
        ''' <param name="Temperature">Input value - if Nothing, returns 32 for fahrenheit and 0 for celsius outputs.</param>
        ''' <param name="IsOutputFahrenheit">Specifies whether the output is fahrenheit</param>
        ''' <param name="IsInputCelsius">Specifies whether the input is celsius - if False. the input is fahrenheit</param>
        ''' <param name="IsTemperatureRelative">Specifies whether the temperature is a relative temperature (true) or a general temperature (false)</param>
        ''' <returns>Input value formatted as the output scale</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function ToTemperature(Temperature As Integer?, IsOutputFahrenheit As Boolean, Optional IsInputCelsius As Boolean = True, Optional IsTemperatureRelative As Boolean = False) As Double
            If Temperature Is Nothing Then
                ' An absent value maps to water's freezing point in the output scale, even when
                ' IsTemperatureRelative is set.
                If IsOutputFahrenheit Then Return 32
                Return 0
            End If
            ' The Integer overload handles the conversion by widening to Double.
            Return ToTemperature(Temperature.Value, IsOutputFahrenheit, IsInputCelsius, IsTemperatureRelative)
        End Function
        ''' <summary>
        ''' Converts the value into the correct scale of temperature
        ''' </summary>
        ''' <param name="Temperature">Input value - if Nothing, returns 32 for fahrenheit and 0 for celsius outputs.</param>
        ''' <param name="IsOutputFahrenheit">Specifies whether the output is fahrenheit</param>
        ''' <param name="IsInputCelsius">Specifies whether the input is celsius - if False. the input is fahrenheit</param>
        ''' <param name="IsTemperatureRelative">Specifies whether the temperature is a relative temperature (true) or a general temperature (false)</param>
        ''' <returns>Input value formatted as the output scale</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function ToTemperature(Temperature As Double?, IsOutputFahrenheit As Boolean, Optional IsInputCelsius As Boolean = True, Optional IsTemperatureRelative As Boolean = False) As Double
            If Temperature Is Nothing Then
                If IsOutputFahrenheit Then Return 32
                Return 0
            End If
            Return ToTemperature(Temperature.Value, IsOutputFahrenheit, IsInputCelsius, IsTemperatureRelative)
        End Function
        ''' <summary>
        ''' Converts the value into the correct scale of temperature
        ''' </summary>
        ''' <param name="Temperature">Input value</param>
        ''' <param name="IsOutputFahrenheit">Specifies whether the output is fahrenheit</param>
        ''' <param name="IsInputCelsius">Specifies whether the input is celsius - if False. the input is fahrenheit</param>
        ''' <param name="IsTemperatureRelative">Specifies whether the temperature is a relative temperature (true) or a general temperature (false)</param>
        ''' <returns>Input value formatted as the output scale</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function ToTemperature(Temperature As Double, IsOutputFahrenheit As Boolean, Optional IsInputCelsius As Boolean = True, Optional IsTemperatureRelative As Boolean = False) As Double
            If IsOutputFahrenheit Then
                If IsInputCelsius Then
                    ' This is the same arithmetic as ToTemperatureText, without formatting.
                    Return Temperature * 1.8 + If(IsTemperatureRelative, 0, 32)
                Else
                    Return Temperature
                End If
            Else
                If IsInputCelsius Then
                    Return Temperature
                Else
                    Return (Temperature - If(IsTemperatureRelative, 0, 32)) * 0.5555555555555556
                End If
            End If
        End Function
#End Region

#Region "Sizes"
        ''' <summary>
        ''' Converts the value to a Data size string
        ''' </summary>
        ''' <param name="Size">The number to convert</param>
        ''' <param name="IsDecimal">Specifies to use 1000 instead of 1024. Defaults to False.</param>
        ''' <returns></returns>
        Public Function ToHumanSize(Size As Int64, Optional IsDecimal As Boolean = False) As String
            Return New DataSizeInfo(Size, IsDecimal).ToString
        End Function
        ''' <summary>
        ''' Converts the value to a Data size string
        ''' </summary>
        ''' <param name="Size">The number to convert</param>
        ''' <param name="IsDecimal">Specifies to use 1000 instead of 1024. Defaults to False.</param>
        ''' <returns></returns>
        <CLSCompliant(False)>
        <Runtime.CompilerServices.Extension>
        Public Function ToHumanSize(Size As UInt64, Optional IsDecimal As Boolean = False) As String
            Return New DataSizeInfo(Size, IsDecimal).ToString
        End Function
        ''' <summary>
        ''' Converts the value to a Data size string
        ''' </summary>
        ''' <param name="Size">The number to convert</param>
        ''' <param name="IsDecimal">Specifies to use 1000 instead of 1024. Defaults to False.</param>
        ''' <returns></returns>
        <CLSCompliant(False)>
        Public Function ToHumanSize(Size As Numerics.BigInteger, Optional IsDecimal As Boolean = False) As String
            Try
                ' CULng throws OverflowException for negative values as well as ones above
                ' UInt64.MaxValue, so both produce the text for UInt64.MaxValue.
                Return New DataSizeInfo(CULng(Size), IsDecimal).ToString
            Catch ex As OverflowException
                ' Go with the biggest we can handle
                Return New DataSizeInfo(UInt64.MaxValue, IsDecimal).ToString
            End Try
        End Function
#End Region

#Region "Speed"
        ''' <summary>
        ''' Converts the specified values to a human-presentable speed
        ''' </summary>
        ''' <param name="Bytes">The number of bytes</param>
        ''' <param name="Duration">The duration that the bytes were transferred over</param>
        ''' <param name="IsDecimal">Specifies whether to use 1000 (true) or 1024 (false) for calculations</param>
        ''' <param name="SpeedType"></param>
        ''' <returns></returns>
        Public Function ToHumanSpeed(Bytes As Int64, Duration As TimeSpan, Optional IsDecimal As Boolean = False, Optional SpeedType As DataSpeedInfo.SpeedTypes = DataSpeedInfo.SpeedTypes.BitsPerSecond) As String
            Return New DataSpeedInfo(Bytes, Duration, IsDecimal, SpeedType).ToString
        End Function
        ''' <summary>
        ''' Converts the specified values to a human-presentable speed
        ''' </summary>
        ''' <param name="Bytes">The number of bytes</param>
        ''' <param name="Duration">The duration that the bytes were transferred over</param>
        ''' <param name="IsDecimal">Specifies whether to use 1000 (true) or 1024 (false) for calculations</param>
        ''' <param name="SpeedType"></param>
        ''' <returns></returns>
        <CLSCompliant(False)>
        Public Function ToHumanSpeed(Bytes As UInt64, Duration As TimeSpan, Optional IsDecimal As Boolean = False, Optional SpeedType As DataSpeedInfo.SpeedTypes = DataSpeedInfo.SpeedTypes.BitsPerSecond) As String
            Return New DataSpeedInfo(Bytes, Duration, IsDecimal, SpeedType).ToString
        End Function
        ''' <summary>
        ''' Converts the specified values to a human-presentable speed
        ''' </summary>
        ''' <param name="Bytes">The number of bytes</param>
        ''' <param name="Duration">The duration that the bytes were transferred over</param>
        ''' <param name="IsDecimal">Specifies whether to use 1000 (true) or 1024 (false) for calculations</param>
        ''' <param name="SpeedType"></param>
        ''' <returns></returns>
        <CLSCompliant(False)>
        Public Function ToHumanSpeed(Bytes As Numerics.BigInteger, Duration As TimeSpan, Optional IsDecimal As Boolean = False, Optional SpeedType As DataSpeedInfo.SpeedTypes = DataSpeedInfo.SpeedTypes.BitsPerSecond) As String
            Try
                ' As with ToHumanSize, a negative or oversize count is reported as UInt64.MaxValue
                ' bytes.
                Return New DataSpeedInfo(CULng(Bytes), Duration, IsDecimal, SpeedType).ToString
            Catch ex As OverflowException
                Return New DataSpeedInfo(UInt64.MaxValue, Duration, IsDecimal, SpeedType).ToString
            End Try
        End Function
#End Region

#Region "Time"
        ''' <summary>
        ''' Converts the specified time into a human-readable format
        ''' </summary>
        ''' <param name="TheValue"></param>
        ''' <returns></returns>
        ''' <remarks>Always does 2 fields</remarks>
        <Runtime.CompilerServices.Extension()>
        Public Function ToHumanTimespan(TheValue As TimeSpan, Optional TimespanForm As TimespanForms = TimespanForms.NoTime) As String
            ' Floor makes years whole. The fractional year stays in TheValue and feeds the day
            ' count.
            Dim years = CInt(Math.Floor(TheValue.TotalDays / BelviRo.Extensions.Str.DaysInYear))
            If years Then TheValue -= TimeSpan.FromDays(BelviRo.Extensions.Str.DaysInYear * years)

            ' After years are removed, the remainder is under one day, so ToHumanTimespanTime
            ' never sees 24 or more hours.
            Dim days = CInt(Math.Floor(TheValue.TotalDays))
            TheValue -= TimeSpan.FromDays(days)

            ' Time to add pieces
            Dim result As New Text.StringBuilder

            Select Case TimespanForm
                Case TimespanForms.NoTime
                    ' nothing special
                Case TimespanForms.ShortTime
                    ' nothing special
                Case TimespanForms.LongTime
                    ' nothing special
            End Select

            ' For example, 400 days gives 400 / 365.242199 = 1.095, so 1 year; the remainder of
            ' 34.76 days gives "1 year, 34 days". NoTime and Approximate never add a time part
            ' once there are years.
            If years Then
                Dim fields = 1
                result.Append($"{years} year{If(years = 1, "", "s")}")
                If days > 0 Then
                    result.Append($", {days} day{If(days = 1, "", "s")}")
                    fields += 1
                End If

                If TheValue.Ticks Then
                    Select Case TimespanForm
                        Case TimespanForms.ShortTime, TimespanForms.LongTime
                            result.Append(", " & ToHumanTimespanTime(TheValue, TimespanForm))
                        Case TimespanForms.ApproximateLong
                            ' ApproximateLong adds one time unit, without seconds, only when no
                            ' days were written.
                            If fields < 2 Then result.Append(", " & ToHumanTimespanTime(TheValue, TimespanForms.LongTime, 1, False))
                    End Select
                End If
            ElseIf days Then
                ' the day is the first and will be the most significant
                result.Append($"{days} day{If(days = 1, "", "s")}")
                If TheValue.Ticks Then
                    ' There's time left
                    Select Case TimespanForm
                        Case TimespanForms.ShortTime, TimespanForms.LongTime
                            result.Append(", " & ToHumanTimespanTime(TheValue, TimespanForm))
                        Case TimespanForms.ApproximateLong
                            ' ApproximateLong adds only the largest time unit, without seconds,
                            ' e.g. "2 days, 3 hours".
                            result.Append(", " & ToHumanTimespanTime(TheValue, TimespanForms.LongTime, 1, False))
                    End Select
                End If
            Else
                ' has less than 1 day
                Select Case TimespanForm
                    Case TimespanForms.NoTime
                        ' Under one day, NoTime is formatted the same as ShortTime.
                        result.Append(ToHumanTimespanTime(TheValue, TimespanForms.ShortTime))
                    Case TimespanForms.ShortTime, TimespanForms.LongTime
                        result.Append(ToHumanTimespanTime(TheValue, TimespanForm))
                    Case TimespanForms.Approximate
                        ' Approximate shows only the largest non-zero unit, e.g. "3 hours", and
                        ' seconds are allowed.
                        result.Append(ToHumanTimespanTime(TheValue, TimespanForms.LongTime, 1))
                    Case TimespanForms.ApproximateLong
                        ' ApproximateLong under one day shows at most two units, without seconds.
                        result.Append(ToHumanTimespanTime(TheValue, TimespanForms.LongTime, 2, False))
                End Select
            End If

            Return result.ToString
        End Function

        ''' <summary>
        ''' LongTimeParts limits how deep the units go. A zero minute is skipped, but it still uses
        ''' its slot.
        ''' </summary>
        Private Function ToHumanTimespanTime(TheValue As TimeSpan, TimespanForm As TimespanForms, Optional LongTimeParts As Integer = Integer.MaxValue, Optional IncludeSeconds As Boolean = True) As String
            ' The Approximate forms reuse the LongTime wording. NoTime falls through and returns
            ' "".
            If TimespanForm = TimespanForms.Approximate OrElse TimespanForm = TimespanForms.ApproximateLong Then TimespanForm = TimespanForms.LongTime

            Select Case TimespanForm
                Case TimespanForms.ShortTime
                    ' The value is rounded to whole seconds and printed with TimeSpan.ToString,
                    ' e.g. "01:02:03". 23:59:59.6 rounds up to "1.00:00:00".
                    Return RoundToSeconds(TheValue).ToString
                Case TimespanForms.LongTime
                    Dim result As New Text.StringBuilder
                    ' Each unit is floored and subtracted, so fractional seconds are dropped, not
                    ' rounded.
                    Dim hours = CInt(Math.Floor(TheValue.TotalHours))
                    TheValue -= TimeSpan.FromHours(hours)
                    Dim minutes = CInt(Math.Floor(TheValue.TotalMinutes))
                    TheValue -= TimeSpan.FromMinutes(minutes)
                    Dim seconds = CInt(Math.Floor(TheValue.TotalSeconds))
                    TheValue -= TimeSpan.FromSeconds(seconds)
                    If hours <> 0 Then
                        result.Append($"{hours} hour{If(hours = 1, "", "s")}")
                        If LongTimeParts > 1 Then
                            ' Add minutes
                            If minutes <> 0 Then result.Append($", {minutes} minute{If(minutes = 1, "", "s")}")
                            If LongTimeParts > 2 Then
                                ' Seconds can follow hours directly when minutes are zero, e.g. "2
                                ' hours, 5 seconds".
                                If IncludeSeconds AndAlso seconds <> 0 Then result.Append($", {seconds} second{If(seconds = 1, "", "s")}")
                            End If
                        End If
                    Else
                        If minutes <> 0 Then
                            result.Append($"{minutes} minute{If(minutes = 1, "", "s")}")
                            If LongTimeParts > 1 Then
                                If IncludeSeconds AndAlso seconds <> 0 Then result.Append($", {seconds} second{If(seconds = 1, "", "s")}")
                            End If
                        Else
                            ' Under a minute, seconds are always shown, even with IncludeSeconds
                            ' False, and zero gives "0 seconds".
                            result.Append($"{seconds} second{If(seconds = 1, "", "s")}")
                        End If
                    End If
                    Return result.ToString
            End Select
            Return ""
        End Function

        Private Function RoundToSeconds(TheTime As TimeSpan) As TimeSpan
            ' Math.Round rounds midpoints to even, so 2.5 seconds becomes 2.
            Return TimeSpan.FromSeconds(Math.Round(TheTime.TotalSeconds))
        End Function

        Public Enum TimespanForms
            ''' <summary>
            ''' 00:00:00.000[.000...]
            ''' </summary>
            NoTime = 0
            ''' <summary>
            ''' 00:00:00
            ''' </summary>
            ShortTime = 1
            ''' <summary>
            ''' 0 hour(s), 0 minute(s), 0 second(s)
            ''' </summary>
            LongTime = 2
            ''' <summary>
            ''' 0 year(s), 0 day(s), 0 minute(s)
            ''' </summary>
            Approximate = 3
            ''' <summary>
            ''' 0 year(s), 0 day(s), 0 hour(s), 0 minute(s), 0 second(s)
            ''' </summary>
            ApproximateLong = 4
        End Enum
#End Region
    End Module
End Namespace
