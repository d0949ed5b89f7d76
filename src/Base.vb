Imports System.Drawing

''' <summary>
''' Holds the whole console workflow in one shared method. The class has no fields of its own; it
''' reads the version string from Start.Mvar and draws its progress checklist on
''' Start.SubConsoleForm.
''' </summary>
Public Class Base
    ''' <summary>
    ''' Runs the session from top to bottom. It prepares a scratch folder under %temp%, compares
    ''' versions and may update itself, then takes a repository and a Minecraft folder either from
    ''' the command-line arguments or from prompts. Finally it downloads mcsmodpack.zip with the
    ''' bundled wget, unpacks it and replaces the mods. Every exit path ends the process with End,
    ''' so the method never returns normally. The error, cancel and finish paths delete the scratch
    ''' folder just before ending.
    ''' </summary>
    Public Shared Sub CallBat1() ' New環境の認識

        ' Every path below is built from the %temp% value, so the scratch folder MSMU_CUI and the
        ' update folder MSMU_CUI_UPDATE both sit directly under it.
        Dim temp = Environment.GetEnvironmentVariable("temp")

        ' Leftovers from an earlier run are removed first. Later existence checks, such as the
        ' ones for mcsmodpack.zip and the extzip target, then only see files written in this run.
        If IO.Directory.Exists(temp + "\MSMU_CUI") Then
            IO.Directory.Delete(temp + "\MSMU_CUI", True)
        End If
        If IO.Directory.Exists(temp + "\MSMU_CUI_UPDATE") Then
            IO.Directory.Delete(temp + "\MSMU_CUI_UPDATE", True)
        End If
        IO.Directory.CreateDirectory(temp + "\MSMU_CUI")
        IO.Directory.CreateDirectory(temp + "\MSMU_CUI\wget")
        ' wget.exe is stored as an embedded resource and written out because the modpack download
        ' later runs it as a separate process. The False argument overwrites the file rather than
        ' appending to it.
        Dim wget = My.Resources.wget '組み込みリソース
        My.Computer.FileSystem.WriteAllBytes(temp + "\MSMU_CUI\wget\wget.exe", wget, False)

        '更新チェック
        Try
            ' Fetches the remote version text with a 30000 ms timeout and overwrites any local
            ' copy. A network error, a timeout or a file error all land in the Catch.
            My.Computer.Network.DownloadFile("http://updates.example/MSMU_RS_Var",
            temp + "\MSMU_CUI\MSMU_RS_Var", True, 30000)
        Catch
            Console.WriteLine("エラーが発生しました 時間をおいてやり直してください")
            Console.WriteLine("終了するには何かキーを押してください . . .")
            ' Both branches delete the scratch folder and End, so any key closes the program. The
            ' same pattern repeats at each later "press any key" prompt.
            Select Case Console.ReadKey().KeyChar
                Case "y", "Y"
                    IO.Directory.Delete(temp + "\MSMU_CUI", True)
                    End
                Case Else
                    IO.Directory.Delete(temp + "\MSMU_CUI", True)
                    End
            End Select
            End
        End Try

        Dim MVAR_RS = IO.File.ReadAllText(temp + "\MSMU_CUI\MSMU_RS_Var")

        ' Only the first seven characters of the local and remote version strings are compared, so
        ' differences after that are ignored. Both strings must be at least seven characters long
        ' for Substring to succeed. For example, "1.2.3-a" against "1.2.4-a" differs and starts
        ' the update.
        If Start.Mvar.Substring(0, 7) = MVAR_RS.Substring(0, 7) Then
            Console.WriteLine(" ")
        Else
            Console.WriteLine(" ")
            Console.WriteLine("MSMU_RSのアップデートがあります")
            Console.WriteLine(Start.Mvar.Substring(0, 7) + " → " + MVAR_RS.Substring(0, 7))
            System.Threading.Thread.Sleep(3000)
            Console.WriteLine(" ")
            Console.WriteLine("ダウンロードを開始します")
            ' The new executable is downloaded into its own folder, MSMU_CUI_UPDATE, rather than
            ' into the scratch folder.
            IO.Directory.CreateDirectory(temp + "\MSMU_CUI_UPDATE")
            My.Computer.Network.DownloadFile("http://updates.example/MSMU_RS_EXE/MSMU_RS.exe",
            temp + "\MSMU_CUI_UPDATE\MSMU_RS.exe", True, 30000)
            System.Threading.Thread.Sleep(3000)
            Console.WriteLine("ダウンロードが完了しました")
            System.Threading.Thread.Sleep(3000)

            Console.WriteLine("更新を開始しますか? (Y/N)")

            ' Loops until Y or N is pressed; any other key prints a retry message and reads again.
            Do
                Select Case Console.ReadKey().KeyChar
                    Case "y", "Y"
                        Console.WriteLine("更新を開始します")
                        ' Environment.CommandLine is the full original command line, including the
                        ' executable path and its arguments. Replaying it after the move therefore
                        ' restarts the program with the same arguments.
                        Dim procarg = Environment.CommandLine
                        ' A separate cmd.exe moves the downloaded file over this assembly's own
                        ' path, waits, and then reruns the saved command line. The quoted blank
                        ' after start is taken as the window title, so a quoted program path in
                        ' the command line is not mistaken for one. End then terminates this
                        ' process right after cmd is launched.
                        Process.Start("cmd.exe", " /min /c move /y " + """" + temp + "\MSMU_CUI_UPDATE\MSMU_RS.exe" + """" + " " + """" + System.Reflection.Assembly.GetExecutingAssembly().Location + """" + " > nul & cmd.exe /c title MSMU_RS  " + Start.Mvar + " & timeout 3 >nul & echo 更新が完了しました 再起動します & timeout 7 > nul & start "" "" " + procarg) 'cmd.exeに引数を渡す
                        End
                        Exit Do
                    Case "n", "N"
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine("更新を中断し終了します")
                        Console.ForegroundColor = ConsoleColor.White
                        Console.WriteLine("続行するには何かキーを押してください . . .")
                        ' After N, the next keypress removes both the scratch folder and the
                        ' update folder, so the downloaded executable is discarded.
                        Select Case Console.ReadKey().KeyChar
                            Case "y", "Y"
                                IO.Directory.Delete(temp + "\MSMU_CUI", True)
                                IO.Directory.Delete(temp + "\MSMU_CUI_UPDATE", True)
                                End
                                Exit Select
                            Case Else
                                IO.Directory.Delete(temp + "\MSMU_CUI", True)
                                IO.Directory.Delete(temp + "\MSMU_CUI_UPDATE", True)
                                End
                                Exit Select
                        End Select
                        Exit Do
                    Case Else
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine("確認できませんでした  もう一度入力してください")
                        Console.ForegroundColor = ConsoleColor.White
                        Continue Do
                End Select
            Loop
        End If

        '引数から自動起動
        Dim cmds As String() = Environment.GetCommandLineArgs()
        Dim writer As New System.IO.StreamWriter(temp + "\MSMU_CUI\mshs1.txt", True)

        For Each cmd As String In cmds
            writer.WriteLine(cmd)
        Next
        writer.Close()

        Dim REPO As String
        Dim dir As String

        If IO.File.ReadAllLines(temp + "\MSMU_CUI\mshs1.txt").Length >= 5 Then
            If IO.File.ReadAllLines(temp + "\MSMU_CUI\mshs1.txt").Length <= 5 Then
                Console.WriteLine(" ")
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine("Mode:ArgumentAutoRunningβ")
                Console.ForegroundColor = ConsoleColor.White
                System.Threading.Thread.Sleep(3000)
                Console.WriteLine(" ")


                Dim PROCESS1 As New Process()

                With PROCESS1.StartInfo
                    ' ComSpec names the command interpreter. Its standard output is redirected so
                    ' the findstr result can be read back as text.
                    .FileName = System.Environment.GetEnvironmentVariable("ComSpec")
                    .UseShellExecute = False 'シェル機能を使用するか
                    .RedirectStandardOutput = True 'StandardOutputストリームをStandardOutputで読み取れるようにする
                    .RedirectStandardInput = False 'StandardInputストリームをStandardInputで受け入れるようにする
                    .CreateNoWindow = True 'ウィンドウを表示せず活動する
                    '引数では文字列の開始と終わりは必ず " で囲む
                    .Arguments = " /min /c findstr /n /x " & """" & "\-r" & """" & " " & """" & temp + "\MSMU_CUI\mshs1.txt" & """"
                End With

                ' findstr /n /x prints each line that is exactly -r, prefixed with its 1-based
                ' line number, such as "2:-r". ReadToEnd runs before WaitForExit, so the
                ' redirected output is fully read before the wait.
                PROCESS1.Start()
                Dim str1 As String = PROCESS1.StandardOutput.ReadToEnd()
                PROCESS1.WaitForExit()
                PROCESS1.Close()

                ' Left keeps only the first character of that output, which is the line number.
                ' With the layout app.exe, -r, URL, -d, DIR, findstr prints "2:-r" and arg_num1
                ' becomes "2". Because ReadAllLines is zero-based, lines("2") is the third line,
                ' the URL that follows -r. Only one-digit line numbers fit, which the five-line
                ' rule guarantees.
                Dim arg_num1 = Left(str1, 1)

                Dim lines() As String = IO.File.ReadAllLines(temp + "\MSMU_CUI\mshs1.txt")

                Console.WriteLine(" ")
                Console.WriteLine("modパックリポジトリ")
                ' If -r is missing, findstr prints nothing and the empty string cannot convert to
                ' an index. If -r is the last line, the index runs past the array. Either
                ' exception sends control to the interactive prompts.
                Try
                    Console.WriteLine(lines(arg_num1))
                Catch ex As Exception
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("上記の引数エラーです。通常モードに移行します。")
                    Console.ForegroundColor = ConsoleColor.White
                    System.Threading.Thread.Sleep(3000)
                    GoTo GRNL
                End Try
                ' The same lookup already succeeded inside the Try above, so it cannot fail here.
                REPO = lines(arg_num1)

                Console.WriteLine(" ")


                Dim PROCESS2 As New Process()

                With PROCESS2.StartInfo
                    .FileName = System.Environment.GetEnvironmentVariable("ComSpec")
                    .UseShellExecute = False 'シェル機能を使用するか
                    .RedirectStandardOutput = True 'StandardOutputストリームをStandardOutputで読み取れるようにする
                    .RedirectStandardInput = False 'StandardInputストリームをStandardInputで受け入れるようにする
                    .CreateNoWindow = True 'ウィンドウを表示せず活動する
                    '引数では文字列の開始と終わりは必ず " で囲む
                    .Arguments = " /min /c findstr /n /x " & """" & "\-d" & """" & " " & """" & temp + "\MSMU_CUI\mshs1.txt" & """"
                End With

                PROCESS2.Start()
                Dim str2 As String = PROCESS2.StandardOutput.ReadToEnd()
                PROCESS2.WaitForExit()
                PROCESS2.Close()

                ' Uses the same technique as for -r. With the example layout findstr prints
                ' "4:-d", so arg_num2 is "4" and lines2(4) is the fifth line, the directory
                ' argument.
                Dim arg_num2 = Left(str2, 1)
                Dim lines2() As String = IO.File.ReadAllLines(temp + "\MSMU_CUI\mshs1.txt")
                Console.WriteLine("mods前ディレクトリ(引数記載)")
                Try
                    Console.WriteLine(lines2(arg_num2))
                Catch ex As Exception
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("上記の引数エラーです。通常モードに移行します。")
                    Console.ForegroundColor = ConsoleColor.White
                    System.Threading.Thread.Sleep(3000)
                    GoTo GRNL
                End Try

                ' Passing the directory through cmd's echo lets cmd expand any %VAR% references in
                ' it, so an argument such as %appdata%\.minecraft becomes a full path.
                Dim PROCESS3 As New Process()

                With PROCESS3.StartInfo
                    .FileName = System.Environment.GetEnvironmentVariable("ComSpec")
                    .UseShellExecute = False 'シェル機能を使用するか
                    .RedirectStandardOutput = True 'StandardOutputストリームをStandardOutputで読み取れるようにする
                    .RedirectStandardInput = False 'StandardInputストリームをStandardInputで受け入れるようにする
                    .CreateNoWindow = True 'ウィンドウを表示せず活動する
                    .Arguments = " /min /c echo " & lines2(arg_num2)
                End With

                PROCESS3.Start()
                Dim str3 As String = PROCESS3.StandardOutput.ReadToEnd()
                PROCESS3.WaitForExit()
                PROCESS3.Close()
                Console.WriteLine("mods前ディレクトリ(フルパス)")
                Console.WriteLine(str3)
                ' echo ends its output with a line break, which is stripped here so the path can
                ' be joined with "\mods".
                dir = str3.Replace(Environment.NewLine, "")

                ' Argument mode has no retry loop. A directory without a mods subfolder ends the
                ' program instead of falling back to the prompts.
                If IO.Directory.Exists(dir + "\mods") Then
                    Console.ForegroundColor = ConsoleColor.Green
                    Console.WriteLine("modsフォルダの存在を確認しました")
                    Console.ForegroundColor = ConsoleColor.White
                Else
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("エラーが発生しました。modsフォルダが存在しません。")
                    Console.ForegroundColor = ConsoleColor.White
                    Console.WriteLine("終了するには何かキーを押してください . . .")
                    Select Case Console.ReadKey().KeyChar
                        Case "y", "Y"
                            IO.Directory.Delete(temp + "\MSMU_CUI", True)
                            End
                        Case Else
                            IO.Directory.Delete(temp + "\MSMU_CUI", True)
                            End
                    End Select
                End If

                Console.WriteLine(" ")
                Console.WriteLine(" ")
                Console.WriteLine(" ")

                ' Jumping to DLMODP skips the repository prompt, the directory prompt and the
                ' start confirmation, since REPO and dir are already set from the arguments.
                GoTo DLMODP 'RS_Modeおよび通常モードのコードへのジャンプ
            End If
        End If

' The interactive path starts here, either directly or after an argument error caught by either
' Catch above.
GRNL:
        'リポジトリ選択
        Console.WriteLine(" ")
        Console.WriteLine("modパックのリポジトリを番号で選択してください")
        Console.WriteLine(" ")
        ' Each stage redraws the whole checklist. A * marks the current step, o a finished one, -
        ' a pending one and x a failed one.
        Start.SubConsoleForm.Invoke(New Action(Sub()
                                                   Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                   Start.SubConsoleForm.AppendColoredLine("進行", Color.White)
                                                   Start.SubConsoleForm.AppendColoredLine("  * リポジトリの選択", Color.Yellow)
                                                   Start.SubConsoleForm.AppendColoredLine("  - modsディレクトリの選択", Color.White)
                                                   Start.SubConsoleForm.AppendColoredLine("  - modパックダウンロード", Color.White)
                                                   Start.SubConsoleForm.AppendColoredLine("  - modパックの更新", Color.White)
                                               End Sub))

        ' The repository URL and its display name come from embedded resources. Each is written to
        ' a Shift_JIS file in the scratch folder and read back with the same encoding before use.
        Dim repository1Url = My.Resources.repository1
        Dim repository1UrlWriter As New System.IO.StreamWriter(temp + "\MSMU_CUI\repository1", False, System.Text.Encoding.GetEncoding("shift_jis"))
        repository1UrlWriter.WriteLine(repository1Url)
        repository1UrlWriter.Close()

        Dim repository1Name = My.Resources.repository01
        Dim repository1NameWriter As New System.IO.StreamWriter(temp + "\MSMU_CUI\repository01", False, System.Text.Encoding.GetEncoding("shift_jis"))
        repository1NameWriter.WriteLine(repository1Name)
        repository1NameWriter.Close()

        Dim REPOdat1 = IO.File.ReadAllText(temp + "\MSMU_CUI\repository1", System.Text.Encoding.GetEncoding("Shift_JIS"))
        Dim REPOdat2 = IO.File.ReadAllText(temp + "\MSMU_CUI\repository01", System.Text.Encoding.GetEncoding("Shift_JIS"))

        ' WriteLine left a trailing line break in both file copies. Trim removes it for display,
        ' while REPOdat1 keeps it until REPO.Trim() builds the download URL.
        Console.WriteLine("1." + REPOdat2.Trim) 'Trim 前後のタブ、改行、空白を除去
        Console.WriteLine("0.リポジトリ外のサーバー(URLの直接入力)")

        ' Only 1 and 0 leave the loop. Keys 2 to 9 name repositories that are not offered, and any
        ' other key asks again.
        Do
            Console.WriteLine(" ")
            Select Case Console.ReadKey().KeyChar
                Case "1"
                    REPO = REPOdat1
                    Console.Clear()
                    ' After each stage change the screen is cleared and output restarts at row 25,
                    ' so new messages appear lower in the console.
                    Console.SetCursorPosition(0, 25)
                    Console.WriteLine("リポジトリ1を選択しました")
                    Exit Do
                Case "2"
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("リポジトリ2はありません  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
                Case "3"
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("リポジトリ3はありません  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
                Case "4"
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("リポジトリ4はありません  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
                Case "5"
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("リポジトリ5はありません  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
                Case "6"
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("リポジトリ6はありません  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
                Case "7"
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("リポジトリ7はありません  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
                Case "8"
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("リポジトリ8はありません  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
                Case "9"
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("リポジトリ9はありません  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
                Case "0"
                    Console.ForegroundColor = ConsoleColor.Yellow
                    Console.WriteLine("リポジトリ外のサーバーを選択しました")
                    Console.WriteLine("打ち間違いの無いようURLを入力しエンターキーを押してください")
                    Console.ForegroundColor = ConsoleColor.White
                    REPO = Console.ReadLine()
                    Console.WriteLine("入力されたリポジトリ" + REPO)
                    Exit Do
                Case Else
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("確認できませんでした  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
            End Select
        Loop

        Start.SubConsoleForm.Invoke(New Action(Sub()
                                                   Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                   Start.SubConsoleForm.AppendColoredLine("進行", Color.White)
                                                   Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                   Start.SubConsoleForm.AppendColoredLine("  * modsディレクトリの選択", Color.Yellow)
                                                   Start.SubConsoleForm.AppendColoredLine("  - modパックダウンロード", Color.White)
                                                   Start.SubConsoleForm.AppendColoredLine("  - modパックの更新", Color.White)
                                               End Sub))
        Console.WriteLine(" ")
        Console.WriteLine(" ")
        'minecraftフォルダ選択
        Do
            Console.WriteLine("modsディレクトリのある場所は")
            ' The default candidate is %appdata%\.minecraft. The outer loop repeats the whole
            ' question until the chosen folder contains a mods subfolder.
            Dim appdata1 = Environment.GetEnvironmentVariable("appdata")
            Console.WriteLine(appdata1 + "\.minecraftですか?(Y/N)")
            Console.WriteLine(" ")
            Do
                Select Case Console.ReadKey().KeyChar
                    Case "y", "Y"
                        dir = appdata1 + "\.minecraft"
                        Exit Do
                    Case "n", "N"
                        Console.WriteLine("modsディレクトリのある場所を入力してください")
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine("打ち間違いの無いよう入力しエンターキーを押してください")
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine("入力例 D:\Game\minecraft\modsの場合D:\Game\minecraftと入力")
                        Console.ForegroundColor = ConsoleColor.White
                        ' The expected input is the folder that contains mods, not mods itself,
                        ' because "\mods" is appended for the check below and for every later
                        ' delete and copy.
                        dir = Console.ReadLine()
                        Exit Do
                    Case Else
                        Console.ForegroundColor = ConsoleColor.Red
                        Console.WriteLine("確認できませんでした  もう一度入力してください")
                        Console.ForegroundColor = ConsoleColor.White
                        Continue Do
                End Select
            Loop
            Console.WriteLine(" ")
            If IO.Directory.Exists(dir + "\mods") Then
                Console.Clear()
                Console.SetCursorPosition(0, 25)
                Console.WriteLine("modsフォルダの存在を確認しました")
                Exit Do
            Else
                Console.WriteLine("modsフォルダの存在を確認できませんでした 再入力してください")
                Continue Do
            End If
        Loop

        'modパック更新
        Do
            Console.WriteLine(dir + "\modsのmodを更新します")
            Start.SubConsoleForm.Invoke(New Action(Sub()
                                                       Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                       Start.SubConsoleForm.AppendColoredLine("進行", Color.White)
                                                       Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modsディレクトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  - modパックダウンロード", Color.White)
                                                       Start.SubConsoleForm.AppendColoredLine("  - modパックの更新", Color.White)
                                                   End Sub))
            Console.WriteLine(" ")
            Console.WriteLine("開始しますか? (Y/N)")
            Select Case Console.ReadKey().KeyChar
                Case "y", "Y"
                    Exit Do
                Case "n", "N"
                    Console.WriteLine("終了します。なにかキーを押してください。")
                    Start.SubConsoleForm.Invoke(New Action(Sub()
                                                               Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                               Start.SubConsoleForm.AppendColoredLine("進行", Color.Red)
                                                               Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                               Start.SubConsoleForm.AppendColoredLine("  o modsディレクトリの選択", Color.Green)
                                                               Start.SubConsoleForm.AppendColoredLine("  x modパックダウンロード", Color.Red)
                                                               Start.SubConsoleForm.AppendColoredLine("  x modパックの更新", Color.Red)
                                                           End Sub))
                    Select Case Console.ReadKey().KeyChar
                        Case "y", "Y"
                            IO.Directory.Delete(temp + "\MSMU_CUI", True)
                            End
                            Exit Select
                        Case Else
                            IO.Directory.Delete(temp + "\MSMU_CUI", True)
                            End
                            Exit Select
                    End Select
                    Exit Do
                Case Else
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("確認できませんでした  もう一度入力してください")
                    Console.ForegroundColor = ConsoleColor.White
                    Continue Do
            End Select
        Loop

' Both modes meet here, with REPO holding the URL prefix and dir holding the folder that contains
' mods.
DLMODP:

        Console.WriteLine(" ")
        Console.Clear()
        Console.SetCursorPosition(0, 25)
        Console.WriteLine("modパックのダウンロードを開始します")
        Start.SubConsoleForm.Invoke(New Action(Sub()
                                                   Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                   Start.SubConsoleForm.AppendColoredLine("進行", Color.White)
                                                   Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                   Start.SubConsoleForm.AppendColoredLine("  o modsディレクトリの選択", Color.Green)
                                                   Start.SubConsoleForm.AppendColoredLine("  * modパックダウンロード", Color.Yellow)
                                                   Start.SubConsoleForm.AppendColoredLine("  - modパックの更新", Color.White)
                                               End Sub))
        System.Threading.Thread.Sleep(500)
        Console.WriteLine("通信環境やmodの数により時間がかかる場合があります")
        System.Threading.Thread.Sleep(500)
        Console.WriteLine(" ")
        Console.WriteLine(" ")
        Console.WriteLine(" ")
        Console.WriteLine("サーバーからmodパックをダウンロードしています しばらくお待ちください")
        Console.WriteLine(" ")
        Console.WriteLine(" ")

        Dim repod = REPO.Trim() + "mcsmodpack.zip"
        Dim wgetStartInfo As New System.Diagnostics.ProcessStartInfo()
        wgetStartInfo.FileName = temp + "\MSMU_CUI\wget\wget.exe"
        ' Any double quote in the URL becomes %22 so it cannot end the quoted argument early. -P
        ' saves the file into the scratch folder under its remote name, and -q --show-progress
        ' leaves only the progress bar.
        wgetStartInfo.Arguments = "-q --show-progress """ + repod.Replace("""", "%22") + """ -P """ + temp + "\MSMU_CUI"""
        wgetStartInfo.CreateNoWindow = False
        ' With UseShellExecute False and CreateNoWindow False, wget runs inside this console, so
        ' its progress bar appears inline. WaitForExit blocks until the download ends.
        wgetStartInfo.UseShellExecute = False
        System.Diagnostics.Process.Start(wgetStartInfo).WaitForExit()

        Console.WriteLine(" ")
        Console.WriteLine(" ")

        Console.WriteLine(" ")

        ' Success is judged only by whether mcsmodpack.zip now exists in the scratch folder;
        ' wget's exit code is never read.
        If IO.File.Exists(temp + "\MSMU_CUI\mcsmodpack.zip") = False Then
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("エラーが発生しました。URLが違うか、サーバーがダウンしています。もしくは空き容量不足です。")
            Console.ForegroundColor = ConsoleColor.White
            Start.SubConsoleForm.Invoke(New Action(Sub()
                                                       Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                       Start.SubConsoleForm.AppendColoredLine("進行", Color.Red)
                                                       Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modsディレクトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  x modパックダウンロード", Color.Red)
                                                       Start.SubConsoleForm.AppendColoredLine("  x modパックの更新", Color.Red)
                                                   End Sub))
            Console.WriteLine("終了するには何かキーを押してください . . .")
            Select Case Console.ReadKey().KeyChar
                Case "y", "Y"
                    IO.Directory.Delete(temp + "\MSMU_CUI", True)
                    End
                Case Else
                    IO.Directory.Delete(temp + "\MSMU_CUI", True)
                    End
            End Select
        Else
            ' On success, control continues past the If to the update stage. The failure branch
            ' never reaches it, because every key there ends the program.
            Console.WriteLine(" ")
            Console.Clear()
            Console.SetCursorPosition(0, 25)
            Console.WriteLine("ダウンロードが完了しました")
            Start.SubConsoleForm.Invoke(New Action(Sub()
                                                       Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                       Start.SubConsoleForm.AppendColoredLine("進行", Color.White)
                                                       Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modsディレクトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modパックダウンロード", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  - modパックの更新", Color.White)
                                                   End Sub))
            Console.WriteLine(" ")
        End If

        System.Threading.Thread.Sleep(500)
        Console.WriteLine("modパックの更新を開始します")
        Start.SubConsoleForm.Invoke(New Action(Sub()
                                                   Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                   Start.SubConsoleForm.AppendColoredLine("進行", Color.White)
                                                   Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                   Start.SubConsoleForm.AppendColoredLine("  o modsディレクトリの選択", Color.Green)
                                                   Start.SubConsoleForm.AppendColoredLine("  o modパックダウンロード", Color.Green)
                                                   Start.SubConsoleForm.AppendColoredLine("  * modパックの更新", Color.Yellow)
                                               End Sub))
        Console.WriteLine(" ")
        System.Threading.Thread.Sleep(500)

        ' The archive unpacks into extzip, which is new because the scratch folder was recreated
        ' at startup. This call sits outside the Try, so its exceptions do not reach the Catch
        ' below.
        IO.Compression.ZipFile.ExtractToDirectory(temp + "\MSMU_CUI\mcsmodpack.zip", temp + "\MSMU_CUI\extzip") '解凍
        Console.WriteLine("modパックを展開しました")
        Try
            ' A pack without a mods folder goes to the Catch before any old mod is deleted.
            If Not IO.Directory.Exists(temp + "\MSMU_CUI\extzip\mods") Then Throw New IO.DirectoryNotFoundException(temp + "\MSMU_CUI\extzip\mods")
            ' Only files directly inside mods are deleted. Subfolders survive, except mcheli and
            ' 1.7.10, which are removed whole.
            For Each File In IO.Directory.GetFiles(dir + "\mods")
                IO.File.Delete(File)
            Next
            If IO.Directory.Exists(dir + "\mods\mcheli") Then
                IO.Directory.Delete(dir + "\mods\mcheli", True)
            End If
            If IO.Directory.Exists(dir + "\mods\1.7.10") Then
                IO.Directory.Delete(dir + "\mods\1.7.10", True)
            End If
            Console.WriteLine("古いmodを削除しました")
            Console.WriteLine("modをコピーしています")
            System.Threading.Thread.Sleep(500)
            ' CopyDirectory with overwrite True merges the pack's mods folder into the target.
            ' Files with the same relative path are replaced, and surviving subfolders keep any
            ' files the pack does not contain.
            My.Computer.FileSystem.CopyDirectory(temp + "\MSMU_CUI\extzip\mods",
                                                     dir + "\mods", True)
            Console.WriteLine(" ")
            Console.Clear()
            Console.SetCursorPosition(0, 25)
            Console.ForegroundColor = ConsoleColor.Green
            Console.WriteLine("modの更新を完了しました")
            Start.SubConsoleForm.Invoke(New Action(Sub()
                                                       Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                       Start.SubConsoleForm.AppendColoredLine("進行", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modsディレクトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modパックダウンロード", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modパックの更新", Color.Green)
                                                   End Sub))
            Console.ForegroundColor = ConsoleColor.White
            System.Threading.Thread.Sleep(500)
            Console.WriteLine(" ")
            Console.WriteLine("終了するには何かキーを押してください . . .")
            ' The scratch folder is deleted before the readme is checked. Since every old
            ' top-level file in mods was deleted above, a readme found there came from this pack.
            Select Case Console.ReadKey().KeyChar
                Case "y", "Y"
                    IO.Directory.Delete(temp + "\MSMU_CUI", True)
                    If IO.File.Exists(dir + "\mods\modpack_info.readme_MSMU") = True Then
                        Process.Start("notepad.exe", """" + dir + "\mods\modpack_info.readme_MSMU" + """")
                    End If
                    End
                    Exit Select
                Case Else
                    IO.Directory.Delete(temp + "\MSMU_CUI", True)
                    If IO.File.Exists(dir + "\mods\modpack_info.readme_MSMU") = True Then
                        Process.Start("notepad.exe", """" + dir + "\mods\modpack_info.readme_MSMU" + """")
                    End If
                    End
                    Exit Select
            End Select
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("ほかのプログラムがmodsフォルダにアクセスしているため続行できません。")
            Console.WriteLine("作業を途中で中止しました。アクセスしているプログラムを停止後再度実行してください。")
            Console.WriteLine("終了するには何かキーを押してください . . .")
            Start.SubConsoleForm.Invoke(New Action(Sub()
                                                       Start.SubConsoleForm.ClearOutput() ' 出力をクリア
                                                       Start.SubConsoleForm.AppendColoredLine("進行", Color.Red)
                                                       Start.SubConsoleForm.AppendColoredLine("  o リポジトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modsディレクトリの選択", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  o modパックダウンロード", Color.Green)
                                                       Start.SubConsoleForm.AppendColoredLine("  x modパックの更新", Color.Red)
                                                   End Sub))
            Select Case Console.ReadKey().KeyChar
                Case "y", "Y"
                    IO.Directory.Delete(temp + "\MSMU_CUI", True)
                    End
                Case Else
                    IO.Directory.Delete(temp + "\MSMU_CUI", True)
                    End
            End Select
        End Try
    End Sub
End Class
