Imports System.Runtime.InteropServices

''' <summary>
''' Splash drawn over the console's top-left corner. Each tick keeps it one step above the console
''' in z-order without taking focus.
''' </summary>
Public NotInheritable Class SplashScreen1
    Public Sub New()
        ' 이 호출은 디자이너에 필요합니다.
        InitializeComponent()

        ' InitializeComponent() 호출 뒤에 초기화 코드를 추가하세요.
        Me.WindowState = FormWindowState.Normal
        ' 주기적 위치 보정 타이머
        followTimer = New Timer() With {
            .Interval = 1
        }
        ' Ticks run on the splash's own thread, so UpdatePosition sets Left and Top without
        ' Invoke.
        AddHandler followTimer.Tick, AddressOf UpdatePosition
    End Sub

    ' Win32 constants
    Const GW_HWNDPREV As UInteger = 3    ' z-order 에서 윗 윈도우
    Const SWP_NOMOVE As UInteger = &H2
    Const SWP_NOSIZE As UInteger = &H1
    Const SWP_NOACTIVATE As UInteger = &H10

    ' Win32 functions
    <DllImport("kernel32.dll")>
    Private Shared Function GetConsoleWindow() As IntPtr
    End Function

    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowRect(hwnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindow(hWnd As IntPtr, uCmd As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr,
        X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As UInteger) As Boolean
    End Function

    Private followTimer As Timer

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Places the form once before the first tick, so it never appears at its designer
        ' location.
        UpdatePosition(Nothing, Nothing)  ' 초기 위치 보정
        followTimer.Start()  ' 주기적 위치보정 시작
    End Sub

    ' hWnd 바로 앞에 있는 visible 윈도우 찾기
    Private Function GetWindowInFrontOf(hWnd As IntPtr) As IntPtr
        Dim current As IntPtr = hWnd
        Do
            Dim prev = GetWindow(current, GW_HWNDPREV)
            If prev = IntPtr.Zero Then Exit Do
            If IsWindowVisible(prev) Then Return prev
            current = prev
        Loop
        Return IntPtr.Zero
    End Function

    ' 콘솔 윈도우 바로 앞으로 삽입, 포커스도 빼앗지 않으면서 위치 조정
    Private Sub UpdatePosition(sender As Object, e As EventArgs)
        Dim consoleHwnd = GetConsoleWindow()
        If consoleHwnd = IntPtr.Zero Then Exit Sub

        Dim cRect As RECT
        ' The offsets follow the console's outer rectangle. A console at (100, 200) puts the
        ' splash at (72, 117).
        If GetWindowRect(consoleHwnd, cRect) Then
            ' 1) 먼저 이동
            Me.Left = cRect.Left - 28
            Me.Top = cRect.Top - 83

            ' 2) 콘솔 바로 앞에 있는 창 찾기
            Dim frontHwnd = GetWindowInFrontOf(consoleHwnd)
            If frontHwnd = IntPtr.Zero Then
                ' 콘솔보다 앞에 창이 없으면, 맨 앞(HWND_TOP = 0)에 삽입 → 콘솔 바로 앞
                SetWindowPos(Me.Handle, IntPtr.Zero, 0, 0, 0, 0,
                             SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
            Else
                ' 콘솔 앞 창이 있으면, 그 창 바로 뒤(=콘솔 바로 앞)에 삽입
                SetWindowPos(Me.Handle, frontHwnd, 0, 0, 0, 0,
                             SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
            End If
            ' The designer starts the form TopMost. Clearing it after the first placement lets the
            ' SetWindowPos ordering decide the stacking.
            Me.TopMost = False
        End If
    End Sub

    ' 폼 닫힐 때 타이머 해제
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        followTimer.Stop()
        followTimer.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

End Class
