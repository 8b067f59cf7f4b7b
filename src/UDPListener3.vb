' Listens for UDP datagrams on one port on a background thread and turns the sixth byte of each
' into an event: 1 is start of train, 2 is end of train and 3 is a heartbeat diagnostic. Listening
' begins in the constructor; Dispose or TerminateThread close the client to stop it.
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading


Public Class UDPListener3
    Implements IDisposable
    ''' <summary>
    ''' Each listener keeps its own client, bound to its own port.
    ''' </summary>
    Private m_Client As UdpClient
    Private t As Thread
    Private UDPport As Integer

    Public Sub New(port As Integer)
        Me.UDPport = port
        ' Binding throws here if the port is already taken, before any thread starts.
        m_Client = New UdpClient(Me.UDPport)
        t = New Thread(AddressOf Me.Listener)
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Client.Close()
        If t IsNot Nothing Then
            Try
                t.Abort()
            Catch ex As Exception

            End Try
            t = Nothing

        End If
    End Sub

    Private Sub Listener()

        Try
            Dim receivePoint As New IPEndPoint(IPAddress.Any, Me.UDPport)
            While 1 = 1
                ' Handlers run on this listener thread, not on the thread that created the object;
                ' other values of byte 5 are ignored.
                Dim data() As Byte = m_Client.Receive(receivePoint)
                If data Is Nothing OrElse data.Length < 6 Then Continue While

                Select Case data(5)
                    Case 1
                        RaiseEvent OnStartTrainUDP(1)

                    Case 2
                        RaiseEvent OnEndTrainUDP(2)
                    Case 3
                        RaiseEvent OnDiagnosticMsg("Heart Beat")
                End Select

            End While
        Catch ex As Exception
            ' Closing the client makes the blocking Receive throw, so a normal shutdown can also
            ' be reported here.
            RaiseEvent OnDiagnosticMsg(ex.ToString())
        End Try
    End Sub

    Public Sub TerminateThread()
        m_Client.Close()
        t.Abort()
    End Sub

    Public Event OnStartTrainUDP(ByVal lParam As Integer)
    Public Event OnEndTrainUDP(ByVal lParam As Integer)
    Public Event OnDiagnosticMsg(ByVal msg As String)
End Class
