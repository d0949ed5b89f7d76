Imports System.IO
Imports System.Reflection

''' <summary>
''' The update check against the served MSMU_RS_Var: a newer build served under MSMU_RS_EXE, and
''' the version file taken away. Each test puts the served folder back as it was.
''' </summary>
Public Class UpdateTests
    ''' <summary>
    ''' The update server's root folder, shared with the packs that ProgramTests serves.
    ''' </summary>
    Private Shared ReadOnly Served As String = Path.Combine(Session.Root, "stubs", "updates")
    Private Shared ReadOnly Newer As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "newer", "MSMU_RS.exe")

    Private Shared Sub ServeNewer()
        Directory.CreateDirectory(Path.Combine(Served, "MSMU_RS_EXE"))
        File.Copy(Newer, Path.Combine(Served, "MSMU_RS_EXE", "MSMU_RS.exe"), True)
        File.WriteAllText(Path.Combine(Served, "MSMU_RS_Var"), "1.0.1.0")
    End Sub

    Private Shared Sub ServeCurrent()
        File.WriteAllText(Path.Combine(Served, "MSMU_RS_Var"), "1.0.0.0")
        Directory.Delete(Path.Combine(Served, "MSMU_RS_EXE"), True)
    End Sub

    <Fact>
    Public Sub YesReplacesTheProgramAndStartsTheNewVersion()
        Using program As New Session(start:=False)
            ' The program runs from a copy so that the update replaces the copy, not the shared
            ' build.
            Dim copy = Path.Combine(program.Home, "program")
            Directory.CreateDirectory(copy)
            ' Every file of the build folder is copied, so the copy runs like the build.
            For Each file In Directory.GetFiles(Path.GetDirectoryName(Session.Built))
                IO.File.Copy(file, Path.Combine(copy, Path.GetFileName(file)))
            Next
            ServeNewer()
            Try
                program.Run(program:=Path.Combine(copy, "MSMU_RS.exe"))
                program.WaitFor("MSMU_RSのアップデートがあります")
                program.WaitFor("1.0.0.0 → 1.0.1.0")
                program.WaitFor("更新を開始しますか? (Y/N)")
                program.Send("y")
                program.WaitFor("更新を開始します")
                program.WaitForExit()
                Dim window = ProgramTests.WaitForWindow("MSMU_RS   1.0.1.0")
                ' The same window 5 seconds later shows that the new version keeps running.
                Threading.Thread.Sleep(5000)
                Assert.Equal(window, ProgramTests.WaitForWindow("MSMU_RS   1.0.1.0"))
                Process.Start("xdotool", "windowkill " & window).WaitForExit()
            Finally
                ServeCurrent()
            End Try
            ' The copied exe on disk is now the newer assembly.
            Assert.Equal("1.0.1.0", AssemblyName.GetAssemblyName(Path.Combine(copy, "MSMU_RS.exe")).Version.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub NoStopsAndRemovesBothWorkFolders()
        ' Served before the session starts, since the check runs at start.
        ServeNewer()
        Try
            Using program As New Session()
                program.WaitFor("更新を開始しますか? (Y/N)")
                ' The new build is already downloaded to the update work folder when the question
                ' appears.
                Assert.True(File.Exists(Path.Combine(program.Temp, "MSMU_CUI_UPDATE", "MSMU_RS.exe")))
                program.Send("n")
                program.WaitFor("更新を中断し終了します")
                program.Send("x")
                program.WaitForExit()
                ' After "n" no work folder may remain in temp.
                Assert.Empty(Directory.GetDirectories(program.Temp))
            End Using
        Finally
            ServeCurrent()
        End Try
    End Sub

    <Fact>
    Public Sub NoAnswerFromTheUpdateServerShowsTheErrorAndExits()
        Dim version = Path.Combine(Served, "MSMU_RS_Var")
        ' With the version file moved away the check gets no answer; Finally moves it back.
        File.Move(version, version & ".away")
        Try
            Using program As New Session()
                program.WaitFor("エラーが発生しました 時間をおいてやり直してください")
                program.Send("x")
                program.WaitForExit()
            End Using
        Finally
            File.Move(version & ".away", version)
        End Try
    End Sub
End Class
