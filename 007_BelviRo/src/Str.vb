' Shared string helpers that compare and escape device paths, convert between bytes and hex,
' filter Base64 text, and turn sizes, speeds, enum names and timespans into readable English. Size
' and speed text comes from DataSizeInfo and DataSpeedInfo, so these wrappers only choose units
' and defaults. ToHumanTimespan removes whole years and days itself and passes the remainder to
' ToHumanTimespanTime for the hours, minutes and seconds. The shared constructor fills
' Base64Alphabet before any shared member runs, and FilterNonBase64Chars depends on it. A comparer
' class at the end compares objects by a key taken from each.
Imports System.Globalization
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports BelviRo.Info

Public Class Str

    ' --== CONSTRUCTORS ==--

#Disable Warning CA1810 ' Initialize reference type static fields inline
    ''' <summary>
    ''' Builds a 67-character alphabet: A–Z, a–z, 0–9, the standard '+' and '/', the '=' pad, and
    ''' the URL-safe '-' and '_', so text in either Base64 variant passes FilterNonBase64Chars.
    ''' </summary>
    Shared Sub New()
#Enable Warning CA1810 ' Initialize reference type static fields inline

        Dim TheBase64Alphabet As New List(Of Char)

        For Letter As Integer = Asc("A") To Asc("Z")
            TheBase64Alphabet.Add(ChrW(Letter))
        Next

        For Letter As Integer = Asc("a") To Asc("z")
            TheBase64Alphabet.Add(ChrW(Letter))
        Next

        For Letter As Integer = Asc("0") To Asc("9")
            TheBase64Alphabet.Add(ChrW(Letter))
        Next

        TheBase64Alphabet.Add("+"c)
        TheBase64Alphabet.Add("/"c)
        TheBase64Alphabet.Add("="c)

        TheBase64Alphabet.Add("-"c)
        TheBase64Alphabet.Add("_"c)

        ' ToArray copies into a new array, so clearing and reusing the list afterwards leaves
        ' Base64Alphabet untouched.
        Base64Alphabet = TheBase64Alphabet.ToArray
        TheBase64Alphabet.Clear()

        For Letter As Integer = 0 To 31
            TheBase64Alphabet.Add(ChrW(Letter))
        Next

    End Sub


    ' ~~==** String Comparison **==~~

    ' Does a case-insensitive comparison between two device paths, normalizing each one the same way
    Public Shared Function DevicePathEquals(TheDevicePath1 As String, TheDevicePath2 As String) As Boolean

        ' Two Nothing paths count as equal; exactly one Nothing counts as unequal, and
        ' normalization is never reached with Nothing.
        If TheDevicePath1 Is Nothing AndAlso TheDevicePath2 Is Nothing Then Return True
        If TheDevicePath1 Is Nothing OrElse TheDevicePath2 Is Nothing Then Return False

        ' Both sides are normalized first, so the escaped \\\\?\\X\\ unescapes to \\?\X\, becomes
        ' \\.\X\, trims to \\.\X and matches a plain \\.\X regardless of case.
        Return String.Equals(NormalizeDevicePath(TheDevicePath1), NormalizeDevicePath(TheDevicePath2),
                             StringComparison.OrdinalIgnoreCase)

    End Function

    ' Escapes a string as a device path string
    Public Shared Function EscapeDevicePath(TheDevicePath As String) As String
        ' A path already starting with four backslashes is returned as is, so escaping twice does
        ' not double again; otherwise each backslash doubles, e.g. \\.\Disk0 becomes \\\\.\\Disk0.
        If Not IsDevicePathEscaped(TheDevicePath) Then
            Return TheDevicePath.Replace("\", "\\")
        End If
        Return TheDevicePath
    End Function

    ' Unescapes the device path
    Public Shared Function UnEscapeDevicePath(TheDevicePath As String) As String
        ' Only paths with the four-backslash prefix are unescaped; each doubled backslash
        ' collapses to one.
        If IsDevicePathEscaped(TheDevicePath) Then
            Return TheDevicePath.Replace("\\", "\")
        End If
        Return TheDevicePath
    End Function

    ' Checks to see if the string appears escaped
    Public Shared Function IsDevicePathEscaped(TheDevicePath As String) As Boolean
        ' VB string literals have no escape characters, so this prefix is four literal
        ' backslashes, the doubled form of a leading \\. Only the prefix is checked, not the rest
        ' of the path.
        Return TheDevicePath.StartsWith("\\\\")
    End Function

    ' Standardized a device path string to actual human-readable standards
    Public Shared Function NormalizeDevicePath(TheDevicePath As String) As String

        ' First, we need to unescape the path
        TheDevicePath = UnEscapeDevicePath(TheDevicePath)

        ' Next, if the device path starts with '\\?', we need to replace it with '\\.'
        If TheDevicePath.StartsWith("\\?") Then
            ' Keeps the two leading backslashes and swaps the third character, so \\?\X becomes
            ' \\.\X.
            TheDevicePath = TheDevicePath.Substring(0, 2) & "." & TheDevicePath.Substring(3)
        End If

        ' Trim trailing slashes, and we're done
        Return TheDevicePath.TrimEnd("\"c)

    End Function


    ' ~~==** Hex String Functions **==~~

    ' Formats some bytes as lowercase Hex
    Public Shared Function HexFromBytes(TheBytes As Byte(), Optional TheOffset As Integer = 0, Optional TheLength As Integer = 0) As String
        ' Capacity is two characters per byte of the whole array, whatever the offset and length.
        Dim TheString As New StringBuilder(TheBytes.Length * 2)
        ' A length of 0 means TheBytes.Length, not the bytes left after TheOffset.
        If TheLength = 0 Then TheLength = TheBytes.Length
        For ByteIndex As Integer = TheOffset To (TheOffset + TheLength) - 1
            ' "x2" gives two lowercase digits with a leading zero, e.g. 10 gives "0a" and 171
            ' gives "ab".
            TheString.Append(TheBytes(ByteIndex).ToString("x2"))
        Next
        Return TheString.ToString
    End Function

    ' Parses hex into an array of bytes
    Public Shared Function BytesFromHex(TheHex As String) As Byte()

        ' Each byte needs exactly two hex digits, so odd lengths are refused before any parsing.
        If (TheHex.Length Mod 2) <> 0 Then Throw New ArgumentException("Hex string must be of even length.", NameOf(TheHex))

        Dim Bytes As Byte() = New Byte(TheHex.Length \ 2 - 1) {}

        For I As Integer = 0 To Bytes.Length - 1
            Dim Offset As Integer = I * 2
            ' Each digit is parsed on its own; the first becomes the high nibble. "a1" gives (10
            ' << 4) Or 1 = 161. A non-hex character makes Byte.Parse throw a FormatException.
            Bytes(I) = CByte((Byte.Parse(CStr(TheHex(Offset)), NumberStyles.HexNumber) << 4) Or Byte.Parse(CStr(TheHex(Offset + 1)), NumberStyles.HexNumber))
        Next

        Return Bytes

    End Function

    ' ~~==** String Interpolation **==~~

    ' Converts a byte-count to a human-readable value
    Public Shared Function ToHumanSpeed(Bytes As Long, Duration As TimeSpan, Optional IsDecimal As Boolean = False,
                                        Optional SpeedType As DataSpeedInfo.SpeedTypes = DataSpeedInfo.SpeedTypes.BitsPerSecond) As String
        ' Speed defaults to binary units and bits per second, unlike ToHumanSize, which defaults
        ' to decimal units.
        Return New DataSpeedInfo(Bytes, Duration, IsDecimal, SpeedType).ToString
    End Function
    Public Shared Function ToHumanSpeed(Bytes As ULong, Duration As TimeSpan, Optional IsDecimal As Boolean = False,
                                        Optional SpeedType As DataSpeedInfo.SpeedTypes = DataSpeedInfo.SpeedTypes.BitsPerSecond) As String
        ' Same as the Long overload for unsigned counts.
        Return New DataSpeedInfo(Bytes, Duration, IsDecimal, SpeedType).ToString
    End Function

    ' Converts a byte-count to a human-readable value
    Public Shared Function ToHumanSize(TheBytes As Long, Optional IsDecimal As Boolean = True,
                                       Optional UnitType As DataSizeInfo.UnitTypes = DataSizeInfo.UnitTypes.IecSiUnits) As String

        ' The formatting itself happens in DataSizeInfo.ToHumanSize; this overload and the two
        ' below differ only in the count type they accept.
        Dim Result As New DataSizeInfo(TheBytes, IsDecimal)
        Return Result.ToHumanSize(UnitType).ToString

    End Function
    Public Shared Function ToHumanSize(TheBytes As ULong, Optional IsDecimal As Boolean = True,
                                       Optional UnitType As DataSizeInfo.UnitTypes = DataSizeInfo.UnitTypes.IecSiUnits) As String

        Dim Result As New DataSizeInfo(TheBytes, IsDecimal)
        Return Result.ToHumanSize(UnitType).ToString

    End Function
    Public Shared Function ToHumanSize(TheBytes As BigInteger, Optional IsDecimal As Boolean = True,
                                       Optional UnitType As DataSizeInfo.UnitTypes = DataSizeInfo.UnitTypes.IecSiUnits) As String
        Try
            ' Counts that CULng cannot hold throw OverflowException and are shown as
            ' ULong.MaxValue instead.
            Dim Result As New DataSizeInfo(CULng(TheBytes), IsDecimal)
            Return Result.ToHumanSize(UnitType).ToString
        Catch Ex As OverflowException
            Dim Result As New DataSizeInfo(ULong.MaxValue, IsDecimal)
            Return Result.ToHumanSize(UnitType).ToString
        End Try
    End Function


    ' Converts a byte-count to a human-readable value
    Public Shared Function ToHumanSizeResult(TheBytes As ULong, Optional IsDecimal As Boolean = True) As DataSizeInfo.HumanSize

        Dim Result As New DataSizeInfo(TheBytes, IsDecimal)
        ' Returns the structured HumanSize instead of its text, always in the IEC/SI unit type.
        Return Result.ToHumanSize(DataSizeInfo.UnitTypes.IecSiUnits)

    End Function

    ' Converts an enum name to a human-readable value
    Private Shared ReadOnly HumanizeEnumWordStartRegEx As Regex = New Regex("(?<![A-Z])[A-Z]|(?<!\d)\d")
    ''' <summary>
    ''' Underscores become spaces, then the regex puts a space before each uppercase letter not
    ''' preceded by another uppercase letter and before each digit run. "RaidLevel10" becomes " Raid
    ''' Level 10" and is then trimmed. Acronyms such as "GB" stay together.
    ''' </summary>
    Public Shared Function ToHumanEnum(TheEnumName As String) As String

        Dim WorkName As String = TheEnumName
        ' VB string comparison treats Nothing as equal to "", so both empty and Nothing input are
        ' returned unchanged.
        Select Case WorkName
            Case ""
                Return WorkName
        End Select

        ' basic cleanups
        WorkName = WorkName.Replace("_", " ")
        WorkName = HumanizeEnumWordStartRegEx.Replace(WorkName, " ${0}")

        Return WorkName.Trim

    End Function
    Public Shared Function ToHumanEnum(Of EnumT)(TheEnum As Long) As String

        ' Enum.GetName returns Nothing when no member has this value; the "" case below catches it
        ' and returns Nothing.
        Dim WorkName As String = [Enum].GetName(GetType(EnumT), TheEnum)
        Select Case WorkName
            Case ""
                Return WorkName
        End Select

        ' basic cleanups
        WorkName = WorkName.Replace("_", " ")
        WorkName = HumanizeEnumWordStartRegEx.Replace(WorkName, " ${0}")

        Return WorkName.Trim

    End Function
    Public Shared Function ToHumanEnum(Of EnumT)(TheEnum As ULong) As String

        ' Same steps as the Long overload, for enums whose values need the unsigned range.
        Dim WorkName As String = [Enum].GetName(GetType(EnumT), TheEnum)
        Select Case WorkName
            Case ""
                Return WorkName
        End Select

        ' basic cleanups
        WorkName = WorkName.Replace("_", " ")
        WorkName = HumanizeEnumWordStartRegEx.Replace(WorkName, " ${0}")

        Return WorkName.Trim

    End Function

    ' Converts an enum name to a human-readable value
    Public Shared Function ToHumanEnumFlags(Of EnumT)(TheEnum As Long) As String

        Dim ParsedFlags As New List(Of String)
        ' Zero-valued members are skipped because zero would match any input. Every member whose
        ' bits are all set in TheEnum is listed, composites included: with Read=1, Write=2 and
        ' ReadWrite=3, input 3 gives "Read, Write, Read Write".
        For Each EnumAsFlag As Long In [Enum].GetValues(GetType(EnumT))
            If EnumAsFlag = 0 Then Continue For
            If (EnumAsFlag And TheEnum) = EnumAsFlag Then
                ParsedFlags.Add(ToHumanEnum(Of EnumT)(EnumAsFlag))
            End If
        Next

        ' With no matching flags the result is an empty string.
        Return String.Join(", ", ParsedFlags.ToArray)

    End Function
    Public Shared Function ToHumanEnumFlags(Of EnumT)(TheEnum As ULong) As String

        Dim ParsedFlags As New List(Of String)
        ' Unsigned version of the loop above, in the order GetValues returns the members.
        For Each EnumAsFlag As ULong In [Enum].GetValues(GetType(EnumT))
            If EnumAsFlag = 0 Then Continue For
            If (EnumAsFlag And TheEnum) = EnumAsFlag Then
                ParsedFlags.Add(ToHumanEnum(Of EnumT)(EnumAsFlag))
            End If
        Next

        Return String.Join(", ", ParsedFlags.ToArray)

    End Function

    ''' <summary>
    ''' Average year length in days. Years are multiples of it, so taking them away can leave part
    ''' of a day behind.
    ''' </summary>
    Private Shared ReadOnly DaysInYear As Double = 365.242199

    ' Converts a timespan value to a human-readable value
    Public Shared Function ToHumanTimespan(TheValue As TimeSpan, Optional TimespanForm As TimespanForms = TimespanForms.NoTime) As String

        ' Worked case: 400 days gives 1 year, leaving 34.757801 days, so 34 days and about 18 h 11
        ' m 14 s remain for the time part.
        Dim TheYears As Integer = CInt(Math.Floor(TheValue.TotalDays / DaysInYear))
        If TheYears <> 0 Then TheValue = TheValue.Subtract(TimeSpan.FromDays(DaysInYear * TheYears))

        Dim TheDays As Integer = CInt(Math.Floor(TheValue.TotalDays))
        TheValue = TheValue.Subtract(TimeSpan.FromDays(TheDays))

        Dim Result As New StringBuilder
        Select Case TimespanForm
            Case TimespanForms.NoTime
            Case TimespanForms.ShortTime
            Case TimespanForms.LongTime
        End Select

        ' When years or days are present, NoTime and Approximate add no clock part, so 400 days
        ' reads "1 year, 34 days".
        If TheYears <> 0 Then

            Dim NonTimeParts As Integer = 1
            Result.Append($"{TheYears} year{If(TheYears = 1, "", "s")}")

            If TheDays > 0 Then

                Result.Append($", {TheDays} day{If(TheDays = 1, "", "s")}")
                NonTimeParts += 1

            End If

            If TheValue.Ticks <> 0 Then
                Select Case TimespanForm
                    Case TimespanForms.ShortTime, TimespanForms.LongTime
                        ' ShortTime rounds to whole seconds, so the 400-day case reads "1 year, 34
                        ' days, 18:11:14".
                        Result.Append(", " & ToHumanTimespanTime(TheValue, TimespanForm))
                    Case TimespanForms.ApproximateLong
                        ' ApproximateLong adds one spelled-out time unit only when there were no
                        ' days, keeping the result at two parts.
                        If NonTimeParts < 2 Then
                            Result.Append(", " & ToHumanTimespanTime(TheValue, TimespanForms.LongTime, 1, False))
                        End If
                End Select
            End If

        ElseIf TheDays <> 0 Then

            Result.Append($"{TheDays} day{If(TheDays = 1, "", "s")}")
            If TheValue.Ticks <> 0 Then
                Select Case TimespanForm
                    Case TimespanForms.ShortTime, TimespanForms.LongTime
                        Result.Append(", " & ToHumanTimespanTime(TheValue, TimespanForm))
                    Case TimespanForms.ApproximateLong
                        ' With days but no years, ApproximateLong always adds one time unit, e.g.
                        ' "2 days, 5 hours".
                        Result.Append(", " & ToHumanTimespanTime(TheValue, TimespanForms.LongTime, 1, False))
                End Select
            End If

        Else

            ' Under a day, NoTime still shows a short clock time, which keeps the text from being
            ' empty. For 1 h 30 m 45 s, Approximate gives "1 hour" and ApproximateLong gives "1
            ' hour, 30 minutes".
            Select Case TimespanForm
                Case TimespanForms.NoTime
                    Result.Append(ToHumanTimespanTime(TheValue, TimespanForms.ShortTime))
                Case TimespanForms.ShortTime, TimespanForms.LongTime
                    Result.Append(ToHumanTimespanTime(TheValue, TimespanForm))
                Case TimespanForms.Approximate
                    Result.Append(ToHumanTimespanTime(TheValue, TimespanForms.LongTime, 1))
                Case TimespanForms.ApproximateLong
                    Result.Append(ToHumanTimespanTime(TheValue, TimespanForms.LongTime, 2, False))
            End Select

        End If

        Return Result.ToString

    End Function

    ''' <summary>
    ''' LongTimeParts counts unit positions, not printed parts: with hours, position 2 is minutes
    ''' and 3 is seconds even when minutes are zero, so 2 h 0 m 5 s with 2 parts gives "2 hours".
    ''' </summary>
    Private Shared Function ToHumanTimespanTime(TheValue As TimeSpan, TimespanForm As TimespanForms,
                                                Optional LongTimeParts As Integer = Integer.MaxValue,
                                                Optional IncludeSeconds As Boolean = True) As String

        ' Approximate forms are spelled out like LongTime; how many parts appear depends on the
        ' caller's LongTimeParts.
        If TimespanForm = TimespanForms.Approximate OrElse TimespanForm = TimespanForms.ApproximateLong Then
            TimespanForm = TimespanForms.LongTime
        End If

        Select Case TimespanForm
            Case TimespanForms.ShortTime
                Return RoundToSeconds(TheValue).ToString
            Case TimespanForms.LongTime
                Dim Result As New StringBuilder
                ' Each unit is floored and then subtracted, so the sub-second part is dropped
                ' here, while ShortTime rounds it.
                Dim TheHours As Integer = CInt(Math.Floor(TheValue.TotalHours))
                TheValue = TheValue.Subtract(TimeSpan.FromHours(TheHours))

                Dim TheMinutes As Integer = CInt(Math.Floor(TheValue.TotalMinutes))
                TheValue = TheValue.Subtract(TimeSpan.FromMinutes(TheMinutes))

                Dim TheSeconds As Integer = CInt(Math.Floor(TheValue.TotalSeconds))
                TheValue = TheValue.Subtract(TimeSpan.FromSeconds(TheSeconds))

                If TheHours <> 0 Then
                    ' hh:mm:ss
                    Result.Append($"{TheHours} hour{If(TheHours = 1, "", "s")}")

                    If LongTimeParts > 1 Then
                        If TheMinutes <> 0 Then
                            Result.Append($", {TheMinutes} minute{If(TheMinutes = 1, "", "s")}")
                        End If

                        If LongTimeParts > 2 Then
                            If IncludeSeconds AndAlso TheSeconds <> 0 Then
                                Result.Append($", {TheSeconds} second{If(TheSeconds = 1, "", "s")}")
                            End If
                        End If
                    End If
                Else
                    ' only minutes/seconds
                    If TheMinutes <> 0 Then
                        ' mm:ss
                        Result.Append($"{TheMinutes} minute{If(TheMinutes = 1, "", "s")}")

                        If LongTimeParts > 1 Then
                            If IncludeSeconds AndAlso TheSeconds <> 0 Then
                                Result.Append($", {TheSeconds} second{If(TheSeconds = 1, "", "s")}")
                            End If
                        End If
                    Else
                        ' ss
                        Result.Append($"{TheSeconds} second{If(TheSeconds = 1, "", "s")}")
                    End If
                End If

                Return Result.ToString
            Case Else
                ' Only ShortTime and LongTime produce text here; NoTime yields "".
                Return ""
        End Select

    End Function
    Private Shared Function RoundToSeconds(TheTime As TimeSpan) As TimeSpan
        ' Math.Round rounds halves to even by default, so 2.5 s becomes 2 s and 3.5 s becomes 4 s.
        Return TimeSpan.FromSeconds(Math.Round(TheTime.TotalSeconds))
    End Function


    ' ~~==** String Parsing **==~~

    Public Shared ReadOnly Base64Alphabet As Char()
    Public Shared Function TrimToText(TheDirtyText As String) As String
        ' Only the ends are trimmed; spaces, line breaks, tabs or NULs inside the text stay.
        Return TheDirtyText.Trim(" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, ControlChars.NullChar)
    End Function
    Public Shared Function FilterNonBase64Chars(TheText As String) As String
        ' Walks backwards so removing a character does not shift the positions still to be
        ' checked.
        For LetterIndex As Integer = TheText.Length - 1 To 0 Step -1
            If Array.IndexOf(Base64Alphabet, TheText(LetterIndex)) < 0 Then TheText = TheText.Remove(LetterIndex, 1)
        Next
        Return TheText
    End Function

    ' trims unprintable chars from text
    Public Shared Function TrimNonPrintableAscii(Text As String, Optional ByVal TrimSpace As Boolean = True) As String
        ' Forwards both arguments unchanged to the extension version.
        Return Extensions.Str.TrimNonPrintableAscii(Text, TrimSpace)
    End Function

    ' ~~==** Misc Parsing Tools **==~~

    Public Enum TimespanForms
        ''' <summary>
        ''' NoTime shows only years and days, except under a day; ShortTime adds a rounded clock
        ''' time; LongTime spells out every unit; Approximate shows one unit under a day;
        ''' ApproximateLong shows up to two units without seconds.
        ''' </summary>
        NoTime = 0
        ShortTime = 1
        LongTime = 2
        Approximate = 3
        ApproximateLong = 4
    End Enum


End Class

''' <summary>
''' Equality uses TKey's IEquatable implementation on the keys taken from each object, so two
''' different objects with equal keys count as equal.
''' </summary>
Public Class StrictKeyEqualityComparer(Of T, TKey As IEquatable(Of TKey))
    Inherits KeyEqualityComparer(Of T, TKey)

    ' --== CONSTRUCTORS ==--

    ' Constructor
    Public Sub New(keyExtractor As Func(Of T, TKey))
        ' The base class stores the extractor as keyExtractor, which Equals below calls.
        MyBase.New(keyExtractor)
    End Sub

    ' --== METHODS ==--

    ' Compares two objects by the extracted key
    Public Overrides Function Equals(x As T, y As T) As Boolean
        ' Equals is called on the key taken from x, so that key must not be Nothing.
        Return keyExtractor.Invoke(x).Equals(keyExtractor.Invoke(y))
    End Function

End Class
