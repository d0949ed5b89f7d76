Imports System.IO
Imports System.IO.Compression

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's jobs, each run the way a user runs it: the built program in a pty, the stand-ins
''' on PATH and the update server at http://updates.example/ (stubs/updates).
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' Last line of the repository menu, so waiting for it means the whole menu has been printed
    ''' and a choice can be sent.
    ''' </summary>
    Private Const Menu As String = "0.リポジトリ外のサーバー(URLの直接入力)"
    ''' <summary>
    ''' Printed once the mods have been replaced; install tests wait for it before they inspect the
    ''' mods folder.
    ''' </summary>
    Private Const Finished As String = "modの更新を完了しました"
    ''' <summary>
    ''' Shown just before the program waits for a key to end; tests send "x" after it so that
    ''' WaitForExit can succeed.
    ''' </summary>
    Private Const PressKey As String = "終了するには何かキーを押してください"

    ''' <summary>Serves a pack at http://updates.example/&lt;name&gt;/ holding mods/&lt;file&gt; for each file.</summary>
    Private Shared Function ServePack(ParamArray files As String()) As String
        ' A fresh GUID in the name keeps each served pack apart, so a pack left behind by one test
        ' is never downloaded by another.
        Dim name = "test-" & Guid.NewGuid().ToString("N")
        Dim folder = Path.Combine(Session.Root, "stubs", "updates", name)
        Directory.CreateDirectory(Path.Combine(folder, "pack", "mods"))
        For Each file In files
            ' Each file's content is its own name, so every entry in the zip is non-empty and can
            ' be told apart.
            IO.File.WriteAllText(Path.Combine(folder, "pack", "mods", file), file)
        Next
        ' The zip is made from the "pack" folder, so its entries start at mods/; for example,
        ' ServePack("a.jar") serves name/mcsmodpack.zip holding mods/a.jar.
        ZipFile.CreateFromDirectory(Path.Combine(folder, "pack"), Path.Combine(folder, "mcsmodpack.zip"))
        Return name
    End Function

    ''' <summary>
    ''' Deletes the whole served folder, zip and unpacked files alike; callers run it in Finally so
    ''' a failing test does not leave its pack on the server.
    ''' </summary>
    Private Shared Sub Unserve(name As String)
        Directory.Delete(Path.Combine(Session.Root, "stubs", "updates", name), True)
    End Sub

    ''' <summary>
    ''' Runs command through sh -c and returns its trimmed standard output once it has ended; the
    ''' command sits inside double quotes, so callers quote with single quotes.
    ''' </summary>
    Friend Shared Function X(command As String) As String
        Dim info As New ProcessStartInfo("sh", "-c """ & command & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p = Process.Start(info)
            ' All output is read before WaitForExit so the child never blocks on a full pipe.
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text.Trim()
        End Using
    End Function

    ''' <summary>Waits for a shown top-level window whose name holds title; returns its id.</summary>
    Friend Shared Function WaitForWindow(title As String) As String
        ' At most 100 tries 200 ms apart, about 20 seconds in all.
        For i = 1 To 100
            ' head keeps the first id when several shown windows match the title.
            Dim id = X("xdotool search --onlyvisible --name '" & title & "' | head -n 1")
            If id <> "" Then Return id
            Threading.Thread.Sleep(200)
        Next
        Assert.Fail("No window named " & title)
        ' Assert.Fail throws, so this only satisfies the function's return.
        Return Nothing
    End Function

    <Fact>
    Public Sub StartShowsTitleChecksForUpdateAndOffersTheRepositories()
        Using program As New Session()
            ' ESC ] 0 ; text BEL is the terminal's set-title sequence, so this checks that the
            ' console title carries the version.
            program.WaitFor(ChrW(27) & "]0;MSMU_RS   1.0.0.0" & ChrW(7))
            program.WaitFor("modパックのリポジトリを番号で選択してください")
            program.WaitFor("1.MSMU modpack")
            program.WaitFor(Menu)
            ' The served version file names this build's own version, so no update notice may
            ' appear.
            Assert.DoesNotContain("アップデートがあります", program.Text)
        End Using
    End Sub

    <Fact>
    Public Sub BuiltInRepositoryInstallsThePackAndShowsItsReadme()
        ' start:=False lets the test fill the mods folder before the program starts.
        Using program As New Session(start:=False)
            File.WriteAllText(Path.Combine(program.Mods, "old.jar"), "old")
            Directory.CreateDirectory(Path.Combine(program.Mods, "mcheli"))
            Directory.CreateDirectory(Path.Combine(program.Mods, "1.7.10"))
            Directory.CreateDirectory(Path.Combine(program.Mods, "config"))
            program.Run()
            program.WaitFor(Menu)
            program.Send("1")
            program.WaitFor(".minecraftですか?(Y/N)")
            program.Send("y")
            program.WaitFor("開始しますか? (Y/N)")
            program.Send("y")
            program.WaitFor(Finished)
            program.WaitFor(PressKey)
            ' GetFiles gives no fixed order, so the names are sorted before they are compared.
            Assert.Equal({"examplemod-a-1.0.jar", "examplemod-b-2.1.jar", "modpack_info.readme_MSMU"},
                         Directory.GetFiles(program.Mods).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f))
            Assert.Equal({"config"}, Directory.GetDirectories(program.Mods).Select(AddressOf Path.GetFileName))
            program.Send("x")
            program.WaitForExit()
            ' The program's work folder under temp must be gone once it has exited.
            Assert.False(Directory.Exists(Path.Combine(program.Temp, "MSMU_CUI")))
            Dim window = WaitForWindow("modpack_info.readme_MSMU - notepad")
            ' xterm names its window before it sets the window's pid, so its process is found by its arguments.
            Dim shown = X("ps -o args= -C xterm").Split(ChrW(10))
            X("xdotool windowkill " & window)
            ' Matched by suffix because the xterm's own options come before -e in its arguments.
            Assert.Contains(shown, Function(args) args.EndsWith("-e cat " & Path.Combine(program.Mods, "modpack_info.readme_MSMU")))
        End Using
    End Sub

    <Fact>
    Public Sub TypedRepositoryUrlInstallsThatPack()
        Dim pack = ServePack("other-3.0.jar")
        Try
            Using program As New Session()
                program.WaitFor(Menu)
                program.Send("0")
                program.WaitFor("URLを入力しエンターキーを押してください")
                ' vbCr ends the line the way Enter does in the pty.
                program.Send("http://updates.example/" & pack & "/" & vbCr)
                program.WaitFor(".minecraftですか?(Y/N)")
                program.Send("y")
                program.WaitFor("開始しますか? (Y/N)")
                program.Send("y")
                program.WaitFor(Finished)
                Assert.Equal({"other-3.0.jar"}, Directory.GetFiles(program.Mods).Select(AddressOf Path.GetFileName))
            End Using
        Finally
            Unserve(pack)
        End Try
    End Sub

    <Fact>
    Public Sub MenuRefusesMissingRepositoriesAndOtherKeys()
        Using program As New Session()
            program.WaitFor(Menu)
            ' "5" names no repository and "z" is not a number; each is refused and asked again,
            ' and "1" is then accepted.
            program.Send("5")
            program.WaitFor("リポジトリ5はありません  もう一度入力してください")
            program.Send("z")
            program.WaitFor("確認できませんでした  もう一度入力してください")
            program.Send("1")
            program.WaitFor("リポジトリ1を選択しました")
        End Using
    End Sub

    <Fact>
    Public Sub TypedModsFolderIsAskedAgainUntilItHoldsMods()
        Using program As New Session()
            program.WaitFor(Menu)
            program.Send("1")
            program.WaitFor(".minecraftですか?(Y/N)")
            program.Send("n")
            program.WaitFor("modsディレクトリのある場所を入力してください")
            ' Home holds no mods folder directly, so this path is refused.
            program.Send(program.Home & vbCr)
            program.WaitFor("modsフォルダの存在を確認できませんでした 再入力してください")
            ' After the refusal the program takes a key again before the path, so "n" is sent
            ' ahead of the second path.
            program.Send("n")
            program.Send(Path.Combine(program.AppData, ".minecraft") & vbCr)
            program.WaitFor("modsフォルダの存在を確認しました")
            ' The typed folder uses slashes while the program joins mods with a backslash, so the
            ' echoed path mixes both.
            program.WaitFor("/.minecraft\modsのmodを更新します")
        End Using
    End Sub

    <Fact>
    Public Sub NoAtTheConfirmQuitsAndRemovesTheWorkFolder()
        Using program As New Session()
            program.WaitFor(Menu)
            program.Send("1")
            program.WaitFor(".minecraftですか?(Y/N)")
            program.Send("y")
            program.WaitFor("開始しますか? (Y/N)")
            program.Send("n")
            program.WaitFor("終了します。なにかキーを押してください。")
            program.Send("x")
            program.WaitForExit()
            Assert.False(Directory.Exists(Path.Combine(program.Temp, "MSMU_CUI")))
        End Using
    End Sub

    <Fact>
    Public Sub RepositoryWithoutAPackEndsInTheDownloadError()
        Using program As New Session()
            program.WaitFor(Menu)
            program.Send("0")
            ' Input is sent without waiting for each prompt; the pty holds it until the program
            ' reads it.
            program.Send("http://updates.example/no-such-pack/" & vbCr)
            program.Send("y")
            program.WaitFor("開始しますか? (Y/N)")
            program.Send("y")
            program.WaitFor("エラーが発生しました。URLが違うか、サーバーがダウンしています。もしくは空き容量不足です。")
            program.WaitFor(PressKey)
            program.Send("x")
            program.WaitForExit()
        End Using
    End Sub

    <Fact>
    Public Sub PackThatCannotReplaceTheModsEndsInTheErrorBranch()
        Dim pack = ServePack("blocked.jar")
        Try
            Using program As New Session(start:=False)
                ' A directory with the name of the pack's jar stands in the way, so replacing the
                ' mods fails.
                Directory.CreateDirectory(Path.Combine(program.Mods, "blocked.jar"))
                program.Run()
                program.WaitFor(Menu)
                program.Send("0")
                program.Send("http://updates.example/" & pack & "/" & vbCr)
                program.Send("y")
                program.WaitFor("開始しますか? (Y/N)")
                program.Send("y")
                program.WaitFor("ほかのプログラムがmodsフォルダにアクセスしているため続行できません。")
                program.WaitFor(PressKey)
                program.Send("x")
                program.WaitForExit()
                Assert.DoesNotContain(Finished, program.Text)
            End Using
        Finally
            Unserve(pack)
        End Try
    End Sub

    <Fact>
    Public Sub ArgumentsInstallWithoutAPromptAndExpandTheFolder()
        Using program As New Session("-r http://updates.example/modpack/ -d %appdata%/.minecraft")
            program.WaitFor("Mode:ArgumentAutoRunningβ")
            program.WaitFor("mods前ディレクトリ(フルパス)")
            program.WaitFor(program.AppData & "/.minecraft")
            program.WaitFor(Finished)
            program.WaitFor(PressKey)
            ' Argument mode must never ask a Y/N question.
            Assert.DoesNotContain("(Y/N)", program.Text)
            Assert.True(File.Exists(Path.Combine(program.Mods, "examplemod-a-1.0.jar")))
        End Using
    End Sub

    <Fact>
    Public Sub ArgumentsWithoutADFolderFallBackToTheMenu()
        ' "-x" is not a known option and -d is missing, so the arguments are refused and the menu
        ' follows.
        Using program As New Session("-r http://updates.example/modpack/ -x folder")
            program.WaitFor("Mode:ArgumentAutoRunningβ")
            program.WaitFor("上記の引数エラーです。通常モードに移行します。")
            program.WaitFor(Menu)
        End Using
    End Sub

    <Fact>
    Public Sub ArgumentFolderWithoutModsEndsInTheError()
        ' /nonexistent holds no mods folder.
        Using program As New Session("-r http://updates.example/modpack/ -d /nonexistent")
            program.WaitFor("エラーが発生しました。modsフォルダが存在しません。")
            program.WaitFor(PressKey)
            program.Send("x")
            program.WaitForExit()
        End Using
    End Sub
End Class
