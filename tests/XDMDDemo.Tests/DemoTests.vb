' Runs the built demo once, as the README's start command does: reads what the XDMD stand-in
' was asked to show until the sequence has come round to the image a second time, then holds
' Escape. Every wait is bounded, so a hang fails the run instead of stalling it.
Public Class DemoRun
    Public ReadOnly Lines As New List(Of String)
    Public ReadOnly Exited As Boolean
    Public ReadOnly ExitCode As Integer
    ' The lines of the first round, up to the image's third transition.
    Public ReadOnly FirstRound As List(Of String)

    Public Const Image As String = "TransitionSurface 128x32 into 0,0,128,32"

    Public Sub New()
        ' The executable is looked for by swapping the tests\XDMDDemo.Tests segment of this
        ' assembly's base directory for src, so the test and demo build outputs must sit in
        ' parallel folders; Path.Combine gives that segment the platform's own separator.
        Dim Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory.Replace(Path.Combine("tests", "XDMDDemo.Tests"), "src"), "XDMDDemo.exe")
        Dim Demo As Process = Process.Start(New ProcessStartInfo("mono", """" & Exe & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim SecondRound As New ManualResetEventSlim()
        Dim Images As Integer = 0
        AddHandler Demo.OutputDataReceived, Sub(Sender, E)
                                                ' Null data means the output stream has closed, so
                                                ' the event is also set then; a demo that ends early
                                                ' does not keep the wait below running for its full
                                                ' two minutes.
                                                If E.Data Is Nothing Then SecondRound.Set() : Return
                                                SyncLock Lines
                                                    Lines.Add(E.Data)
                                                End SyncLock
                                                ' The image's two transitions start each round.
                                                If E.Data = Image Then Images += 1 : If Images = 3 Then SecondRound.Set()
                                            End Sub
        Demo.BeginOutputReadLine()
        ' The result of the wait is ignored: on a timeout the run still goes on to press Escape,
        ' and the tests that look for the second round fail instead.
        SecondRound.Wait(TimeSpan.FromSeconds(120))
        ' Escape is held down for half a second between keydown and keyup, and each xdotool call
        ' gets at most five seconds.
        Process.Start("xdotool", "keydown Escape").WaitForExit(5000)
        Thread.Sleep(500)
        Process.Start("xdotool", "keyup Escape").WaitForExit(5000)
        Exited = Demo.WaitForExit(20000)
        ' After a timed wait succeeds, the untimed WaitForExit also waits for the redirected
        ' output to reach its end, so Lines is complete. A killed demo leaves Exited False and
        ' ExitCode at its default of 0.
        If Exited Then Demo.WaitForExit() : ExitCode = Demo.ExitCode Else Demo.Kill()
        SyncLock Lines
            Dim Third As Integer = Enumerable.Range(0, Lines.Count).Where(Function(Index) Lines(Index) = Image).Skip(2).DefaultIfEmpty(Lines.Count).First()
            FirstRound = Lines.Take(Third).ToList()
        End SyncLock
    End Sub

    Public Function Drawn(ByVal Text As String) As List(Of String)
        ' This is a prefix match on the opening quote and the text, so "Score" matches every "Draw
        ' ""Score: ..." line. Only the first round is searched.
        Return FirstRound.Where(Function(Line) Line.StartsWith("Draw """ & Text)).ToList()
    End Function
End Class

Public Class DemoTests
    Implements IClassFixture(Of DemoRun)

    Private ReadOnly Run As DemoRun

    Public Sub New(ByVal Run As DemoRun)
        Me.Run = Run
    End Sub

    <Fact>
    Public Sub ShowsTheImageWithTwoTransitions()
        Assert.Equal({"PlayFlash uac.swf", DemoRun.Image, DemoRun.Image}, Run.Lines.Take(3))
    End Sub

    <Fact>
    Public Sub ShowsTheWelcomeText()
        Assert.Contains("TransitionFont ""Welcome to the XDMD Demo."" at 10,10", Run.FirstRound)
    End Sub

    <Fact>
    Public Sub PlaysTheVideoIntoASurfaceOfItsAspectRatio()
        ' A 320x240 video scaled to a width of 128 gives 128 * 240 / 320 = 96 rows, hence the
        ' 128x96 surface.
        Dim Video As List(Of String) = Run.FirstRound.SkipWhile(Function(Line) Not Line.StartsWith("PlayVideo")).Take(4).ToList()
        Assert.Equal({"PlayVideo invaders.mp4 320x240", "TransitionSurface 128x96 into 0,0,128,96", "TransitionSurface 128x96 into 0,0,128,96", "StopVideo"}, Video)
    End Sub

    <Fact>
    Public Sub ShowsTextFadeAndZoom()
        Assert.Contains("TransitionFont ""Text Fade."" at 10,10", Run.FirstRound)
        Assert.Contains("TransitionFont ""Zoom."" at -18,0", Run.FirstRound)
    End Sub

    <Fact>
    Public Sub CountsTheScoreTo500()
        ' Assert.Equal needs exactly these 500 lines in this order, so there can be no other
        ' "Score" draw in the first round. The check below covers every line of the run.
        Dim Expected = Enumerable.Range(1, 500).Select(Function(Score) String.Format("Draw ""Score: {0:000000}"" at 10,10 brightness 15", Score))
        Assert.Equal(Expected, Run.Drawn("Score"))
        Assert.DoesNotContain(Run.Lines, Function(Line) Line.Contains("Score: 000501"))
    End Sub

    <Fact>
    Public Sub PulsesXDMDUpTo15AndBackTo0()
        Dim Brightness = Run.Drawn("XDMD").Select(Function(Line) CInt(Line.Substring(Line.LastIndexOf(" "c) + 1)))
        ' The expected values are 1 up to 15, one extra 15, then 14 down to 0 (Range(0, 15)
        ' reversed), which is 31 values.
        Dim Expected = Enumerable.Range(1, 15).Concat({15}).Concat(Enumerable.Range(0, 15).Reverse())
        Assert.Equal(300, Brightness.Count())
        Assert.Equal(Expected, Brightness.Take(31))
        Assert.All(Run.Drawn("XDMD"), Sub(Line) Assert.StartsWith("Draw ""XDMD"" at 50,10 ", Line))
    End Sub

    <Fact>
    Public Sub StartsTheSequenceAgain()
        ' This is the third image line, which begins the second round.
        Assert.Equal(DemoRun.Image, Run.Lines(Run.FirstRound.Count))
        Assert.Equal("Draw ""XDMD""", Run.FirstRound.Last().Substring(0, 11))
    End Sub

    <Fact>
    Public Sub EscapeEndsTheProgram()
        Assert.True(Run.Exited)
        Assert.Equal(0, Run.ExitCode)
    End Sub
End Class
