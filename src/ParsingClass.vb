''' <summary>Class to  parse arrays and output queues. Design your application to work the fastest
''' in the least amount of time. Regular expression are fast, but the algorithm is designed 
''' to work asynchronously, so if you have no way to know when the Array closes your regular
'''  expression, you must not use this class to complete in a single shot the processing
'''  of the regular expression.See parameter ChunkByChunk on the ParsingStreamReader.</summary>
''' <remarks>In order to parse incoming arrays to strings, you can have the stream parsed by
''' carriage returns, use a regular expression or a custom function that you have code somewhere else.
''' The speed of execution depens on the expression used.</remarks>
Public NotInheritable Class ParsingClass
    Implements IMessageParser


    ''' <summary>
    ''' Set only for LineBreak and Custom parsing; Nothing for RegularExpression.
    ''' </summary>
    Private m_ParsingFunc As ParseNextFunction
    Private m_ParsingType As ParsingType
    Private m_Regex As System.Text.RegularExpressions.Regex

    ''' <summary>
    ''' Chars is ByRef. On return it holds only the unparsed tail, or Nothing when everything was
    ''' consumed.
    ''' </summary>
    Private Sub Parse(ByVal que As System.Collections.Queue, ByRef Chars() As Char) Implements IMessageParser.Parse
        Dim loc, length As Integer
        Dim text As String
        Dim nextstartpos As Integer
        Select Case Me.m_ParsingType
            Case ParsingType.Custom, ParsingType.LineBreak
                Do
                    ' The function returns the length of the next token starting at loc and sets
                    ' nextstartpos past its terminator. Leaving nextstartpos equal to loc means no
                    ' complete token remains.
                    length = Me.m_ParsingFunc.Invoke(Chars, loc, nextstartpos)
                    If nextstartpos = loc Then
                        'exit condition 1. If nextstartpos = StartLoc there
                        'are no more line breaks or terminators, exit
                        Exit Do
                    End If
                    ' The token excludes its terminator. For "ab" CR LF "cd" from 0, length is 2 and
                    ' nextstartpos is 4, so "ab" is queued. The next call finds no terminator and
                    ' "cd" is kept.
                    text = New String(Chars, loc, length)
                    que.Enqueue(text)
                    loc = nextstartpos
                Loop
                ' nextstartpos is now the start of the unterminated rest. When nothing was parsed
                ' it is 0 and the whole array is kept.
                UpdateArray(nextstartpos, Chars)


            Case ParsingType.RegularExpression
                ParseRegEx(que, Chars)
                'update the array
        End Select
    End Sub

    Private Sub UpdateArray(ByVal lastchar As Integer, ByRef chars() As Char)
        ' Everything was consumed. Nothing tells the reader there is no partial data to store.
        If lastchar = chars.Length Then
            'drop everything
            chars = Nothing
        ElseIf lastchar >= 0 Then
            'sets one array with the necessary length
            Dim newarray(chars.Length - lastchar - 1) As Char
            ' Keeps the chars from lastchar to the end. For a length of 6 and lastchar 4, a 2-char
            ' array is kept. A negative lastchar leaves chars untouched.
            Array.Copy(chars, lastchar, newarray, 0, newarray.Length)
            chars = newarray
        End If
    End Sub

    ''' <summary>Use to parse the input stream divided in lines (using carriage returns most commonly)</summary>
    Public Sub New(ByVal ParseType As ParsingType)
        Me.m_ParsingType = ParseType
        Select Case ParseType
            Case ParsingType.LineBreak
                Me.m_ParsingFunc = New ParseNextFunction(AddressOf Me.LineBreakParser)
            Case Else
                ' Only LineBreak is accepted here. Custom needs a delegate and RegularExpression
                ' needs a pattern, both from the other constructors.
                Throw New StateException("IllegalParameterValue")
        End Select
    End Sub


    ''' <summary>Use this consructor to create a parser that uses an existing or custom defined Parsing function</summary>
    ''' <param name="CustomParser">Pointer to the parsing function</param>
    ''' <remarks>the function CustomParser must me a Shared function or
    ''' its invokation will associate the static function pointer with
    ''' this class everytime a new instance is created</remarks>
    Public Sub New(ByVal CustomParser As ParseNextFunction)
        Me.m_ParsingType = ParsingType.Custom
        Me.m_ParsingFunc = CustomParser
    End Sub

    ''' <summary>Use this consructor to create a parser that uses RegEx parsing</summary>
    ''' <param name="pattern">Pattern to be used for Regular Expressions</param>
    '''  <param name="options">Options used in Regular Expressions</param>
    ''' <remarks>Be advised that regular expression parsing needs time to be executed and
    ''' may be resource expensive. The regular expression parser gets the entire internal
    ''' array, converts it to a string and applies the regular expression to it. If a
    ''' match is found, then the input string is trimmed. If you experience slowness
    ''' consider using a custom or standard line break parser for use on the input
    ''' stream</remarks>
    Public Sub New(ByVal Pattern As String, Optional ByVal options As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.None)
        Me.m_ParsingType = ParsingType.RegularExpression
        Me.m_Regex = New System.Text.RegularExpressions.Regex(Pattern, options)
    End Sub

    ''' <summary>Passed as a pointer to parse strings lines (terminated by carriage returns and line feeds) </summary>
    ''' <param name="Chars">Array containig the characters to be parsed</param>
    ''' <param name="StartLoc">Location where to start parse the array, first time this is zero</param>
    ''' <param name="NextStart">Returns the array location where the next parsing can be started. If the function returns -1 this 
    ''' position could be the end of the string or the location of the terminating character, depending
    ''' on circumstances, and it can then be passed directly to the next call without any change</param>
    ''' <remarks>In order to work properly this function should be "linked" to the state machine
    ''' by means of a ParsingStreamReader object. The ParsingStreamReader object will parse 
    ''' the incoming stream by calling this function until no string can be isolated. If, on the other hand,
    ''' a runtime error occurs, one exception is thrown.</remarks>
    Private Function LineBreakParser(ByVal Chars() As Char, ByVal StartLoc As Integer, ByRef NextStart As Integer) As Integer
        ' NextStart starts at StartLoc, so leaving it unchanged signals that no terminator was
        ' found.
        NextStart = StartLoc
        Dim counter As Integer
        Dim ch As Char
        Dim length As Integer
        ' If the loop ends without a terminator, the function returns 0 with NextStart still at
        ' StartLoc.
        For counter = StartLoc To UBound(Chars)
            ch = Chars(counter)
            ' A lone LF ends a line. An LF right at StartLoc gives an empty line: length 0, with
            ' NextStart moved on by one.
            If ch = ControlChars.Lf Then
                'It is a line feed
                NextStart = counter + 1
                Return counter - StartLoc
            ElseIf ch = ControlChars.Cr Then
                ' A CR as the last char may be the first half of a CR LF split across reads, so no
                ' token is reported and the CR stays for the next pass.
                If counter = UBound(Chars) Then
                    'If it's the last one in the array can be also the beginning
                    'of a new line break, so skip it and let's hope next time we
                    Return 0
                Else
                    length = counter - StartLoc
                    ' CR LF counts as one terminator and two chars are skipped. A CR not followed
                    ' by LF also ends a line.
                    If Chars(counter + 1) = ControlChars.Lf Then
                        'line feed follows
                        NextStart = counter + 2
                        Return length
                    Else
                        NextStart = counter + 1
                        Return length
                    End If
                End If
            End If
        Next

    End Function


    Private Sub ParseRegEx(ByVal que As System.Collections.Queue, ByRef chars() As Char)
        Dim pos As Integer

        Dim charstring As String
        Dim eachmatch As System.Text.RegularExpressions.Match
        Dim collection As  _
        System.Text.RegularExpressions.MatchCollection
        ' The whole pending buffer is rebuilt as a string each time, so unmatched text is scanned
        ' again after every later read.
        charstring = New String(chars)
        collection = Me.m_Regex.Matches(charstring)

        For Each eachmatch In collection
            que.Enqueue(eachmatch.Value)
        Next
        ' After the loop, eachmatch holds the last match, or Nothing if there was none. Text
        ' between matches is dropped. For "a1b2c" with pattern \d, "1" and "2" are queued, pos is
        ' 4, and "c" is kept.
        If Not eachmatch Is Nothing Then
            If eachmatch.Success Then pos = eachmatch.Index + eachmatch.Length
        End If
        ' With no match pos stays 0, so the whole array is kept for the next pass.
        Me.UpdateArray(pos, chars)
    End Sub


End Class
