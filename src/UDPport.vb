' Listens for UDP datagrams on one port on a background thread and, in place of events, posts a
' window message registered under a fixed string, choosing wParam and lParam by the sixth byte (1,
' 2 or 3). Any exception ends the listener without notice.
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class UDPport

    Public Declare Auto Function RegisterWindowMessage Lib "user32.dll" (ByVal lpString As String) As Integer
    Declare Auto Function PostMessage Lib "user32.dll" ( _
        ByVal hwnd As Integer, ByVal wMsg As Integer, _
        ByVal wParam As Integer, ByVal lParam As Integer) As Long


    Private ListenerThread As Thread
    Private m_Client As UdpClient
    Private port As Integer = 6000

    Public Sub New(p As Integer)
        port = p
        m_Client = New UdpClient(port)
        ListenerThread = New Thread(AddressOf Me.DoListen)
        ListenerThread.Start()
    End Sub

    Public Sub Dispose()
        If ListenerThread IsNot Nothing Then
            Try
                m_Client.Close()
                ListenerThread.Abort()
            Catch ex As Exception

            End Try
            ListenerThread = Nothing
        End If
    End Sub

    Private Sub DoListen()
        Dim WM_COMMDEVICE As Integer
        Dim lHdl As Integer
        Dim lSrc As String

        lSrc = "6F17025F-CDD2-4eac-8C45-C7B1564BD120"
        'Register the message with Windows
        WM_COMMDEVICE = RegisterWindowMessage(lSrc)
        ' &HFFFF is the broadcast handle, so the message goes to every top-level window.
        lHdl = &HFFFF
        Try


            Dim lsender As New IPEndPoint(IPAddress.Any, port)
            ' Dispose closes the client before clearing ListenerThread, so the blocking Receive
            ' usually ends by throwing into the empty Catch before this test runs again.
            While ListenerThread IsNot Nothing
                Dim data() As Byte = m_Client.Receive(lsender)
                If data Is Nothing OrElse data.Length < 6 Then Continue While

                Select Case data(5)
                    Case 1
                        PostMessage(lHdl, WM_COMMDEVICE, 12288, WID_MESSAGE.WID_START_OF_TRAIN_MSG)
                    Case 2
                        PostMessage(lHdl, WM_COMMDEVICE, 4096, WID_MESSAGE.WID_END_OF_TRAIN_MSG)
                    Case 3
                        PostMessage(lHdl, WM_COMMDEVICE, 8192, WID_MESSAGE.WID_WHEEL_MSG)
                End Select

            End While
        Catch ex As Exception
        End Try
    End Sub

End Class
