' Represents a byte count as an unsigned magnitude with a separate sign flag and a
' decimal-or-binary mode, and converts it to and from readable text. Formatting goes through
' ToHumanSize, which picks one of two private threshold ladders by unit style and then prepends
' the culture's negative sign. ToString uses ToHumanSize with the default IEC-style units unless
' an override string was supplied. Parsing runs the other way: a shared regex built from the
' current culture splits text into a number and an optional unit suffix, and the IsDecimal
' argument decides whether that suffix scales by powers of 1000 or 1024. Equality and hashing use
' magnitude, sign and mode together.
Imports System.Globalization
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace Info
    ''' <summary>
    ''' Instances are fixed after construction except for IsDecimal, which can be changed later to
    ''' switch how the same byte count is shown.
    ''' </summary>
    Public Class DataSizeInfo
        ''' <summary>
        ''' Binary multipliers, each 1024 times the previous; KB through GB fit in UInteger, since
        ''' GB is 1,073,741,824.
        ''' </summary>
        Public Const KBBinary As UInteger = 1024
        Public Const MBBinary As UInteger = KBBinary * KBBinary
        Public Const GBBinary As UInteger = MBBinary * KBBinary
        ''' <summary>
        ''' CULng widens GBBinary before the multiply, so the constant is computed in ULong; as
        ''' UInteger the product 2^40 would overflow. EB is 2^60, still inside the ULong range.
        ''' </summary>
        Public Const TBBinary As ULong = CULng(GBBinary) * KBBinary
        Public Const PBBinary As ULong = TBBinary * KBBinary
        Public Const EBBinary As ULong = PBBinary * KBBinary

        ''' <summary>
        ''' Decimal multipliers, each 1000 times the previous; the same widening at TB keeps 10^12
        ''' and the larger steps in ULong.
        ''' </summary>
        Public Const KBDecimal As UInteger = 1000
        Public Const MBDecimal As UInteger = KBDecimal * KBDecimal
        Public Const GBDecimal As UInteger = MBDecimal * KBDecimal
        Public Const TBDecimal As ULong = CULng(GBDecimal) * KBDecimal
        Public Const PBDecimal As ULong = TBDecimal * KBDecimal
        Public Const EBDecimal As ULong = PBDecimal * KBDecimal

        ''' <summary>
        ''' Magnitude in bytes; the sign lives separately in _IsNegative, so every threshold check
        ''' and division works on a non-negative value.
        ''' </summary>
        Private _Size As ULong
        Private _IsNegative As Boolean
        ''' <summary>
        ''' Chooses 1000-based versus 1024-based steps for formatting, and is also passed to the
        ''' parsed result in Parse.
        ''' </summary>
        Private _IsDecimal As Boolean

        ''' <summary>
        ''' Set only by the override constructor; when it is non-empty, ToString returns it
        ''' unchanged instead of computed text.
        ''' </summary>
        Private OverrideHumanStringValue As String

        ''' <summary>
        ''' Built once from the current culture when the type is first used. Group 1 captures an
        ''' optional negative sign followed by digits, group separators and decimal separators.
        ''' Group 2 optionally captures a unit letter B, K, M, G, T, P or E, with an optional i and
        ''' an optional B, ignoring case. Whitespace is allowed around the text and before the unit,
        ''' so " 1,024.5 KiB " matches in a culture with comma grouping and point decimals.
        ''' </summary>
        Private Shared _DataSizeBinaryRegEx As New Regex($"^\s*?({CultureInfo.CurrentCulture.NumberFormat.NegativeSign}?[\d{CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator}{CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator}]+?)\s*(B|Ki?B?|Mi?B?|Gi?B?|Ti?B?|Pi?B?|Ei?B?)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

        Public ReadOnly Property Size As ULong
            Get
                Return _Size
            End Get
        End Property

        Public ReadOnly Property IsNegative As Boolean
            Get
                Return _IsNegative
            End Get
        End Property

        ''' <summary>
        ''' Writable, so changing it rescales later ToHumanSize output without touching Size; it
        ''' also takes part in Equals and GetHashCode.
        ''' </summary>
        Public Property IsDecimal As Boolean
            Get
                Return _IsDecimal
            End Get
            Set(value As Boolean)
                _IsDecimal = value
            End Set
        End Property

        Public ReadOnly Property OverrideHumanString As String
            Get
                Return OverrideHumanStringValue
            End Get
        End Property

        ''' <summary>
        ''' Splits a signed count into magnitude and sign; for example -2048 becomes Size 2048 with
        ''' IsNegative True.
        ''' </summary>
        Public Sub New(DataSize As Long, Optional IsDecimal As Boolean = False)
            If DataSize < 0 Then
                _Size = DataSize * -1
                _IsNegative = True
            Else
                _Size = DataSize
            End If
            _IsDecimal = IsDecimal
        End Sub

        ''' <summary>
        ''' Unsigned input leaves IsNegative False; Parse sets the sign afterwards through an object
        ''' initializer.
        ''' </summary>
        Public Sub New(DataSize As ULong, Optional IsDecimal As Boolean = False)
            _Size = DataSize
            _IsDecimal = IsDecimal
        End Sub

        ''' <summary>
        ''' Keeps the signed size for comparisons while fixing the display text; IsDecimal is left
        ''' False here.
        ''' </summary>
        Public Sub New(OverrideHumanText As String, DataSize As Long)
            If DataSize < 0 Then
                _Size = DataSize * -1
                _IsNegative = True
            Else
                _Size = DataSize
            End If
            OverrideHumanStringValue = OverrideHumanText
        End Sub

        ''' <summary>
        ''' Only selects which private formatter ToHumanSize calls; both formatters honour
        ''' IsDecimal.
        ''' </summary>
        Public Enum UnitTypes
            ''' <summary>
            ''' Classic KiB, MiB, GiB format.
            ''' </summary>
            IecSiUnits
            ''' <summary>
            ''' TeldeTo units. kB, mB, gB if _IsDecimal, otherwise KB, MB, GB format.
            ''' </summary>
            TeldeToUnits
        End Enum

        ''' <summary>
        ''' The private formatters see only the magnitude, so the sign is added here as a text
        ''' prefix: -1536 in binary IEC mode yields Value "-1.50" with Unit "KiB". Every branch
        ''' builds a new HumanSize, so editing its Value does not affect this instance.
        ''' </summary>
        Public Function ToHumanSize(Optional UnitType As UnitTypes = UnitTypes.IecSiUnits) As HumanSize
            Dim ReturnDataSize As HumanSize

            If UnitType = UnitTypes.TeldeToUnits Then
                ReturnDataSize = ToHumanSizePositiveTeldeTo()
            Else
                ReturnDataSize = ToHumanSizePositiveIecSi()
            End If

            If _IsNegative Then
                ReturnDataSize.Value = CultureInfo.CurrentCulture.NumberFormat.NegativeSign & ReturnDataSize.Value
            End If

            Return ReturnDataSize
        End Function

        ''' <summary>
        ''' Tests thresholds in ascending order. Within each unit the decimals shrink as the value
        ''' grows: two decimals below 10 of the unit, one below 100, none up to the next unit.
        ''' Decimal mode uses lowercase prefixes kB to eB, binary uses KB to EB. Example: 2,500,000
        ''' bytes in decimal mode fails every kB check, passes the 10,000,000 check and prints 2.5
        ''' as "2.50 mB".
        ''' </summary>
        Private Function ToHumanSizePositiveTeldeTo() As HumanSize
            Dim ReturnDataSize As HumanSize

            If _IsDecimal Then
                ' Below one kilobyte the raw byte count is shown with group separators and unit B.
                If _Size < KBDecimal Then
                    ReturnDataSize = New HumanSize(_Size.ToString("#,0"), "B")
                ElseIf _Size < CDec(KBDecimal) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / KBDecimal).ToString("#,0.00"), "kB")
                ElseIf _Size < CDec(KBDecimal) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / KBDecimal).ToString("#,0.0"), "kB")
                ElseIf _Size < MBDecimal Then
                    ReturnDataSize = New HumanSize((_Size / KBDecimal).ToString("#,0"), "kB")
                ElseIf _Size < CDec(MBDecimal) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / MBDecimal).ToString("#,0.00"), "mB")
                ElseIf _Size < CDec(MBDecimal) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / MBDecimal).ToString("#,0.0"), "mB")
                ElseIf _Size < GBDecimal Then
                    ReturnDataSize = New HumanSize((_Size / MBDecimal).ToString("#,0"), "mB")
                ElseIf _Size < CDec(GBDecimal) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / GBDecimal).ToString("#,0.00"), "gB")
                ElseIf _Size < CDec(GBDecimal) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / GBDecimal).ToString("#,0.0"), "gB")
                ElseIf _Size < TBDecimal Then
                    ReturnDataSize = New HumanSize((_Size / GBDecimal).ToString("#,0"), "gB")
                ElseIf _Size < CDec(TBDecimal) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / TBDecimal).ToString("#,0.00"), "tB")
                ElseIf _Size < CDec(TBDecimal) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / TBDecimal).ToString("#,0.0"), "tB")
                ElseIf _Size < PBDecimal Then
                    ReturnDataSize = New HumanSize((_Size / TBDecimal).ToString("#,0"), "tB")
                ElseIf _Size < CDec(PBDecimal) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / PBDecimal).ToString("#,0.00"), "pB")
                ElseIf _Size < CDec(PBDecimal) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / PBDecimal).ToString("#,0.0"), "pB")
                ElseIf _Size < EBDecimal Then
                    ReturnDataSize = New HumanSize((_Size / PBDecimal).ToString("#,0"), "pB")
                ElseIf _Size < CDec(EBDecimal) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / EBDecimal).ToString("#,0.00"), "eB")
                ElseIf _Size < CDec(EBDecimal) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / EBDecimal).ToString("#,0.0"), "eB")
                Else
                    ReturnDataSize = New HumanSize((_Size / EBDecimal).ToString("#,0"), "eB")
                End If
            Else
                ' Same ladder with 1024-based steps; for example 1536 bytes is at least 1024 but
                ' below 10,240, so 1536 / 1024 prints as "1.50 KB".
                If _Size < KBBinary Then
                    ReturnDataSize = New HumanSize(_Size.ToString("#,0"), "B")
                ElseIf _Size < CDec(KBBinary) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / KBBinary).ToString("#,0.00"), "KB")
                ElseIf _Size < CDec(KBBinary) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / KBBinary).ToString("#,0.0"), "KB")
                ElseIf _Size < MBBinary Then
                    ReturnDataSize = New HumanSize((_Size / KBBinary).ToString("#,0"), "KB")
                ElseIf _Size < CDec(MBBinary) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / MBBinary).ToString("#,0.00"), "MB")
                ElseIf _Size < CDec(MBBinary) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / MBBinary).ToString("#,0.0"), "MB")
                ElseIf _Size < GBBinary Then
                    ReturnDataSize = New HumanSize((_Size / MBBinary).ToString("#,0"), "MB")
                ElseIf _Size < CDec(GBBinary) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / GBBinary).ToString("#,0.00"), "GB")
                ElseIf _Size < CDec(GBBinary) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / GBBinary).ToString("#,0.0"), "GB")
                ElseIf _Size < TBBinary Then
                    ReturnDataSize = New HumanSize((_Size / GBBinary).ToString("#,0"), "GB")
                ElseIf _Size < CDec(TBBinary) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / TBBinary).ToString("#,0.00"), "TB")
                ElseIf _Size < CDec(TBBinary) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / TBBinary).ToString("#,0.0"), "TB")
                ElseIf _Size < PBBinary Then
                    ReturnDataSize = New HumanSize((_Size / TBBinary).ToString("#,0"), "TB")
                ElseIf _Size < CDec(PBBinary) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / PBBinary).ToString("#,0.00"), "PB")
                ElseIf _Size < CDec(PBBinary) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / PBBinary).ToString("#,0.0"), "PB")
                ElseIf _Size < EBBinary Then
                    ReturnDataSize = New HumanSize((_Size / PBBinary).ToString("#,0"), "PB")
                ElseIf _Size < CDec(EBBinary) * 10 Then
                    ReturnDataSize = New HumanSize((_Size / EBBinary).ToString("#,0.00"), "EB")
                ElseIf _Size < CDec(EBBinary) * 100 Then
                    ReturnDataSize = New HumanSize((_Size / EBBinary).ToString("#,0.0"), "EB")
                Else
                    ReturnDataSize = New HumanSize((_Size / EBBinary).ToString("#,0"), "EB")
                End If
            End If

            Return ReturnDataSize
        End Function

        ''' <summary>
        ''' Nested form of the same ladder: the outer test picks the unit by the next unit's
        ''' threshold, and the inner test picks two, one or zero decimals. Decimal mode uses kB,
        ''' then MB, GB, TB, PB and EB; binary mode uses KiB through EiB.
        ''' </summary>
        Private Function ToHumanSizePositiveIecSi() As HumanSize
            Dim ReturnDataSize As HumanSize

            If _IsDecimal Then
                If _Size < KBDecimal Then
                    ReturnDataSize = New HumanSize(_Size.ToString("#,0"), "B")
                ElseIf _Size < MBDecimal Then
                    If _Size < CDec(KBDecimal) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / KBDecimal).ToString("#,0.00"), "kB")
                    ElseIf _Size < CDec(KBDecimal) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / KBDecimal).ToString("#,0.0"), "kB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / KBDecimal).ToString("#,0"), "kB")
                    End If
                ElseIf _Size < GBDecimal Then
                    If _Size < CDec(MBDecimal) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / MBDecimal).ToString("#,0.00"), "MB")
                    ElseIf _Size < CDec(MBDecimal) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / MBDecimal).ToString("#,0.0"), "MB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / MBDecimal).ToString("#,0"), "MB")
                    End If
                ElseIf _Size < TBDecimal Then
                    If _Size < CDec(GBDecimal) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / GBDecimal).ToString("#,0.00"), "GB")
                    ElseIf _Size < CDec(GBDecimal) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / GBDecimal).ToString("#,0.0"), "GB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / GBDecimal).ToString("#,0"), "GB")
                    End If
                ElseIf _Size < PBDecimal Then
                    If _Size < CDec(TBDecimal) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / TBDecimal).ToString("#,0.00"), "TB")
                    ElseIf _Size < CDec(TBDecimal) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / TBDecimal).ToString("#,0.0"), "TB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / TBDecimal).ToString("#,0"), "TB")
                    End If
                ElseIf _Size < EBDecimal Then
                    If _Size < CDec(PBDecimal) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / PBDecimal).ToString("#,0.00"), "PB")
                    ElseIf _Size < CDec(PBDecimal) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / PBDecimal).ToString("#,0.0"), "PB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / PBDecimal).ToString("#,0"), "PB")
                    End If
                Else
                    If _Size < CDec(EBDecimal) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / EBDecimal).ToString("#,0.00"), "EB")
                    ElseIf _Size < CDec(EBDecimal) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / EBDecimal).ToString("#,0.0"), "EB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / EBDecimal).ToString("#,0"), "EB")
                    End If
                End If
            Else
                ' Example: 5,368,709,120 bytes is at least GBBinary, below TBBinary and below 10
                ' GiB, so it prints "5.00 GiB".
                If _Size < KBBinary Then
                    ReturnDataSize = New HumanSize(_Size.ToString("#,0"), "B")
                ElseIf _Size < MBBinary Then
                    If _Size < CDec(KBBinary) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / KBBinary).ToString("#,0.00"), "KiB")
                    ElseIf _Size < CDec(KBBinary) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / KBBinary).ToString("#,0.0"), "KiB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / KBBinary).ToString("#,0"), "KiB")
                    End If
                ElseIf _Size < GBBinary Then
                    If _Size < CDec(MBBinary) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / MBBinary).ToString("#,0.00"), "MiB")
                    ElseIf _Size < CDec(MBBinary) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / MBBinary).ToString("#,0.0"), "MiB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / MBBinary).ToString("#,0"), "MiB")
                    End If
                ElseIf _Size < TBBinary Then
                    If _Size < CDec(GBBinary) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / GBBinary).ToString("#,0.00"), "GiB")
                    ElseIf _Size < CDec(GBBinary) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / GBBinary).ToString("#,0.0"), "GiB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / GBBinary).ToString("#,0"), "GiB")
                    End If
                ElseIf _Size < PBBinary Then
                    If _Size < CDec(TBBinary) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / TBBinary).ToString("#,0.00"), "TiB")
                    ElseIf _Size < CDec(TBBinary) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / TBBinary).ToString("#,0.0"), "TiB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / TBBinary).ToString("#,0"), "TiB")
                    End If
                ElseIf _Size < EBBinary Then
                    If _Size < CDec(PBBinary) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / PBBinary).ToString("#,0.00"), "PiB")
                    ElseIf _Size < CDec(PBBinary) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / PBBinary).ToString("#,0.0"), "PiB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / PBBinary).ToString("#,0"), "PiB")
                    End If
                Else
                    If _Size < CDec(EBBinary) * 10 Then
                        ReturnDataSize = New HumanSize((_Size / EBBinary).ToString("#,0.00"), "EiB")
                    ElseIf _Size < CDec(EBBinary) * 100 Then
                        ReturnDataSize = New HumanSize((_Size / EBBinary).ToString("#,0.0"), "EiB")
                    Else
                        ReturnDataSize = New HumanSize((_Size / EBBinary).ToString("#,0"), "EiB")
                    End If
                End If
            End If

            Return ReturnDataSize
        End Function

        ''' <summary>
        ''' Holds the number text and the unit apart so callers can lay them out separately; both
        ''' fields are public and writable, which ToHumanSize relies on when it prefixes the sign.
        ''' </summary>
        Public Class HumanSize
            Public Value As String
            Public Unit As String

            Public Sub New(TheValue As String, TheUnit As String)
                Value = TheValue
                Unit = TheUnit
            End Sub

            ''' <summary>
            ''' Joins the two parts with a single space, giving text such as "1.50 KiB".
            ''' </summary>
            Public Overrides Function ToString() As String
                Return Value & " " & Unit
            End Function
        End Class

        ''' <summary>
        ''' Any exception from Parse, whether a bad format, an overflow, an unknown suffix or a
        ''' Nothing argument, is caught and reported as False with the out value set to Nothing.
        ''' </summary>
        Public Shared Function TryParse(SizeText As String, IsDecimal As Boolean, <Out> ByRef OutDataSizeInfo As DataSizeInfo) As Boolean
            Try
                OutDataSizeInfo = Parse(SizeText, IsDecimal)
                Return True
            Catch
                OutDataSizeInfo = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The suffix only selects the magnitude step, and IsDecimal decides whether that step is
        ''' 1000-based or 1024-based, so "1 KiB" with IsDecimal True yields 1000 bytes and "1 kB"
        ''' with False yields 1024.
        ''' </summary>
        Public Shared Function Parse(SizeText As String, IsDecimal As Boolean) As DataSizeInfo
            Dim SizeMatch As Match = _DataSizeBinaryRegEx.Match(SizeText)

            ' No match covers empty text, stray characters and suffixes the pattern does not
            ' allow; a Nothing argument makes Regex.Match throw ArgumentNullException before this
            ' check.
            If Not SizeMatch.Success Then
                Throw New FormatException("Invalid format.")
            End If

            Dim SizeResult As String = SizeMatch.Groups(1).Value
            Dim IsNegative As Boolean = False
            Dim ReturnDataSize As DataSizeInfo

            ' The sign is removed here because the number styles used below allow no leading sign;
            ' it is restored on the result through the object initializer.
            If SizeResult.StartsWith(CultureInfo.CurrentCulture.NumberFormat.NegativeSign) Then
                SizeResult = SizeResult.Substring(CultureInfo.CurrentCulture.NumberFormat.NegativeSign.Length)
                IsNegative = True
            End If

            Dim SignificandValue As Decimal

            ' Passing Nothing as the provider means the current culture, the same source the regex
            ' used for its separators. Failure here raises ArgumentOutOfRangeException rather than
            ' FormatException.
            If Not Decimal.TryParse(SizeResult, NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands, Nothing, SignificandValue) Then
                Throw New ArgumentOutOfRangeException("Size too large.")
            End If

            ' No suffix means plain bytes. Convert.ToUInt64 rounds to the nearest whole number
            ' with ties to even, so "1.5" becomes 2 and "0.5" becomes 0.
            If Not SizeMatch.Groups(2).Success Then
                ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue), IsDecimal) With {
                    ._IsNegative = IsNegative
                }
            Else
                ' Upper-casing lets "kb", "Kb" and "KB" share one branch. The regex also accepts a
                ' bare "Ki" or similar without a trailing B; that upper-cases to "KI", which is
                ' not listed, so it reaches Case Else.
                Select Case SizeMatch.Groups(2).Value.ToUpperInvariant()
                    Case "B"
                        ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue), IsDecimal) With {
                            ._IsNegative = IsNegative
                        }
                    Case "K", "KB", "KIB"
                        If IsDecimal Then
                            ' Example: "1.5 K" with IsDecimal True gives 1.5 * 1000 = 1500; with
                            ' False the next branch gives 1.5 * 1024 = 1536.
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * KBDecimal), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        Else
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * KBBinary), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        End If
                    Case "M", "MB", "MIB"
                        If IsDecimal Then
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * MBDecimal), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        Else
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * MBBinary), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        End If
                    Case "G", "GB", "GIB"
                        If IsDecimal Then
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * GBDecimal), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        Else
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * GBBinary), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        End If
                    Case "T", "TB", "TIB"
                        If IsDecimal Then
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * TBDecimal), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        Else
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * TBBinary), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        End If
                    Case "P", "PB", "PIB"
                        If IsDecimal Then
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * PBDecimal), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        Else
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * PBBinary), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        End If
                    ' The product is computed in Decimal, keeping the fraction exact; a result
                    ' above the ULong maximum, such as 20 EB, makes Convert.ToUInt64 throw
                    ' OverflowException.
                    Case "E", "EB", "EIB"
                        If IsDecimal Then
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * EBDecimal), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        Else
                            ReturnDataSize = New DataSizeInfo(Convert.ToUInt64(SignificandValue * EBBinary), IsDecimal) With {
                                ._IsNegative = IsNegative
                            }
                        End If
                    Case Else
                        ' This is a plain Exception, not a FormatException; TryParse catches it
                        ' like the others.
                        Throw New Exception("Invalid suffix.")
                End Select
            End If

            Return ReturnDataSize
        End Function

        ''' <summary>
        ''' VB's &lt;&gt; treats Nothing as equal to an empty string, so instances without an
        ''' override use the default IEC-style units.
        ''' </summary>
        Public Overrides Function ToString() As String
            If OverrideHumanString <> "" Then
                Return OverrideHumanString
            End If
            Return ToHumanSize().ToString
        End Function

        ''' <summary>
        ''' The override string is not compared, so two instances with the same size but different
        ''' display text are equal. A parsed "-0" keeps IsNegative True and so differs from a plain
        ''' zero.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim compObj As DataSizeInfo = TryCast(obj, DataSizeInfo)

            If compObj Is Nothing Then
                Return False
            Else
                Return Size = compObj.Size AndAlso IsNegative = compObj.IsNegative AndAlso IsDecimal = compObj.IsDecimal
            End If
        End Function

        ''' <summary>
        ''' Combines exactly the fields that Equals compares, so equal instances produce the same
        ''' hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Size.GetHashCode Xor IsNegative.GetHashCode Xor IsDecimal.GetHashCode
        End Function
    End Class
End Namespace
