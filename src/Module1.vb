Module Module1

    ' The call fills Left, Top, Right and Bottom into X, Y, Width and Height; each caller turns them
    ' into a true Rectangle with Rectangle.FromLTRB.
    Private Declare Function GetWindowRect Lib "user32.dll" (hwnd As IntPtr, ByRef lpRect As Rectangle) As Boolean
    Private Declare Function GetConsoleWindow Lib "kernel32.dll" () As IntPtr

    Private _hwnd As IntPtr, _rect As Rectangle


    ''' <summary>
    ''' Blocks on a key press because the watch task runs on a pool thread, and pool threads do not
    ''' keep the process alive once Main returns.
    ''' </summary>
    Sub Main()
        ' 콘솔 윈도우 핸들 구하기
        _hwnd = GetConsoleWindow()
        ' 현재 콘솔 창 좌표 구하기
        GetWindowRect(_hwnd, _rect)
        _rect = Rectangle.FromLTRB(_rect.X, _rect.Y, _rect.Width, _rect.Height)
        ' 작업 생성하여 창 위치 감시
        Dim watchTask As New Task(AddressOf WatchWindowPosition)
        ' 감시 시작
        watchTask.Start()
        Console.ReadKey()
    End Sub

    Sub WatchWindowPosition()
        Dim __rect As Rectangle

        While True
            ' 콘솔 창 좌표 구하기
            GetWindowRect(_hwnd, __rect)
            __rect = Rectangle.FromLTRB(__rect.X, __rect.Y, __rect.Width, __rect.Height)

            ' 좌표가 다르다면 창 좌표 갱신
            If Not __rect.Equals(_rect) Then
                _rect = __rect
            End If

            ' Prints on every pass, whether or not the rectangle changed.
            Console.WriteLine(__rect)
            ' 일정 주기마다 좌표 확인
            Threading.Thread.Sleep(500)
        End While
    End Sub
End Module
