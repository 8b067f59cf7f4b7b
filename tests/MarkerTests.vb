''' <summary>
''' Tests that the UDP listeners and relay turn six-byte marker packets into events or broadcast
''' window messages. Send delivers one datagram to a loopback port, and Marker builds a packet whose
''' sixth byte is the marker. Hear collects each event into a queue, and Take waits up to five
''' seconds for the next entry. Each test then compares the entries in order against the markers it
''' sent.
''' </summary>
Public Class MarkerTests

    Private Const MessageName As String = "6F17025F-CDD2-4eac-8C45-C7B1564BD120"

    Private Shared Sub Send(port As Integer, ParamArray packet As Byte())
        Using client As New UdpClient()
            client.Send(packet, packet.Length, "127.0.0.1", port)
        End Using
    End Sub

    Private Shared Function Marker(value As Byte) As Byte()
        Return {0, 0, 0, 0, 0, value}
    End Function

    Private Shared Function Take(heard As BlockingCollection(Of String)) As String
        Dim e As String = Nothing
        ' On timeout e stays Nothing, so a missing event fails the assertion instead of hanging
        ' the test.
        heard.TryTake(e, 5000)
        Return e
    End Function

    Private Shared Function Hear(listener As UDPListener3) As BlockingCollection(Of String)
        Dim heard As New BlockingCollection(Of String)
        AddHandler listener.OnStartTrainUDP, Sub(l) heard.Add("start " & l)
        AddHandler listener.OnEndTrainUDP, Sub(l) heard.Add("end " & l)
        AddHandler listener.OnDiagnosticMsg, Sub(m) heard.Add(m)
        Return heard
    End Function

    Private Shared Function Hear(reader As WMReader) As BlockingCollection(Of String)
        Dim heard As New BlockingCollection(Of String)
        AddHandler reader.OnStartTrain, Sub(l) heard.Add("start " & l)
        AddHandler reader.OnWheel, Sub(l) heard.Add("wheel " & l)
        AddHandler reader.OnEndTrain, Sub(l) heard.Add("end " & l)
        Return heard
    End Function

    <Fact>
    Public Sub UDPListener3RaisesAnEventForEachMarker()
        Dim listener As New UDPListener3(6101)
        Try
            Dim heard = Hear(listener)
            ' This five-byte packet is one byte short of a marker, and the test expects it to
            ' raise nothing: only the three marker events are heard.
            Send(6101, 0, 0, 0, 0, 1)
            For Each m As Byte In {1, 2, 3}
                Send(6101, Marker(m))
            Next
            Assert.Equal({"start 1", "end 2", "Heart Beat"}, {Take(heard), Take(heard), Take(heard)})
            ' A zero count proves that no extra event arrived.
            Assert.Equal(0, heard.Count)
        Finally
            listener.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub TwoUDPListener3sEachHearTheirOwnPort()
        Dim a As New UDPListener3(6201), b As New UDPListener3(6202)
        Try
            Dim heardA = Hear(a), heardB = Hear(b)
            For i As Integer = 1 To 2
                Send(6201, Marker(1))
                Assert.Equal("start 1", Take(heardA))
                Send(6202, Marker(2))
                Assert.Equal("end 2", Take(heardB))
            Next
            ' Disposing a mid-test shows that b still hears its own port afterwards.
            a.Dispose()
            Send(6202, Marker(2))
            Assert.Equal("end 2", Take(heardB))
            Assert.Equal(0, heardB.Count)
        Finally
            a.Dispose()
            b.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub UDPportPostsEachMarkerAsTheRegisteredBroadcastMessage()
        Dim id As Integer = UDPport.RegisterWindowMessage(MessageName)
        Dim relay As New UDPport(6102)
        Try
            Dim reader As New WMReader()
            Dim heard = Hear(reader)
            Send(6102, 0, 0, 0, 0, 1)
            ' Marker 4 is expected to post nothing, since the first message taken is the one for
            ' marker 1.
            Send(6102, Marker(4))
            ' Each triple is (marker, wParam, lParam). For example, marker 1 should post wParam
            ' 12288 = &H3000, type 3 in bit 12 and up, with lParam 3.
            For Each post As Integer() In {New Integer() {1, 12288, 3}, New Integer() {2, 4096, 1}, New Integer() {3, 8192, 2}}
                Send(6102, Marker(CByte(post(0))))
                Dim m As MSG
                ' GetMessage blocks until a message arrives, so it runs on a task with a
                ' five-second limit.
                Assert.True(Task.Run(Sub() GetMessage(m, IntPtr.Zero, 0, 0)).Wait(5000))
                ' &HFFFF is the Win32 broadcast window handle.
                Assert.Equal({&HFFFF, id, post(1), post(2)}, {m.hwnd.ToInt32(), m.message, m.wParam.ToInt32(), m.lParam.ToInt32()})
                reader.ProcessWM(Message.Create(m.hwnd, m.message, m.wParam, m.lParam))
            Next
            Assert.Equal({"start 3", "end 1", "wheel 2"}, heard.ToArray())
            Using holder As New UdpClient() With {.ExclusiveAddressUse = True}
                holder.Client.Bind(New IPEndPoint(IPAddress.Any, 6103))
                ' An exclusive bind already holding the port must make the constructor throw.
                Assert.Throws(Of SocketException)(Function() New UDPport(6103))
            End Using
        Finally
            relay.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub WMReaderRaisesTheEventThatTheTypeBitsName()
        Dim id As Integer = UDPport.RegisterWindowMessage(MessageName)
        Dim reader As New WMReader()
        Dim heard = Hear(reader)
        ' A message id other than the registered one is ignored.
        reader.ProcessWM(Message.Create(IntPtr.Zero, id + 1, New IntPtr(&H3000), New IntPtr(7)))
        ' Type 4 names no event, so it raises nothing.
        reader.ProcessWM(Message.Create(IntPtr.Zero, id, New IntPtr(&H4000), New IntPtr(7)))
        For Each type As Integer In {3, 2, 1}
            ' The low bits &H5A show that only the bits from 12 up select the event; lParam
            ' becomes the event argument.
            reader.ProcessWM(Message.Create(IntPtr.Zero, id, New IntPtr(type << 12 Or &H5A), New IntPtr(7)))
        Next
        Assert.Equal({"start 7", "wheel 7", "end 7"}, heard.ToArray())
    End Sub

End Class
