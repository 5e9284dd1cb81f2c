Imports System.Text.RegularExpressions

Namespace Extensions.Messages
    ' Messaging extensions
    Public Module Str
#Region "Fields/Variables"
        ''' <summary>
        ''' "." does not match "\n" but does match "\r", so on CRLF text each match keeps its
        ''' trailing "\r". Tokenize strips it. Blank lines produce no match.
        ''' </summary>
        Private ReadOnly _lineRegEx As New Regex("^.+$", RegexOptions.Multiline Or RegexOptions.Compiled)
        ''' <summary>
        ''' A sentence starts at a character that is neither a terminator nor whitespace. A
        ''' terminator stays inside the sentence unless it is followed by an optional quote and then
        ''' whitespace or the end, so "3.14" is not split. An optional terminator and closing quote
        ''' end the match.
        ''' </summary>
        Private ReadOnly _sentenceRegEx As New Regex("[^.!?\s][^.!?]*(?:[.!?](?!['""]?\s|$)[^.!?]*)*[.!?]?['""]?(?=\s|$)", RegexOptions.Compiled)
        ''' <summary>
        ''' IgnoreCase lets a-z cover capitals too. Every character outside this set is replaced,
        ''' including tabs, brackets, braces, backslash and all non-ASCII text. CR and LF are kept
        ''' here so SanitizeForSms can turn them into spaces afterwards.
        ''' </summary>
        Private _notAllowedCharactersRegEx As New Regex("[^a-z0-9 _!@$!""#%&'()*+,\-./:;<=>?\r\n]", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
#End Region

        ''' <summary>
        ''' Splits the input string by a character limit
        ''' </summary>
        ''' <param name="message">The text to split</param>
        ''' <param name="characterLimit">The maximum characters per string</param>
        ''' <param name="splitType">The splitting method to use</param>
        ''' <returns>An array of strings no longer than the specified character limit</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function SplitByCharacterLimit(message As String, characterLimit As Integer, Optional splitType As SmsSplitTypes = SmsSplitTypes.ByWord) As IEnumerable(Of String)
            ' Blank input returns before the limit is checked, so an invalid limit is only
            ' reported for non-blank text.
            If String.IsNullOrWhiteSpace(message) Then Return {}
            If characterLimit < 10 Then Throw New ArgumentException("Character limit cannot be < 10.")

            ' Surrounding whitespace is trimmed before measuring, so it never counts against the
            ' limit.
            message = message.Trim()
            'can it return whole message in one string?
            If message.Length < characterLimit Then
                ' The comparison is strict. A message exactly characterLimit long still goes
                ' through splitting and gets "(n/m)" headers.
                Return {message}
            End If

            'figure out limits
            If splitType = SmsSplitTypes.None Then
                ' can we just truncate it and not call Tokenize
                Return {message.Substring(0, characterLimit)}
            End If

            'break into chunks
            Dim tokens = Tokenize(message, splitType)

            'reassemble into size
            Return JoinTokens(tokens, characterLimit)
        End Function

        ''' <summary>
        ''' Splits the message into an array of strings smaller than 512 characters minus the length of the title, to accomodate Pushover.net
        ''' </summary>
        ''' <param name="message">The message to split</param>
        ''' <param name="title">The title that pushover.net uses. Max message length is 512 - <see cref="title.length"/></param>
        ''' <param name="splitType">The split method to use</param>
        ''' <returns>Each index will be less than 512 - <see cref="title.length"/> characters</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function PushoverSplit(message As String, title As String, Optional splitType As SmsSplitTypes = SmsSplitTypes.ByWord) As IEnumerable(Of String)
            ' A title of Nothing throws when its length is read. No lower bound is enforced on 512
            ' - title.Length: a 500-character title leaves 12 characters per chunk, and those
            ' include the "(n/m)" header.
            If String.IsNullOrWhiteSpace(message) Then Return {}
            message = message.Trim()
            'can it return whole message in one string?
            If message.Length < 512 - title.Length Then
                Return {message}
            End If

            'figure out limits
            If splitType = SmsSplitTypes.None Then
                ' can we just truncate it and not call Tokenize
                Return {message.Substring(0, 512 - title.Length)}
            End If

            'break into chunks
            Dim tokens = Tokenize(message, splitType)

            'reassemble into size
            Return JoinTokens(tokens, 512 - title.Length)
        End Function

        ''' <summary>
        ''' Splits the message into an array of strings no longer than 140 characters for twitter
        ''' </summary>
        ''' <param name="message"></param>
        ''' <param name="splitType"></param>
        ''' <returns>Each index of the array will be 140 or less characters</returns>
        <Runtime.CompilerServices.Extension()>
        Public Function TwitterSplit(message As String, Optional splitType As SmsSplitTypes = SmsSplitTypes.ByWord) As IEnumerable(Of String)
            ' The 140 limit includes the "(n/m)" header that JoinTokens adds to every chunk.
            Return message.SplitByCharacterLimit(140, splitType)
        End Function

        ''' <summary>
        ''' Splits the text into messages by SMS delivery limits
        ''' </summary>
        ''' <param name="message">The message to send</param>
        ''' <param name="splitType">The split method to use</param>
        Public Function SmsSplit(message As String, Optional splitType As SmsSplitTypes = SmsSplitTypes.ByWord, Optional MaximumCharacterCount As Integer = 160) As IEnumerable(Of String)
            ' The limit has no minimum check here, unlike SplitByCharacterLimit.
            If String.IsNullOrWhiteSpace(message) Then Return {}
            message = message.Trim()
            'can it return whole message in one string?
            If message.Length < MaximumCharacterCount Then
                Return {message}
            End If

            'figure out limits
            If splitType = SmsSplitTypes.None Then
                ' can we just truncate it and not call Tokenize
                Return {message.Substring(0, MaximumCharacterCount)}
            End If

            'break into chunks
            Dim tokens = Tokenize(message, splitType)

            'reassemble into size
            Return JoinTokens(tokens, MaximumCharacterCount)
        End Function

        ''' <summary>
        ''' Splits a string into tokens based on the splitType
        ''' </summary>
        ''' <param name="message"></param>
        ''' <param name="splitType"></param>
        ''' <returns></returns>
        Private Function Tokenize(message As String, splitType As SmsSplitTypes) As IEnumerable(Of String)
            ' Every token carries its own trailing separator, so JoinTokens can concatenate tokens
            ' directly and trim only at chunk ends.
            Select Case splitType
                Case SmsSplitTypes.ByCharacter
                    ' One token per UTF-16 code unit, so a surrogate pair can end up in two
                    ' chunks.
                    Return message.AsEnumerable.Select(Function(C) CStr(C))
                Case SmsSplitTypes.ByWord
                    ' Only spaces separate words, so runs of spaces collapse to one. Tabs and line
                    ' breaks stay inside the word tokens.
                    Return message.Split(" ", StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s & " ")
                Case SmsSplitTypes.BySentence
                    ' The query is deferred and is re-run on every enumeration, and JoinTokens
                    ' enumerates tokens several times. Each sentence is trimmed and given one
                    ' space, so line breaks between sentences become spaces.
                    Dim Matches = From m As Text.RegularExpressions.Match In _sentenceRegEx.Matches(message) Where Not String.IsNullOrWhiteSpace(m.Value) Select m.Value.Trim & " "
                    If Matches.Any Then
                        Return Matches
                    Else
                        ' With no sentence match, the whole message is one token, and JoinTokens
                        ' truncates it with "...".
                        Return {message}
                    End If
                Case SmsSplitTypes.ByLine
                    ' TrimEnd removes the "\r" the line pattern keeps. Each line then gets CRLF,
                    ' which JoinTokens counts as a single LF.
                    Dim Matches = From m As Text.RegularExpressions.Match In _lineRegEx.Matches(message) Where Not String.IsNullOrWhiteSpace(m.Value) Select m.Value.TrimEnd(vbCr, vbLf) & vbCrLf
                    If Matches.Any Then
                        Return Matches
                    Else
                        Return {message}
                    End If
                Case Else
                    ' None is handled by the callers before Tokenize is reached. Any undefined
                    ' enum value throws here.
                    Throw New ArgumentException(NameOf(splitType))
            End Select
        End Function

        ''' <summary>
        ''' Takes an array of tokens and returns an array of strings where each string is less than the specified number of characters
        ''' </summary>
        ''' <param name="tokens">The tokens to bring together</param>
        ''' <param name="maximumCharacters">The maximum characters that any string can be</param>
        ''' <returns></returns>
        Private Function JoinTokens(tokens As IEnumerable(Of String), maximumCharacters As Integer, Optional totalResults As Integer = 0) As IEnumerable(Of String)
            ' Create the list
            Dim result As New List(Of String)

            ' Is there a thing?
            If tokens Is Nothing OrElse tokens.Any = False Then Return result

            ' now make the list
            Dim resultCounter = 1
            ' Each chunk starts with "(n/m)" and a LF, which count against the limit. For example,
            ' "(1/3)\n" is 6 characters and leaves 154 of 160.
            Dim resultText As New System.Text.StringBuilder
            ' The first pass runs with totalResults 0, so its headers read "(n/0)". They exist
            ' only to measure the chunk count.
            resultText.Append($"({resultCounter}/{totalResults})" & vbLf)
            ' True while the chunk holds only its header. This skips the overflow test so an
            ' oversize token is cut instead of leaving a header-only chunk.
            Dim chunkHasOnlyHeader = True
            ' Set when a token fits only without its trailing space or LF. That token is then
            ' appended trimmed.
            Dim tooLongLastIteration As Boolean = False

            For Each token In tokens
                ' CRLF becomes LF so each line break costs one character.
                Dim tokenizedMessage = token.Replace(vbCrLf, vbLf)

                ' does this token overflow the current message?
                If chunkHasOnlyHeader = False AndAlso resultText.Length + tokenizedMessage.Length > maximumCharacters Then
                    ' A token that fits once its trailing separator is removed stays in the
                    ' current chunk.
                    If resultText.Length + tokenizedMessage.TrimEnd(vbLf, " ").Length <= maximumCharacters Then
                        tooLongLastIteration = True
                    Else
                        ' The finished chunk loses its trailing separator before it is stored.
                        result.Add(resultText.ToString.TrimEnd(vbLf, " "))
                        resultText = New System.Text.StringBuilder
                        resultCounter += 1
                        resultText.Append($"({resultCounter}/{totalResults})" & vbLf)
                        chunkHasOnlyHeader = True
                    End If
                End If

                ' Now add the token
                If chunkHasOnlyHeader AndAlso resultText.Length + tokenizedMessage.Length > maximumCharacters Then
                    ' A token too long even for a fresh chunk is cut to fit with "..." appended,
                    ' and its remainder is dropped. With limit 20 and a 6-character header, 11
                    ' characters are kept.
                    Dim cutPoint = maximumCharacters - resultText.Length
                    cutPoint -= 3 ' save some room for the ...
                    Dim partialToken = tokenizedMessage.Substring(0, Math.Max(0, cutPoint)) & "...".Substring(0, Math.Max(0, Math.Min(3, cutPoint + 3)))
                    resultText.Append(partialToken)
                ElseIf tooLongLastIteration Then
                    resultText.Append(tokenizedMessage.TrimEnd(vbLf, " "))
                    tooLongLastIteration = False
                Else
                    resultText.Append(tokenizedMessage)
                End If
                ' After the first append, later tokens are tested for overflow.
                chunkHasOnlyHeader = False
            Next

            ' Add any remainder
            result.Add(resultText.ToString.TrimEnd(vbLf, " "))


            ' Headers grow when the total gains digits ("(1/9)" versus "(1/10)"), which can push
            ' out extra chunks. The split is redone with the counted total until the count no
            ' longer exceeds the total printed in the headers.
            If totalResults < result.Count Then
                Return JoinTokens(tokens, maximumCharacters, result.Count)
            Else
                Return result
            End If

        End Function

