Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' The splash, the panel and the console-position watcher against a console window of known
''' geometry: an xterm the test opens, its id handed to the program as WINDOWID.
''' </summary>
Public Class WindowTests
    Implements IDisposable

    Private ReadOnly consoleTitle As String = "msmu-console-" & Guid.NewGuid().ToString("N")
    Private ReadOnly console As Process
    Private ReadOnly consoleId As String

    Public Sub New()
        console = Process.Start("xterm", "-geometry 100x40+150+120 -title " & consoleTitle & " -e sleep 300")
        consoleId = ProgramTests.WaitForWindow(consoleTitle)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        console.Kill()
    End Sub

    ''' <summary>Win32's window rectangle of a top-level (Left, Top, Right, Bottom), border taken in.</summary>
    Private Function ConsoleRect() As Integer()
        Dim info = ProgramTests.X("xwininfo -id " & consoleId)
        ' xwininfo gives the corner outside the border, and the size inside it.
        Dim value = Function(name As String) CInt(Regex.Match(info, name & ":\s+(-?\d+)").Groups(1).Value)
        Dim border = value("Border width")
        Return {value("Absolute upper-left X"), value("Absolute upper-left Y"),
                value("Absolute upper-left X") + value("Width") + 2 * border,
                value("Absolute upper-left Y") + value("Height") + 2 * border}
    End Function

    ''' <summary>The root's children from the top of the stack down, as "id WxH+X+Y".</summary>
    Private Shared Function TopLevels() As List(Of String)
        Return Regex.Matches(ProgramTests.X("xwininfo -root -children"), "(0x[0-9a-f]+) .*?\s(\d+x\d+)\+-?\d+\+-?\d+\s+(\+-?\d+\+-?\d+)").
            Cast(Of Match)().Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value & m.Groups(3).Value).ToList()
    End Function

    ''' <summary>Waits until the panel and the splash stand where the console's rectangle puts them,
    ''' both in front of the console.</summary>
    Private Sub AssertPlaced()
        Dim r = ConsoleRect()
        Dim panel = String.Format("{0}x{1}+{2}+{3}", CInt((r(2) - r(0)) * 0.6), CInt((r(3) - r(1)) * 0.9), r(2) - 400, r(1) + 45)
        Dim splash = String.Format("+{0}+{1}", r(0) - 28, r(1) - 83)
        Dim stack As List(Of String) = Nothing
        For i = 1 To 50
            stack = TopLevels()
            Dim console = stack.FindIndex(Function(w) w.StartsWith("0x" & CLng(consoleId).ToString("x") & " "))
            Dim p = stack.FindIndex(Function(w) w.EndsWith(" " & panel))
            Dim s = stack.FindIndex(Function(w) w.EndsWith(splash))
            If p >= 0 AndAlso s >= 0 AndAlso p < console AndAlso s < console Then Return
            Thread.Sleep(200)
        Next
        Assert.Fail("Panel " & panel & " and splash " & splash & " not in front of " & consoleId & ": " & String.Join(", ", stack))
    End Sub

    <Fact>
    Public Sub PanelAndSplashFollowTheConsoleWindow()
        Using program As New Session(windowId:=consoleId)
            program.WaitFor("0.リポジトリ外のサーバー")
            AssertPlaced()
            ProgramTests.X("xdotool windowmove " & consoleId & " 400 260")
            AssertPlaced()
            ' The console on top, as after a click: no window in front of it.
            ProgramTests.X("xdotool windowraise " & consoleId)
            AssertPlaced()
            Assert.DoesNotContain("X11 Error", program.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WatcherPrintsTheConsoleRectangle()
        Dim watcher = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "watch", "MSMU_RS.exe")
        Using program As New Session(program:=watcher, windowId:=consoleId)
            Dim r = ConsoleRect()
            program.WaitFor(String.Format("{{X={0},Y={1},Width={2},Height={3}}}", r(0), r(1), r(2) - r(0), r(3) - r(1)))
            ProgramTests.X("xdotool windowmove " & consoleId & " 400 260")
            r = ConsoleRect()
            program.WaitFor(String.Format("{{X={0},Y={1},Width={2},Height={3}}}", r(0), r(1), r(2) - r(0), r(3) - r(1)))
            program.Send("x")
            program.WaitForExit()
        End Using
    End Sub

    <Fact>
    Public Sub PanelWritesBaseStepsInTheirColours()
        Dim panel As FConsole = Nothing
        Dim ui As New Thread(Sub()
                                 panel = New FConsole()
                                 Application.Run(panel)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Mono gives the form its handle some milliseconds before it records the form's thread;
        ' until then InvokeRequired is False and a write here would run on this thread.
        While panel Is Nothing OrElse Not panel.IsHandleCreated OrElse Not panel.InvokeRequired
            Thread.Sleep(10)
        End While
        panel.AppendColoredLine("stale", Color.Red)
        panel.Invoke(New Action(Sub()
                                    panel.ClearOutput()
                                    panel.AppendColoredLine("進行", Color.White)
                                    panel.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                End Sub))
        panel.AppendColoredLine("  * modsディレクトリの選択", Color.Yellow)
        panel.WriteLine("plain")
        Dim lines As String() = Nothing
        Dim colours As New List(Of Color)
        panel.Invoke(New Action(Sub()
                                    Dim box = DirectCast(panel.Controls(0), RichTextBox)
                                    lines = box.Lines
                                    For Each line In {1, 2, 3}
                                        box.Select(box.GetFirstCharIndexFromLine(line) + 3, 1)
                                        colours.Add(box.SelectionColor)
                                    Next
                                    panel.Close()
                                End Sub))
        ui.Join()
        Assert.Equal({"進行", "  o リポジトリの選択", "  * modsディレクトリの選択", "plain", ""}, lines)
        Assert.Equal({Color.Green.ToArgb(), Color.Yellow.ToArgb(), Color.White.ToArgb()}, colours.Select(Function(c) c.ToArgb()))
    End Sub
End Class
