Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' CServer and CClient driven through CDataNetworkThread, as frmMain drives them, on 127.0.0.1.
''' </summary>
Public Class NetworkTests
    Implements IDisposable

    ''' <summary>A network thread and what its events reported (raised on the worker threads).</summary>
    Private Class Station
        ''' <summary>
        ''' The worker thread under test. The three lists below are filled by its events, which fire
        ''' on worker threads, so every read and write takes a lock on the list itself.
        ''' </summary>
        Public ReadOnly Thread As New CDataNetworkThread
        Public ReadOnly Received As New List(Of CNetworkData)
        Public ReadOnly Logs As New List(Of String)
        Public ReadOnly Errors As New List(Of String)
        Public Sub New()
            ' Each handler adds through Add, which locks the list, because events arrive on worker
            ' threads while the test thread reads the lists.
            AddHandler Thread.DataReceived, Sub(s, e) Add(Received, e.NetworkData)
            AddHandler Thread.NetworkLog, Sub(s, e) Add(Logs, e.Message)
            AddHandler Thread.ClientError, Sub(s, e) Add(Errors, e.Message)
        End Sub
        Private Shared Sub Add(Of T)(ByVal list As List(Of T), ByVal item As T)
            SyncLock list
                list.Add(item)
            End SyncLock
        End Sub
        ''' <summary>The names under which data arrived.</summary>
        Public Function From(ByVal data As String) As List(Of String)
            ' ToList builds a copy inside the lock, so the caller can count or index it while more
            ' data keeps arriving. For example, after both clients poll, server.From(poll) holds
            ' a's and b's names.
            SyncLock Received
                Return Received.Where(Function(d) d.Data = data).Select(Function(d) d.ClientName).ToList()
            End SyncLock
        End Function
        Public Function Logged(ByVal text As String) As Boolean
            SyncLock Logs
                ' This is a substring match, so a log line only has to contain the text, such as a
                ' name followed by the connected message.
                Return Logs.Exists(Function(m) m.Contains(text))
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' Each test instance gets a port that the OS reported as free. Server and clients in that test
    ''' all use it.
    ''' </summary>
    Private ReadOnly mPort As Integer = FreePort()
    Private ReadOnly mStations As New List(Of Station)

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 lets the OS choose an unused port. The listener is stopped right after
        ' its port is read, which leaves the port for the server station.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Function Start(ByVal asServer As Boolean) As Station
        Dim station As New Station
        ' The station is registered before it starts, so Dispose stops it even if the listen
        ' assertion below fails.
        mStations.Add(station)
        If (asServer) Then
            station.Thread.ConnectServer("127.0.0.1", mPort)
        Else
            station.Thread.ConnectClient("127.0.0.1", mPort)
        End If
        station.Thread.Start()
        ' Only a server waits until it is bound. A client is left to connect or fail on its own
        ' passes, so a client can start before any server, as the queued-text test needs.
        If (asServer) Then Assert.True(WaitFor(Function() station.Thread.Server.IsBound), "listen")
        Return station
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' All threads are told to stop first and are then awaited together, so they shut down in
        ' parallel.
        mStations.ForEach(Sub(s) s.Thread.Stop())
        WaitFor(Function() mStations.TrueForAll(Function(s) Not s.Thread.IsRunning))
    End Sub

    <Fact>
    Public Sub Text_ReachesServerAndOtherClients_NotItsSender()
        Dim server As Station = Start(True)
        Dim a As Station = Start(False)
        Dim b As Station = Start(False)
        ' Each client polls once it is up; the server relays the poll to the other client.
        Dim poll As String = CNetworkData.SENDDATA_POLLING
        ' Distinct is used because a client may poll more than once. Two distinct names mean both
        ' a and b reached the server.
        Assert.True(WaitFor(Function() server.From(poll).Distinct().Count() = 2), "polls at server")
        Assert.True(WaitFor(Function() a.From(poll).Contains(b.Thread.ClientName) AndAlso
                                       b.From(poll).Contains(a.Thread.ClientName)), "polls relayed")

        ' The text contains a comma, and the assertions require it to arrive exactly as sent, once
        ' each, at the server and at b.
        a.Thread.EnqueueSendData("from a, with comma")
        Assert.True(WaitFor(Function() server.From("from a, with comma").Count = 1 AndAlso
                                       b.From("from a, with comma").Count = 1), "a's text")
        ' The copy relayed to b carries the sender's name, not the server's.
        Assert.Equal(a.Thread.ClientName, b.From("from a, with comma")(0))

        server.Thread.EnqueueSendData("from server")
        Assert.True(WaitFor(Function() a.From("from server").Count = 1 AndAlso
                                       b.From("from server").Count = 1), "server's text")
        ' The server sent a's text back to a before its own, so a has dropped the echo by now.
        Assert.Empty(a.From("from a, with comma"))
        Assert.Equal(server.Thread.ClientName, a.From("from server")(0))
    End Sub

    <Fact>
    Public Sub Text_QueuedWhileNotConnected_IsSentOnceConnected()
        Dim client As Station = Start(False)
        client.Thread.EnqueueSendData("queued")
        ' A pass with no server up has run after the text was queued.
        Assert.True(WaitFor(Function() client.Errors.Count > 0), "ClientError")
        Dim server As Station = Start(True)
        ' The timeout is longer here because the client only finds the new server on a later pass.
        Assert.True(WaitFor(Function() server.From("queued").Count = 1, 20000), "queued text")
    End Sub

    <Fact>
    Public Sub Start_RightAfterStop_KeepsTheThreadRunning()
        Dim server As Station = Start(True)
        server.Thread.Stop()
        ' Start follows Stop with no wait in between. The 500 ms sleep gives the thread time to
        ' exit if Stop had still won.
        server.Thread.Start()
        Threading.Thread.Sleep(500)
        Assert.True(server.Thread.IsRunning)
        Assert.True(server.Thread.Server.IsBound)
    End Sub

    <Fact>
    Public Sub Client_WithNoServer_RaisesAndCountsClientError()
        Dim client As Station = Start(False)
        Assert.True(WaitFor(Function() client.Errors.Count > 0), "ClientError")
        Assert.True(client.Thread.ClientErrorFlag)
        ' The count is at least 1, not exactly 1, since passes may repeat before this check.
        Assert.True(client.Thread.ClientErrorCount >= 1)
        Assert.False(client.Thread.Client.IsConnected)
    End Sub

    <Fact>
    Public Sub Client_GoingAway_GivesDisconnectedClientOnServer()
        Dim server As Station = Start(True)
        Dim client As Station = Start(False)
        ' This matches the server's Japanese log line for an accepted connection ("has
        ' connected").
        Assert.True(WaitFor(Function() server.Logged("が接続しました")), "accepted")
        client.Thread.Stop()
        ' Stopping the client closes its end. The server must notice this and log a disconnection
        ' ("has disconnected").
        Assert.True(WaitFor(Function() server.Logged("が切断しました")), "disconnected")
    End Sub

End Class
