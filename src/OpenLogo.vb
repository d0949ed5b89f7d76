''' <summary>
''' Opening step: clears the console so that rows 0 to 24 stay free for the splash logo, then hands
''' on to Base from row 25, as Base does after each Clear.
''' </summary>
Public Class OpenLogo
    Public Shared Sub CallBat0()
        Console.Clear()
        Console.SetCursorPosition(0, 25)
        Base.CallBat1()
    End Sub
End Class
