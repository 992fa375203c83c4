Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' Each test gets a new linker on a free loopback port that greets clients with "hello"; link 0 is
''' its listener and each accepted client becomes the next link.
''' </summary>
Public Class LinkTests
    Private ReadOnly m_Linker As clsLinker
    Private ReadOnly m_Port As Integer

    Public Sub New()
        RegisterAggregations()
        m_Port = FreePort()
        ' A fresh port for every instance keeps one test's sockets from meeting the next test's
        ' listener.
        m_Linker = New clsLinker(IPAddress.Loopback, m_Port, "hello")
    End Sub

    ''' <summary>
    ''' Connects a client to the listener and returns it with the link that accepted it.
    ''' </summary>
    Private Function Accepted(ByRef link As clsLink) As TcpClient
        Dim client As TcpClient = ConnectedClient(IPAddress.Loopback, m_Port)
        ' Accepting happens on the linker's side after Connect returns, so the test waits until
        ' the accepted link sits at index 1 behind the listener.
        Assert.True(WaitUntil(Function() m_Linker.GetLinkCount = 2))
        m_Linker.GetLink(1, link)
        Return client
    End Function

    Private Shared Function Received(ByVal link As clsLink, ByVal iCount As Integer) As String()
        Assert.True(WaitUntil(Function() link.MessagesIn.Count >= iCount), "messages in: " & link.MessagesIn.Count)
        ' ToArray reads a snapshot without dequeuing, and each queued object is cast to a string.
        Return link.MessagesIn.ToArray.Select(Function(o) CStr(o)).ToArray
    End Function

    <Fact>
    Public Sub ClientIsGreetedAndMessagesCrossFramedAndEscaped()
        Dim link As clsLink
        Using client As TcpClient = Accepted(link)
            ' Chr(181) ends every message, the greeting included.
            Assert.Equal("hello" & Chr(181), ReadUntil(client, Chr(181)))
            ' Inside a message Chr(180) followed by "Q" stands for Chr(181) and Chr(180) followed
            ' by "P" for Chr(180), so this sends "one" and "t", Chr(181), "o", Chr(180).
            Send(client, Bytes("one" & Chr(181) & "t" & Chr(180) & "Qo" & Chr(180) & "P" & Chr(181)))
            ' The pauses split "three" over separate reads, so the link has to hold the unfinished
            ' text until its terminator comes.
            Thread.Sleep(1500)
            Send(client, Bytes("thr"))
            Thread.Sleep(1500)
            Send(client, Bytes("ee" & Chr(181)))
            Assert.Equal({"one", "t" & Chr(181) & "o" & Chr(180), "three"}, Received(link, 3))
            link.MessagesOut.Enqueue("x" & Chr(180) & Chr(181) & "y")
            ' Outgoing text is escaped the same way and closed with Chr(181).
            Assert.Equal("x" & Chr(180) & "P" & Chr(180) & "Qy" & Chr(181), ReadUntil(client, Chr(181)))
        End Using
        m_Linker.linkClear()
    End Sub

    <Fact>
    Public Sub ByteBetween128And159DoesNotStopReading()
        Dim link As clsLink
        Using client As TcpClient = Accepted(link)
            ' A byte from 128 to 159 inside a message must not end reading, so "after" still
            ' arrives as the second message.
            Send(client, 65, 150, 181)
            Send(client, Bytes("after" & Chr(181)))
            Assert.Equal("after", Received(link, 2)(1))
        End Using
        m_Linker.linkClear()
    End Sub

    <Fact>
    Public Sub MessagesLongerThan32767BytesCrossWhole()
        Dim link As clsLink
        Using client As TcpClient = Accepted(link)
            ' The greeting is read off first, so the later read sees only the outgoing message.
            ReadUntil(client, Chr(181))
            Send(client, Bytes(New String("a"c, 40000) & Chr(181)))
            Assert.Equal(40000, Received(link, 1)(0).Length)
            link.MessagesOut.Enqueue(New String("b"c, 40000))
            ' The 40000 characters come back with one terminator, 40001 in all.
            Assert.Equal(40001, ReadUntil(client, Chr(181)).Length)
        End Using
        m_Linker.linkClear()
    End Sub

    <Fact>
    Public Sub ListenerTakesANewMaxPendingAndShutsDownBetweenClients()
        Dim listener As clsLink
        m_Linker.GetLink(0, listener)
        Assert.True(WaitUntil(Function() listener.State = ctlState.Running))
        ' MaxPending is changed while the listener runs, and it must still accept the next client.
        listener.MaxPending = 5
        Dim link As clsLink
        Using client As TcpClient = Accepted(link)
            Assert.Equal("hello" & Chr(181), ReadUntil(client, Chr(181)))
        End Using
        listener.Shutdown()
        ' Shutdown with no client connected carries the listener through to Offline.
        Assert.True(WaitUntil(Function() listener.State = ctlState.Offline), listener.State.ToString)
        m_Linker.linkClear()
    End Sub

    <Fact>
    Public Sub OutgoingLinkDialsTheHostnameGiven()
        Dim outgoing As clsLink
        ' linkAdd returns the new link's index; it dials the linker's own port, so the listener
        ' accepts it as link 2, and "over" is queued before the connection is made.
        m_Linker.GetLink(m_Linker.linkAdd("localhost", m_Port), outgoing)
        outgoing.MessagesOut.Enqueue("over")
        Assert.True(WaitUntil(Function() m_Linker.GetLinkCount = 3))
        Dim accepted As clsLink
        m_Linker.GetLink(2, accepted)
        Assert.Equal("over", Received(accepted, 1)(0))
        m_Linker.linkClear()
    End Sub

    <Fact>
    Public Sub RemovedLinksLeaveTheList()
        Dim link As clsLink
        Using client As TcpClient = Accepted(link)
            m_Linker.linkRemove(1)
            Assert.Equal(1, m_Linker.GetLinkCount)
            ' Removing link 1 closes its socket, so the client's read returns 0 bytes.
            Assert.Equal(0, client.GetStream.Read(New Byte(9) {}, 0, 10))
            ' linkClear runs on its own thread with a ten-second join, so a hang fails the test
            ' instead of stalling the suite.
            Dim tClear As New Thread(AddressOf m_Linker.linkClear)
            tClear.Start()
            Assert.True(tClear.Join(10000), "linkClear did not end")
            ' linkClear removes the listener too, leaving no links.
            Assert.Equal(0, m_Linker.GetLinkCount)
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownTakesTheLinkOffline()
        Dim link As clsLink
        Using client As TcpClient = Accepted(link)
            ReadUntil(client, Chr(181))
            link.Shutdown()
            Assert.True(WaitUntil(Function() link.State = ctlState.Offline), link.State.ToString)
            ' With the timeout, a socket left open fails the read rather than blocking it.
            client.ReceiveTimeout = 10000
            Assert.Equal(0, client.GetStream.Read(New Byte(9) {}, 0, 10))
        End Using
        m_Linker.linkClear()
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub IntervalFollowsTheActionsPerCycle(ByVal bBusy As Boolean)
        Dim link As clsLink
        Using client As TcpClient = Accepted(link)
            ' Every link starts with an interval of 500 ms.
            Assert.Equal(500, link.Interval)
            Assert.True(WaitUntil(Function()
                                      ' In the busy case a message is sent on each poll, which
                                      ' must drive the timer interval below 500; with no traffic
                                      ' it must rise above 500.
                                      If bBusy Then Send(client, Bytes("busy" & Chr(181)))
                                      Return If(bBusy, link.tmr.Interval < 500, link.tmr.Interval > 500)
                                  End Function), link.Interval.ToString)
            ' InRange takes the lower bound first, so IntervalHigh is the shorter interval and
            ' IntervalLow the longer.
            Assert.InRange(link.Interval, link.IntervalHigh, link.IntervalLow)
        End Using
        m_Linker.linkClear()
    End Sub
End Class
