Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' A build of the program run in a pty, as the start command runs it, with a temp and an appdata
''' of its own. The test command exports the rest of the host's environment (stubs/host.sh).
''' </summary>
Public NotInheritable Class Session
    Implements IDisposable

    ''' <summary>
    ''' Four folders up from the test binaries is the repository root, where stubs lives.
    ''' </summary>
    Public Shared ReadOnly Root As String =
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' The built program's path comes from the MSMU_RS variable; Run uses it when no program is
    ''' given.
    ''' </summary>
    Public Shared ReadOnly Built As String = Environment.GetEnvironmentVariable("MSMU_RS")

    ''' <summary>
    ''' Each session gets its own folder; Dispose deletes it together with temp and appdata.
    ''' </summary>
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "msmu-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Temp As String = Path.Combine(Home, "temp")
    Public ReadOnly AppData As String = Path.Combine(Home, "appdata")
    Public ReadOnly Mods As String = Path.Combine(AppData, ".minecraft", "mods")
    Private ReadOnly output As New StringBuilder()
    Private proc As Process
    ''' <summary>
    ''' Offset in output just past the last match; each WaitFor searches from here.
    ''' </summary>
    Private seen As Integer

    Public Sub New(Optional arguments As String = "", Optional program As String = Nothing,
                   Optional windowId As String = Nothing, Optional start As Boolean = True)
        Directory.CreateDirectory(Temp)
        ' CreateDirectory also makes the parent folders, so appdata and .minecraft exist before
        ' any run.
        Directory.CreateDirectory(Mods)
        If start Then Run(arguments, program, windowId)
    End Sub

    Public Sub Run(Optional arguments As String = "", Optional program As String = Nothing,
                   Optional windowId As String = Nothing)
        ' script -qfec runs the command in a pty, flushes its output and returns the child's exit
        ' code; stty sets 50 rows so cursor rows such as 25 fit. The program's path is
        ' single-quoted while the arguments stay unquoted, so the shell splits them.
        Dim info As New ProcessStartInfo("script",
            "-qfec ""stty rows 50 cols 160; exec mono '" & If(program, Built) & "' " & arguments & """ /dev/null") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' The program's temp and appdata folders are pointed into this session's Home.
        info.EnvironmentVariables("temp") = Temp
        info.EnvironmentVariables("appdata") = AppData
        ' The test host's WINDOWID is removed, so the program sees one only when a test passes it.
        info.EnvironmentVariables.Remove("WINDOWID")
        If windowId IsNot Nothing Then info.EnvironmentVariables("WINDOWID") = windowId
        proc = Process.Start(info)
        Dim stream = proc.StandardOutput.BaseStream
        Dim reader As New Thread(
            Sub()
                ' The decoder keeps a partly read UTF-8 sequence between reads, so a character
                ' split across two 4096-byte reads still decodes.
                Dim decoder = Encoding.UTF8.GetDecoder()
                Dim bytes(4095) As Byte, chars(4095) As Char
                Do
                    Dim n = stream.Read(bytes, 0, bytes.Length)
                    ' Read returns 0 once the pty closes, which ends the thread.
                    If n <= 0 Then Exit Do
                    Dim c = decoder.GetChars(bytes, 0, n, chars, 0)
                    ' Shares the lock with Text, so readers never see a half-written append.
                    SyncLock output
                        output.Append(chars, 0, c)
                    End SyncLock
                Loop
            End Sub) With {.IsBackground = True}
        reader.Start()
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock output
                Return output.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits for text to appear after what earlier waits have matched.</summary>
    Public Sub WaitFor(expected As String, Optional seconds As Integer = 60)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do
            Dim at = Text.IndexOf(expected, seen, StringComparison.Ordinal)
            If at >= 0 Then
                ' Moving past the match means that waiting twice for the same text needs two
                ' occurrences of it.
                seen = at + expected.Length
                Return
            End If
            If DateTime.Now > deadline Then
                ' The failure message shows only output not yet matched.
                Assert.Fail("Not seen: " & expected & vbLf & "Output: " & Text.Substring(seen))
            End If
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Send(keys As String)
        ' Flush sends the keys at once, not when the buffer fills.
        proc.StandardInput.Write(keys)
        proc.StandardInput.Flush()
    End Sub

    Public Sub WaitForExit()
        ' Waits at most 60 seconds.
        Assert.True(proc.WaitForExit(60000), "The program did not end: " & Text.Substring(seen))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If proc IsNot Nothing AndAlso Not proc.HasExited Then
            ' The program runs as a child of script, so its children are killed first and script
            ' itself afterwards.
            Process.Start("pkill", "-KILL -P " & proc.Id).WaitForExit()
            proc.Kill()
        End If
        Directory.Delete(Home, True)
    End Sub
End Class
