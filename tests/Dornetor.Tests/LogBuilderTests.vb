Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Dornetor.Enums

Public Class LogBuilderTests
    Private Shared ReadOnly NL As String = Environment.NewLine

    <Fact>
    Public Sub WritesTimestampedIndentedTaggedAndPendingLines()
        Dim log As New LogBuilder With {.Indent = 2}
        log.NewLine("start").Write("bad", FormattingOptions.Negative).Write("i", FormattingOptions.Muted).Write("!", FormattingOptions.Emphasis).Write("plain", FormattingOptions.Indent)
        log.NewLine("temp", timestamp:=False)
        log.NewPendingLine("queued").WritePendingLine("+more").NewPendingLine("")
        ' Replacing the current line neither flushes the pending line nor breaks the line.
        log.NewLine("step ", timestamp:=False, replaceCurrent:=True).AddStep("A").ReachStep("B")
        log.Separator(timestamp:=False)
        log.Indent = 0
        log.NewLine("copy", timestamp:=False, startWatch:=True).WriteOKWithElapsedTime()
        log.WriteElapsedTime(TimeSpan.FromSeconds(125), formatting:=FormattingOptions.Muted).WriteElapsedTime(TimeSpan.FromSeconds(45), False)
        log.NewRowsCopiedLine(500, 1500, TimeSpan.FromSeconds(12)).WriteRowsCopiedLine(5, 5, TimeSpan.FromSeconds(45))
        log.NewPendingLine("last", True).FlushPendingLines()

        Dim text = Regex.Replace(log.ToString(), "\[\d{4}-\d\d-\d\d \d\d:\d\d:\d\d UTC\] ", "[T] ")
        text = Regex.Replace(text, "\(\d[.,]\d\ds\)", "(E)")
        Dim m = Function(s As String) $"[#cd-internal]{s}[/cd-internal]"
        Assert.Equal(String.Join(NL,
            "[T]   start[#cd-error]bad[/cd-error][#cd-internal]i[/cd-internal][#cd-important]![/cd-important]plain",
            "  step [#cd-addstep]A[/cd-addstep][#cd-step]B[/cd-step]",
            "  queued+more",
            "  [#cd-important]" & New String("-"c, 90) & "[/cd-important]",
            $"copy OK (E) {m("(")}{m("2m 5s")}{m(")")}45s",
            "[T] 500 rows copied for a total of 1500 rows (12s).5 rows copied (45s).",
            "[T] last"), text)
        Assert.False(log.StopWatch.IsRunning)
        Assert.StartsWith("[19", New LogBuilder With {.TimeOffset = TimeSpan.FromDays(-36500)}.NewLine("x").ToString())
    End Sub

    ''' <summary>
    ''' In a file, also with a writer that keeps text in its buffer (AutoFlush off, its default).
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub RemovesSpansAndReadsFromAnOffsetInMemoryAndInAFile(autoFlush As Boolean)
        Dim path = IO.Path.GetTempFileName()
        Try
            Using fs As New FileStream(path, FileMode.Create, FileAccess.ReadWrite), sw As New StreamWriter(fs, Encoding.Unicode) With {.AutoFlush = autoFlush}
                For Each item In {(New LogBuilder(), 1), (New LogBuilder(fs, sw), 2)}
                    Dim log = item.Item1, unit = item.Item2
                    log.NewLine("one", timestamp:=False)
                    Dim mark = log.Position
                    log.NewLine("two", timestamp:=False).NewLine("three", timestamp:=False)
                    Assert.Equal($"{NL}two{NL}three", log.ReadFrom(mark))
                    ' Cutting the span before the current line moves the line start back with it.
                    log.Remove(mark, mark + (NL.Length + 3) * unit)
                    log.NewLine("3", timestamp:=False, replaceCurrent:=True)
                    Assert.Equal($"one{NL}3", log.ToString())
                    log.Remove(mark)
                    log.NewLine("!", timestamp:=False, replaceCurrent:=True)
                    Assert.Equal("one!", log.ToString())
                Next
            End Using
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub FormatsTimeSpansByMagnitude()
        Assert.Equal((3.46).ToString("F2") & "s", LogBuilder.FormatTimeSpan(TimeSpan.FromSeconds(3.456)))
        Assert.Equal("45s", LogBuilder.FormatTimeSpan(TimeSpan.FromSeconds(45.9)))
        Assert.Equal("2m 5s", LogBuilder.FormatTimeSpan(TimeSpan.FromSeconds(125)))
        Assert.Equal("1h 2m 5s", LogBuilder.FormatTimeSpan(TimeSpan.FromSeconds(3725)))
        Assert.Equal("1d 1h 0m 0s", LogBuilder.FormatTimeSpan(TimeSpan.FromSeconds(90000)))
    End Sub
End Class
