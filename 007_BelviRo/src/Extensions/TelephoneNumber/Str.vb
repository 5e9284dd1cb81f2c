Namespace Extensions.TelephoneNumber
    Public Module Str

        ''' <summary>
        ''' Checks if the string is a US telephone number
        ''' </summary>
        ''' <param name="Number">The string to test</param>
        ''' <returns>True if it is, false otherwise</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function IsUsTelephoneNumber(Number As String) As Boolean
            ' Surrounding whitespace is allowed. Nothing throws.
            Return UsTelephoneRegex.IsMatch(Number.Trim)
        End Function
        ''' <summary>
        ''' Accepts an optional "+", an optional "1", an optional separator and an area code with
        ''' optional parentheses, which need not pair. For example, "+1 (555) 123-4567" and
        ''' "555.123.4567" both match. Groups 1 to 3 hold the digit blocks.
        ''' </summary>
        Public UsTelephoneRegex As New Text.RegularExpressions.Regex("^\+?1?[-. ]?\(?([0-9]{3})\)?[-. ]?([0-9]{3})[-. ]?([0-9]{4})$", Text.RegularExpressions.RegexOptions.Compiled)

        ''' <summary>
        ''' Changes the number to a standard US format
        ''' </summary>
        ''' <param name="Number">The number to change</param>
        ''' <returns>The number in standard US format [(000) 000-0000]</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function NormalizeUsTelephoneNumber(Number As String) As String
            Number = Number.Trim
            If Not IsUsTelephoneNumber(Number) Then Throw New ArgumentException("Number is not a US telephone number")
            ' The pattern is anchored at both ends, so the whole input is replaced by the
            ' template.
            Return UsTelephoneRegex.Replace(Number, "($1) $2-$3")
        End Function
        ''' <summary>
        ''' Changes the number to a standard US format as used by the NANP
        ''' </summary>
        ''' <param name="Number">The number to change</param>
        ''' <returns>The number in standard US format [+1000000000]</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function NormalizeUsTelephoneNumberNanp(Number As String) As String
            Number = Number.Trim
            If Not IsUsTelephoneNumber(Number) Then Throw New ArgumentException("Number is not a US telephone number")
            ' The result is always "+1" followed by exactly ten digits.
            Return UsTelephoneRegex.Replace(Number, "+1$1$2$3")
        End Function

    End Module
End Namespace
