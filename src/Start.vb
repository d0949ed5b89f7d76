Imports System.Runtime.InteropServices
Imports System.Threading

Public Module Start
    ''' <summary>
    ''' SplashScreen1's labels read Mvar and CName in InitializeComponent, so both must be set
    ''' before a splash is constructed.
    ''' </summary>
    Public Mvar As String
    Public CName As String
    ' Win32 상수
    Private Const WM_SETICON As Integer = &H80
    Private Const ICON_SMALL As Integer = 0
    Private Const ICON_BIG As Integer = 1

    ' Win32 API 선언
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SendMessage(ByVal hWnd As IntPtr,
                                 ByVal Msg As Integer,
                                 ByVal wParam As IntPtr,
                                 ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function GetConsoleWindow() As IntPtr
    End Function

    ' 콘솔 창 핸들에 아이콘 설정
    Private Sub SetConsoleWindowIcon(icon As Icon)
        Dim h As IntPtr = GetConsoleWindow()
        If h <> IntPtr.Zero Then
            SendMessage(h, WM_SETICON, New IntPtr(ICON_SMALL), icon.Handle)
            SendMessage(h, WM_SETICON, New IntPtr(ICON_BIG), icon.Handle)
        End If
    End Sub

    Public SubConsoleForm As FConsole = Nothing
    ' Held for the life of the program: the console window uses the icon's handle, which a collected
    ' Icon would destroy.
    Private ConsoleIcon As Icon

    Public Sub Main()
        'Splash
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Mvar = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString

        CName = "j.d.o.e"

        ' 콘솔 창 타이틀 설정 및 아이콘 설정
        Console.Title = "MSMU_RS   " & Mvar
        ConsoleIcon = My.Resources.MSMU_Icon
        SetConsoleWindowIcon(ConsoleIcon)
        Console.CursorVisible = False

        Thread.Sleep(300)  ' 콘솔이 먼저 뜨도록 약간 딜레이

        ' 스플래시 스레드 시작
        Dim splashThread As New Thread(
            Sub()
                Application.Run(New SplashScreen1())
            End Sub)
        ' Windows Forms requires STA. Each form gets its own thread and message loop.
        splashThread.SetApartmentState(ApartmentState.STA)
        splashThread.Start()

        Console.CursorVisible = True
        Dim subConsoleThread As New Thread(
            Sub()
                SubConsoleForm = New FConsole()
                SubConsoleForm.TopMost = True
                Application.Run(SubConsoleForm)
            End Sub)
        subConsoleThread.SetApartmentState(ApartmentState.STA)
        subConsoleThread.Start()

        ' SubConsoleForm 핸들이 만들어질 때까지 대기
        While SubConsoleForm Is Nothing OrElse Not SubConsoleForm.IsHandleCreated
            Thread.Sleep(10)
        End While

        ' Reached only after FConsole has a handle, so its Invoke-based writers can be used from
        ' here on.
        OpenLogo.CallBat0()
    End Sub

End Module
