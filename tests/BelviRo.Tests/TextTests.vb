Imports System.Globalization
Imports BelviRo.Extensions
Imports BelviRo.Extensions.Messages
Imports BelviRo.Extensions.TelephoneNumber
Imports BelviRo.Info

Public Class TextTests

    Public Sub New()
        ' Sets the invariant culture so that decimal points in the expected strings do not depend
        ' on the machine; xUnit runs the constructor before each test.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    ''' <summary>
    ''' As flags, the value 3 combines ReadOnlyAccess and WriteOnce.
    ''' </summary>
    <Flags>
    Public Enum Access
        None = 0
        ReadOnlyAccess = 1
        WriteOnce = 2
    End Enum

    <Fact>
    Public Sub HumanSizesTimesAndEnums()
        ' By default 1536 bytes uses decimal units (1536 / 1000 = 1.54 kB), while False gives
        ' binary units (1536 / 1024 = 1.50 KiB); the Extensions overload defaults to binary.
        Assert.Equal("1.54 kB", BelviRo.Str.ToHumanSize(1536L))
        Assert.Equal("1.50 KiB", BelviRo.Str.ToHumanSize(1536L, False))
        Assert.Equal("1.50 KiB", BelviRo.Extensions.Str.ToHumanSize(1536L))
        Assert.Equal("-2.00 KiB", BelviRo.Str.ToHumanSize(-2048L, False))
        ' Values under 1000 print as whole bytes.
        Assert.Equal("999 B", BelviRo.Str.ToHumanSize(999UL))
        ' With this unit type, the binary value 1.50 is labelled KB.
        Assert.Equal("1.50 KB", BelviRo.Str.ToHumanSize(1536L, False, DataSizeInfo.UnitTypes.TeldeToUnits))
        Assert.Equal("2 days, 03:00:00", BelviRo.Str.ToHumanTimespan(New TimeSpan(2, 3, 0, 0), BelviRo.Str.TimespanForms.ShortTime))
        ' 366.5 days prints as 1 year, 1 day, and the half day is dropped.
        Assert.Equal("1 year, 1 day", BelviRo.Str.ToHumanTimespan(TimeSpan.FromDays(366.5)))
        ' ApproximateLong drops the 30 seconds.
        Assert.Equal("2 hours, 5 minutes", BelviRo.Str.ToHumanTimespan(New TimeSpan(2, 5, 30), BelviRo.Str.TimespanForms.ApproximateLong))
        ' Enum names are split at capitals, and the flags value 3 lists both of its names.
        Assert.Equal("Read Only Access", BelviRo.Str.ToHumanEnum(Of Access)(1L))
        Assert.Equal("Read Only Access, Write Once", BelviRo.Str.ToHumanEnumFlags(Of Access)(3L))
    End Sub

    <Fact>
    Public Sub DataSizeInfoParsesWhatItPrints()
        ' With False, KiB counts 1024 (1.5 × 1024 = 1536); with True, kB counts 1000 (1.5 × 1000 =
        ' 1500).
        Dim D = DataSizeInfo.Parse("1.5 KiB", False)
        Assert.Equal(1536UL, D.Size)
        Assert.Equal(1500UL, DataSizeInfo.Parse("1.5 kB", True).Size)
        Assert.True(DataSizeInfo.Parse("-3 B", False).IsNegative)
        Dim Bad As DataSizeInfo = Nothing
        Assert.False(DataSizeInfo.TryParse("lots", False, Bad))
    End Sub

    <Fact>
    Public Sub StringHelpers()
        Assert.Equal("Done.", EnsurePeriodAtEnd("Done"))
        Assert.Equal("Done.", EnsurePeriodAtEnd("Done."))
        ' TrimToText strips tabs, spaces, line breaks and the null character from both ends.
        Assert.Equal("a b", (vbTab & " a b" & vbCrLf & vbNullChar).TrimToText)
        ' The tab and ChrW(200) are removed, leaving only printable ASCII.
        Assert.Equal("ab", ("a" & vbTab & "b" & ChrW(200)).TrimNonPrintableAscii)
        ' MakeUnique appends the first free number in parentheses; "doc" does not clash with
        ' "Doc", so the comparison is case-sensitive.
        Assert.Equal("Doc (2)", "Doc".MakeUnique({"Doc", "Doc (1)"}))
        Assert.Equal("doc", "doc".MakeUnique({"Doc"}))
        Assert.Equal("2cf24dba5fb0a30e26e83b2ac5b9e29e1b161e5c1fa7425e73043362938b9824", BelviRo.Extensions.Str.GetHashString("hello"))
        ' 32 °F converts to 0 °C, compared to 6 decimal places.
        Assert.Equal(0.0, BelviRo.Extensions.Str.ToCelsius(32, TemperatureInfo.TemperatureTypes.Fahrenheit), 6)
        ' 100.25 × 1.8 + 32 = 212.45, shown as 212.5 with the format 0.0.
        Assert.Equal("212.5˚F", 100.25.ToTemperatureText(True, FormatString:="0.0"))
        Assert.Equal("100.25", 100.25.ToTemperatureText(useUnit:=False, formatValue:=False))
    End Sub

    <Fact>
    Public Sub HexAndBase64Helpers()
        ' Each byte becomes two lowercase hex digits, and offset 1 with count 1 gives only "ff".
        Assert.Equal("0aff", BelviRo.Str.HexFromBytes({&HA, &HFF}))
        Assert.Equal("ff", BelviRo.Str.HexFromBytes({&HA, &HFF}, 1, 1))
        ' Mixed-case input is accepted, and an odd digit count is refused.
        Assert.Equal(New Byte() {&HA, &HFF}, BelviRo.Str.BytesFromHex("0aFF"))
        Assert.Throws(Of ArgumentException)(Function() BelviRo.Str.BytesFromHex("abc"))
        ' Keeps letters, digits, + / = and the - and _ characters, and drops the space, ! and the
        ' line feed.
        Assert.Equal("ab+/=-_", BelviRo.Str.FilterNonBase64Chars("a b+/=-_!" & vbLf))
    End Sub

    <Fact>
    Public Sub TelephoneNumbers()
        ' A leading +1 and punctuation are accepted, while seven digits are not a US number.
        Assert.True("+1 (555) 123-4567".IsUsTelephoneNumber)
        Assert.False("555-1234".IsUsTelephoneNumber)
        ' Dots become the (555) 123-4567 form, while the NANP form is +1 followed by ten digits.
        Assert.Equal("(555) 123-4567", "555.123.4567".NormalizeUsTelephoneNumber)
        Assert.Equal("+15551234567", " 555 123 4567 ".NormalizeUsTelephoneNumberNanp)
        Assert.Throws(Of ArgumentException)(Function() "12".NormalizeUsTelephoneNumber)
    End Sub

    <Fact>
    Public Sub MessagesSplitWithinTheLimit()
        ' Short text is trimmed and sent as one part with no counter.
        Assert.Equal({"short"}, SmsSplit(" short "))
        ' word1 to word9 have 5 characters each and word10 to word60 have 6, so with 59 spaces the
        ' text is 410 characters, which splits into three parts of at most 160.
        Dim Text = String.Join(" ", Enumerable.Range(1, 60).Select(Function(i) $"word{i}"))
        Dim Parts = SmsSplit(Text).ToArray
        Assert.Equal(3, Parts.Length)
        Assert.All(Parts, Sub(P) Assert.InRange(P.Length, 1, 160))
        Assert.StartsWith("(1/3)" & vbLf & "word1 word2", Parts(0))
        Assert.EndsWith("word60", Parts(2))
        ' With a limit of 17, the prefix "(1/1)" plus a line feed takes 6 characters, leaving 11
        ' for "abcdefgh...".
        Assert.Equal({"(1/1)" & vbLf & "abcdefgh..."}, "abcdefghijklmnopqrstu".SplitByCharacterLimit(17))
        ' A limit of 5 is refused.
        Assert.Throws(Of ArgumentException)(Function() "x".SplitByCharacterLimit(5))
        ' Ten "abc" words (39 characters) split at 10 never give a part longer than 10.
        Assert.All(String.Join(" ", Enumerable.Repeat("abc", 10)).SplitByCharacterLimit(10), Sub(P) Assert.InRange(P.Length, 1, 10))
    End Sub

End Class
