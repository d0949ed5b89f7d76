' Stand-in for wget.exe (Windows): hands the download to this machine's wget, with each backslash
' in the arguments turned into a slash, and exits with its exit code.
Module Wget
    Function Main(args As String()) As Integer
        Dim quoted As New List(Of String)
        For Each arg As String In args
            quoted.Add("""" & arg.Replace("\", "/").Replace("""", "\""") & """")
        Next
        Dim info As New ProcessStartInfo("/usr/bin/wget", String.Join(" ", quoted)) With {
            .UseShellExecute = False
        }
        Using child As Process = Process.Start(info)
            child.WaitForExit()
            Return child.ExitCode
        End Using
    End Function
End Module
