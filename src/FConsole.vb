' Shows a borderless, color-keyed text window that follows the process's console window. Other
' threads write lines through WriteLine and AppendColoredLine, which pass the work to the form's
' thread when needed. Once the form is shown, a timer keeps calling UpdatePosition. That method
' reads the console rectangle, resizes and moves the form over the console's right side, and
' restacks it just above the console without activating it.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Public Class FConsole
    Inherits Form
    Private outputBox As RichTextBox
    Private followTimer As Timer  ' ← 주기적 추적 타이머

    Public Sub New()
        ' Form set-up
        Me.FormBorderStyle = FormBorderStyle.None
        Me.BackColor = Color.Black
        ' Black is both the back color and the transparency key, so black areas, including the
        ' text box background, are see-through and only the text shows.
        Me.TransparencyKey = Color.Black
        Me.ForeColor = System.Drawing.Color.White
        Me.StartPosition = FormStartPosition.Manual
        Me.Size = New Size(300, 300)

        ' 출력용 RichTextBox 설정
        outputBox = New RichTextBox With {
            .Multiline = True,
            .ReadOnly = True,
            .Dock = DockStyle.Fill,
            .BackColor = Color.Black,
            .ForeColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .Font = New Font("MS Gothic", 10),
            .ScrollBars = RichTextBoxScrollBars.Vertical,
            .TabStop = False
        }

        Me.TopMost = False
        Me.Controls.Add(outputBox)

        ' 주기적 위치 보정 타이머
        followTimer = New Timer() With {
            .Interval = 1
        }
        ' The timer is wired here but started only in OnShown, so repositioning begins once the
        ' form is displayed.
        AddHandler followTimer.Tick, AddressOf UpdatePosition
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        UpdatePosition(Nothing, Nothing)  ' 초기 위치 보정
        followTimer.Start()  ' 주기적 위치보정 시작
    End Sub

    ' Win32 API
    <DllImport("kernel32.dll")>
    Private Shared Function GetConsoleWindow() As IntPtr
    End Function

    Private Structure RECT
        ''' <summary>
        ''' Field order must match the Win32 RECT layout of Left, Top, Right, Bottom, because
        ''' GetWindowRect fills it by position.
        ''' </summary>
        Public Left, Top, Right, Bottom As Integer
    End Structure

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowRect(hwnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindow(hWnd As IntPtr, uCmd As UInteger) As IntPtr
    End Function

    Private Const GW_HWNDPREV As UInteger = 3

    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(
        hWnd As IntPtr,
        hWndInsertAfter As IntPtr,
        X As Integer,
        Y As Integer,
        cx As Integer,
        cy As Integer,
        uFlags As UInteger
    ) As Boolean
    End Function

    Private Const SWP_NOMOVE As UInteger = &H2
    Private Const SWP_NOSIZE As UInteger = &H1
    Private Const SWP_NOACTIVATE As UInteger = &H10

    ''' <summary>
    ''' Walks upward through the z-order with GW_HWNDPREV, skipping hidden windows, and returns the
    ''' first visible window above hWnd, or zero once the top is reached.
    ''' </summary>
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


    Public Sub AppendColoredLine(text As String, color As Color)
        If Me.InvokeRequired Then
            ' Invoke blocks the caller until the form's thread has appended the line.
            Me.Invoke(Sub() AppendColoredLine(text, color))
        Else
            ' Putting the caret at the end with no selection makes SelectionColor apply to the
            ' text appended next.
            outputBox.SelectionStart = outputBox.TextLength
            outputBox.SelectionLength = 0

            outputBox.SelectionColor = color
            outputBox.AppendText(text & vbCrLf)
            outputBox.SelectionColor = outputBox.ForeColor ' 기본 색으로 복귀
        End If
    End Sub

    ' 오른쪽 상단에 배치하고 z-축 조정
    Private Sub UpdatePosition(sender As Object, e As EventArgs)
        Dim cHwnd As IntPtr = GetConsoleWindow()
        If cHwnd <> IntPtr.Zero Then
            Dim cRect As RECT
            If GetWindowRect(cHwnd, cRect) Then
                ' Example: a console rectangle of Left 100, Top 50, Right 1100, Bottom 550 gives a
                ' 600 by 450 form at Left 700, Top 95.
                Dim cWidth As Integer = CInt((cRect.Right - cRect.Left) * 0.6)
                Dim cHeight As Integer = CInt((cRect.Bottom - cRect.Top) * 0.9)
                Me.Size = New Size(cWidth, cHeight)
                Me.Left = cRect.Right - 400
                Me.Top = cRect.Top + 45

                ' 바로 앞 창의 핸들 얻기
                Dim frontHwnd = GetWindowInFrontOf(cHwnd)
                ' Both calls keep size and position through SWP_NOMOVE and SWP_NOSIZE and do not
                ' activate the form, so only the stacking changes and focus stays where it was.
                If frontHwnd = IntPtr.Zero Then
                    ' 콘솔보다 앞에 창이 없으면, 맨 앞(HWND_TOP = 0)에 삽입 → 콘솔 바로 앞
                    SetWindowPos(Me.Handle, IntPtr.Zero, 0, 0, 0, 0,
                             SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
                Else
                    ' 바로 뒤에 삽입 → 콘솔보다 앞이지만, front창보다 뒤
                    SetWindowPos(Me.Handle, frontHwnd, 0, 0, 0, 0,
                             SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
                End If
            End If
        End If
    End Sub

    Public Sub ClearOutput()
        outputBox.Clear()
    End Sub

    Public Sub WriteLine(text As String)
        If Me.InvokeRequired Then
            Me.Invoke(Sub() outputBox.AppendText(text & vbCrLf))
        Else
            outputBox.AppendText(text & vbCrLf)
        End If
    End Sub

    ' 폼 닫힐 때 타이머 해제
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stopping before disposal keeps further Ticks from running UpdatePosition on a closed
        ' form.
        followTimer.Stop()
        followTimer.Dispose()
        MyBase.OnFormClosed(e)
    End Sub
End Class