#Region "STATIC ENCODING ROUTINES"
        ''' <summary>
        ''' Sanitizes a string for SMS by attempting to use 7bit characters (not UmlCounted)
        ''' </summary>
        ''' <param name="message"></param>
        ''' <returns></returns>
        Function SanitizeForSms(message As String) As String
            ' Replacement comes first, so CR and LF survive it and are turned into spaces below.
            ' Nothing throws from Regex.Replace.
            message = _notAllowedCharactersRegEx.Replace(message, "_")
            ' CRLF is collapsed first so the pair becomes one space. A lone CR is left as is.
            message = message.Replace(vbCrLf, vbLf)
            message = message.Replace(vbLf, " ")
            Return message
        End Function

        ''' <summary>
        ''' Only None skips tokenizing and headers. It truncates at the limit with no "...".
        ''' </summary>
        Public Enum SmsSplitTypes
            ''' <summary>
            ''' Sort of just truncates the message more than anything, don't use
            ''' </summary>
            None = 0
            ''' <summary>
            ''' will stop adding at word boundaries (space)
            ''' </summary>
            ByWord = 1
            ''' <summary>
            ''' will stop adding at a sentence ender (.?!)
            ''' </summary>
            BySentence = 2
            ''' <summary>
            ''' will stop at a line break (Any, not just Environment.Newline)
            ''' </summary>
            ByLine = 3
            ''' <summary>
            ''' will stop at the exact character limit
            ''' </summary>
            ByCharacter = 4
        End Enum
#End Region
    End Module
End Namespace
