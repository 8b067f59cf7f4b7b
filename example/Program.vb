' Decodes each tag read typed on standard input, and prints the train markers heard on UDP port
' 6001 (UDPListener3) and relayed from UDP port 6000 as a window message (UDPport to WMReader).
Module Program

    Private Const WM_QUIT As Integer = &H12

    Private WithEvents Listener As UDPListener3
    Private WithEvents Reader As New WMReader()

    Sub Main()
        Listener = New UDPListener3(6001)
        Dim relay As New UDPport(6000)
        Dim messageLoop As New Thread(AddressOf RunMessageLoop) With {.IsBackground = True}
        messageLoop.Start()

        Dim tags As New TagTranslate()
        Dim read As String = Console.ReadLine()
        Do While read IsNot Nothing
            Dim record As String = tags.Tag_Xlate(read, 0, 0)
            Console.WriteLine(If(record = "", "rejected read: " & read, record))
            read = Console.ReadLine()
        Loop

        relay.Dispose()
        Listener.Dispose()
        UDPport.PostMessage(0, WM_QUIT, 0, 0)
        messageLoop.Join()
    End Sub

    ' The loop that a window's thread runs until WM_QUIT: each posted message goes to the WMReader,
    ' as the window's WndProc would hand it on.
    Private Sub RunMessageLoop()
        Dim m As MSG
        Do While GetMessage(m, IntPtr.Zero, 0, 0)
            Reader.ProcessWM(Message.Create(m.hwnd, m.message, m.wParam, m.lParam))
        Loop
    End Sub

    Private Sub Listener_OnStartTrainUDP(lParam As Integer) Handles Listener.OnStartTrainUDP
        Console.WriteLine("UDPListener3: start of train " & lParam)
    End Sub

    Private Sub Listener_OnEndTrainUDP(lParam As Integer) Handles Listener.OnEndTrainUDP
        Console.WriteLine("UDPListener3: end of train " & lParam)
    End Sub

    Private Sub Listener_OnDiagnosticMsg(msg As String) Handles Listener.OnDiagnosticMsg
        Console.WriteLine("UDPListener3: " & msg)
    End Sub

    Private Sub Reader_OnStartTrain(lParam As Integer) Handles Reader.OnStartTrain
        Console.WriteLine("WMReader: start of train " & lParam)
    End Sub

    Private Sub Reader_OnWheel(lParam As Integer) Handles Reader.OnWheel
        Console.WriteLine("WMReader: wheel " & lParam)
    End Sub

    Private Sub Reader_OnEndTrain(lParam As Integer) Handles Reader.OnEndTrain
        Console.WriteLine("WMReader: end of train " & lParam)
    End Sub

End Module
