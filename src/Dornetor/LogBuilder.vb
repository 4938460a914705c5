' Builds a timestamped text log with formatting tags, kept either in memory or in a file depending
' on which constructor is used. All output goes through Append inside one shared lock. NewLine
' begins each line: it first flushes any queued pending lines, then inserts a break and records
' where the line starts, so that a later replaceCurrent call or Remove can cut back to that point.
' Positions are character counts in memory mode and byte offsets of the flushed file in file mode.
' Position, ReadFrom and Remove all use the same units.
Imports System.IO
Imports System.Text

Public Class LogBuilder

    ''' <summary>
    ''' Arguments for a queued line, written only when the next NewLine or FlushPendingLines runs.
    ''' </summary>
    Private Class PendingLine
        Public Text As String
        Public Timestamp As Boolean
        Public Formatting As Enums.FormattingOptions
        Public Sub New(text As String, Optional timestamp As Boolean = True, Optional formatting As Enums.FormattingOptions = Enums.FormattingOptions.None)
            Me.Text = text
            Me.Timestamp = timestamp
            Me.Formatting = formatting
        End Sub
    End Class

    ''' <summary>
    ''' Guards every access to the backing store. Monitor locks are re-entrant, so Write and
    ''' Position called while NewLine holds this lock do not deadlock.
    ''' </summary>
    Private _SyncLock As New Object
    ''' <summary>
    ''' Offset where the latest NewLine began, before its timestamp. NewLine with replaceCurrent
    ''' cuts back to it, and both Remove overloads keep it within the remaining text.
    ''' </summary>
    Private _CurrentLineStartPosition As Long = 0
    Private _PendingLines As New List(Of PendingLine)
    Private _StringBuilder As StringBuilder
    Private _FileStream As FileStream
    Private _StreamWriter As StreamWriter

    Public ReadOnly StopWatch As New Stopwatch
    ''' <summary>
    ''' Last character appended, or Nothing after an empty append; after a tagged write it is the
    ''' closing ']' of the tag.
    ''' </summary>
    Public LastCharacter As Char
    Public Indent As Integer = 0
    ''' <summary>
    ''' Added to the current UTC time for timestamps, which still carry the UTC label.
    ''' </summary>
    Public TimeOffset As TimeSpan = TimeSpan.Zero

    Public ReadOnly Property Position As Long
        Get
            ' Returns the character count in memory, or the file offset after flushing so buffered
            ' text is counted; with neither store set it returns 0.
            SyncLock _SyncLock
                If _StringBuilder IsNot Nothing Then
                    Return _StringBuilder.Length
                ElseIf _StreamWriter IsNot Nothing Then
                    _StreamWriter.Flush()
                    Return _FileStream.Position
                End If
            End SyncLock
        End Get
    End Property

    Public Sub New()
        _StringBuilder = New StringBuilder
    End Sub

    Public Sub New(fileStream As FileStream, streamWriter As StreamWriter)
        _FileStream = fileStream
        _StreamWriter = streamWriter
    End Sub

    ''' <summary>
    ''' Callers hold _SyncLock; Append itself does not lock.
    ''' </summary>
    Private Sub Append(text As String)
        If _StringBuilder IsNot Nothing Then
            _StringBuilder.Append(text)
        ElseIf _StreamWriter IsNot Nothing Then
            _StreamWriter.Write(text)
        End If
        If text.Length = 0 Then
            LastCharacter = Nothing
        Else
            LastCharacter = text.Chars(text.Length - 1)
        End If
    End Sub

    Public Function ReadFrom(from As Long) As String
        SyncLock _SyncLock
            If _StringBuilder IsNot Nothing Then
                Return _StringBuilder.ToString.Remove(0, CInt(from))
            ElseIf _FileStream IsNot Nothing Then
                ' Flushing first makes sure buffered text is on disk before reading. The bytes are
                ' decoded as UTF-16, and the reader leaves the stream open, positioned at its end,
                ' so later writes append.
                _StreamWriter?.Flush()
                _FileStream.Position = from
                Using reader As New StreamReader(_FileStream, Encoding.Unicode, False, 1024 * 80, True)
                    Return reader.ReadToEnd
                End Using
            End If
        End SyncLock
        Return Nothing
    End Function

    Public Sub Remove(position As Long)
        SyncLock _SyncLock
            If _StringBuilder IsNot Nothing Then
                _StringBuilder.Remove(CInt(position), _StringBuilder.Length - CInt(position))
            ElseIf _FileStream IsNot Nothing Then
                _StreamWriter?.Flush()
                _FileStream.SetLength(position)
            End If
            ' Keeps the line start from pointing past the truncated end.
            If _CurrentLineStartPosition > position Then _CurrentLineStartPosition = position
        End SyncLock
    End Sub

    Public Sub Remove(from As Long, [to] As Long)
        SyncLock _SyncLock
            If _StringBuilder IsNot Nothing Then
                _StringBuilder.Remove(CInt(from), CInt([to] - from))
            ElseIf _FileStream IsNot Nothing Then
                _StreamWriter?.Flush()
                ' Example: length 100, from 20, to 50 copies the last 50 bytes and cuts the file
                ' to 20, then rewrites them, leaving length 70.
                Dim tailLength As Int32 = _FileStream.Length - [to]
                If tailLength > 0 Then
                    Dim buffer(tailLength - 1) As Byte
                    _FileStream.Position = [to]
                    _FileStream.Read(buffer, 0, tailLength)
                    ' Shrinking below the current position moves the stream position to the new
                    ' end, so the tail is written back starting at from.
                    _FileStream.SetLength(from)
                    _FileStream.Write(buffer, 0, tailLength)
                Else
                    _FileStream.SetLength(from)
                End If
            End If
            ' Example with from 20, to 50: a line start of 60 shifts to 30, and one of 30, inside
            ' the removed range, becomes 20.
            If _CurrentLineStartPosition > from Then
                If _CurrentLineStartPosition > [to] Then
                    _CurrentLineStartPosition -= ([to] - from)
                Else
                    _CurrentLineStartPosition = from
                End If
            End If
        End SyncLock
    End Sub

    Public Function Write(text As String, Optional formatting As Enums.FormattingOptions = Enums.FormattingOptions.None) As LogBuilder
        Dim tag As String
        ' Emphasis maps to important, Negative to error, Muted to internal, and anything else to
        ' no tag.
        Select Case formatting
            Case Enums.FormattingOptions.Emphasis
                tag = "important"
            Case Enums.FormattingOptions.Negative
                tag = "error"
            Case Enums.FormattingOptions.Muted
                tag = "internal"
            Case Else
                tag = Nothing
        End Select
        Write(text, tag)
        Return Me
    End Function

    Private Function Write(text As String, tag As String) As LogBuilder
        SyncLock _SyncLock
            ' Example: Write("Failed", Negative) appends [#cd-error]Failed[/cd-error]. A null,
            ' empty or blank tag appends the text unchanged.
            If Not String.IsNullOrWhiteSpace(tag) Then
                Append("[#cd-")
                Append(tag)
                Append("]")
                Append(text)
                Append("[/cd-")
                Append(tag)
                Append("]")
            Else
                Append(text)
            End If
        End SyncLock
        Return Me
    End Function

    Public Function NewLine(text As String, Optional formatting As Enums.FormattingOptions = Enums.FormattingOptions.None, Optional timestamp As Boolean = True, Optional replaceCurrent As Boolean = False, Optional startWatch As Boolean = False) As LogBuilder
        ' Replacing cuts back to the start of the last line, removing its timestamp too. It skips
        ' both the pending-line flush and the break, so the new content takes that line's place.
        If replaceCurrent Then
            Remove(_CurrentLineStartPosition)
        Else
            If _PendingLines.Count > 0 Then
                ' Copying and clearing before writing means the nested NewLine calls see an empty
                ' queue and do not write these lines twice.
                Dim lines = _PendingLines.ToArray
                _PendingLines.Clear()
                For Each line In lines
                    NewLine(line.Text, line.Formatting, line.Timestamp, False, False)
                Next
            End If
            SyncLock _SyncLock
                ' Skipping the break when nothing has been written keeps the log from starting
                ' with an empty line. A byte-order mark the writer put in the file is not text.
                If Position > If(_StreamWriter?.Encoding.GetPreamble().Length, 0) Then
                    Write(Environment.NewLine, Enums.FormattingOptions.None)
                End If
                ' The recorded start comes after the break, so replacing a line keeps the break
                ' before it.
                If _StringBuilder IsNot Nothing Then
                    _CurrentLineStartPosition = _StringBuilder.Length
                ElseIf _FileStream IsNot Nothing Then
                    _StreamWriter?.Flush()
                    _CurrentLineStartPosition = _FileStream.Position
                End If
            End SyncLock
        End If
        ' Adds TimeOffset before formatting, so a one-hour offset at 10:00:00 UTC prints 11:00:00
        ' with the UTC label.
        If timestamp Then Write(String.Format("[{0} UTC] ", DateTime.UtcNow.Add(TimeOffset).ToString("yyyy-MM-dd HH:mm:ss")), Enums.FormattingOptions.None)
        If Indent > 0 Then Write("".PadLeft(Indent), Enums.FormattingOptions.None)
        If text IsNot Nothing Then Write(text, formatting)
        ' Lets a later WriteElapsedTime report the time since this line began.
        If startWatch Then StopWatch.Restart()
        Return Me
    End Function

    Public Function FlushPendingLines() As LogBuilder
        If _PendingLines.Count > 0 Then
            Dim lines = _PendingLines.ToArray
            _PendingLines.Clear()
            For Each line In lines
                NewLine(line.Text, line.Formatting, line.Timestamp, False, False)
            Next
        End If
        Return Me
    End Function

    Public Function NewPendingLine(text As String, Optional timestamp As Boolean = False, Optional formatting As Enums.FormattingOptions = Enums.FormattingOptions.None) As LogBuilder
        ' Null or empty text is dropped. Unlike NewLine, the timestamp defaults to off.
        If Not String.IsNullOrEmpty(text) Then
            _PendingLines.Add(New PendingLine(text, timestamp, formatting))
        End If
        Return Me
    End Function

    Public Function WritePendingLine(text As String) As LogBuilder
        ' Extends the most recently queued line; with nothing queued, the text is discarded.
        If Not String.IsNullOrEmpty(text) AndAlso _PendingLines.Count > 0 Then
            _PendingLines.Last.Text &= text
        End If
        Return Me
    End Function

    Public Function SkipLine() As LogBuilder
        ' Writes only a break, plus indentation if Indent is set, giving a line without a
        ' timestamp.
        NewLine(Nothing, Enums.FormattingOptions.None, False, False, False)
        Return Me
    End Function

    Public Function Separator(Optional formatting As Enums.FormattingOptions = Enums.FormattingOptions.Emphasis, Optional timestamp As Boolean = True) As LogBuilder
        NewLine("".PadRight(90, "-"c), formatting, timestamp)
        Return Me
    End Function

    Public Function AddStep(stepCode As String) As LogBuilder
        ' Wraps the step code as [#cd-addstep]code[/cd-addstep]; ReachStep uses the step tag
        ' instead.
        Write(stepCode, "addstep")
        Return Me
    End Function

    Public Function ReachStep(stepCode As String) As LogBuilder
        Write(stepCode, "step")
        Return Me
    End Function

    Public Function WriteElapsedTime(Optional withParantheses As Boolean = True, Optional stopWatch As Boolean = True, Optional formatting As Enums.FormattingOptions = Enums.FormattingOptions.None) As LogBuilder
        ' With stopWatch True, the watch is stopped before reading and reset afterwards, leaving
        ' it at zero and stopped. Otherwise the running value is written and timing continues.
        If stopWatch Then Me.StopWatch.Stop()
        WriteElapsedTime(Me.StopWatch.Elapsed, withParantheses, formatting)
        If stopWatch Then Me.StopWatch.Reset()
        Return Me
    End Function

    Public Function WriteElapsedTime(elaspedTime As TimeSpan, Optional withParantheses As Boolean = True, Optional formatting As Enums.FormattingOptions = Enums.FormattingOptions.None) As LogBuilder
        If withParantheses Then
            ' Adds a space only if one is not already last; after a tagged write the last
            ' character is ']', so a space is added.
            If LastCharacter <> " "c Then
                Write(" ", Enums.FormattingOptions.None)
            End If
            ' Formatting wraps the opening parenthesis, the time and the closing parenthesis in
            ' separate tag pairs.
            Write("(", formatting)
        End If
        Write(FormatTimeSpan(elaspedTime), formatting)
        If withParantheses Then
            Write(")", formatting)
        End If
        Return Me
    End Function

    Public Function WriteOKWithElapsedTime(Optional stopWatch As Boolean = True) As LogBuilder
        If LastCharacter <> " "c Then
            Write(" ", Enums.FormattingOptions.None)
        End If
        ' Produces text such as " OK (1.25s)".
        Write("OK", Enums.FormattingOptions.None).
            WriteElapsedTime(True, stopWatch, Enums.FormattingOptions.None)
        Return Me
    End Function

    Public Function NewRowsCopiedLine(batchCount As Long, totalCount As Long, batchCopyElapsedTime As TimeSpan) As LogBuilder
        ' Empty text still gets the break, timestamp and indent before the row counts.
        Return NewLine("").
            WriteRowsCopiedLine(batchCount, totalCount, batchCopyElapsedTime)
    End Function

    Public Function WriteRowsCopiedLine(batchCount As Long, totalCount As Long, batchCopyElapsedTime As TimeSpan) As LogBuilder
        Write(String.Format("{0} rows copied", batchCount))
        ' Example: batch 500, total 1500 and 2.5s give "500 rows copied for a total of 1500 rows
        ' (2.50s)."; when the total does not exceed the batch, the total part is left out.
        If totalCount > batchCount Then
            Write(String.Format(" for a total of {0} rows", totalCount))
        End If
        Write(String.Format(" ({0}).", FormatTimeSpan(batchCopyElapsedTime)))
        Return Me
    End Function

    Public Overrides Function ToString() As String
        SyncLock _SyncLock
            If _StringBuilder IsNot Nothing Then
                Return _StringBuilder.ToString
            ElseIf _FileStream IsNot Nothing AndAlso _FileStream.CanRead Then
                _StreamWriter?.Flush()
                _FileStream.Position = 0
                Using reader As New StreamReader(_FileStream, Encoding.Unicode, False, 1024 * 80, True)
                    Return reader.ReadToEnd
                End Using
            End If
        End SyncLock
        Return Nothing
    End Function

    Public Shared Function FormatTimeSpan(timeSpan As TimeSpan) As String
        ' Below 10s, shows two decimals in the current culture (3.40s); larger spans show whole
        ' units. Example: 3725 seconds gives 1h 2m 5s.
        If timeSpan.TotalSeconds < 10 Then
            Return String.Format("{0:F2}s", timeSpan.TotalSeconds)
        ElseIf timeSpan.TotalMinutes < 1 Then
            ' The Seconds component truncates, so 12.9s shows as 12s.
            Return String.Format("{0}s", timeSpan.Seconds)
        ElseIf timeSpan.TotalHours < 1 Then
            Return String.Format("{0}m {1}s", timeSpan.Minutes, timeSpan.Seconds)
        ElseIf timeSpan.TotalDays < 1 Then
            Return String.Format("{0}h {1}m {2}s", timeSpan.Hours, timeSpan.Minutes, timeSpan.Seconds)
        Else
            Return String.Format("{0}d {1}h {2}m {3}s", timeSpan.Days, timeSpan.Hours, timeSpan.Minutes, timeSpan.Seconds)
        End If
    End Function

End Class
