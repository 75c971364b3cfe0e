' Runs a background loop, through Action, that works either as a listening server or as a
' connecting client, with the mode chosen by ConnectServer or ConnectClient. Other threads add
' outgoing messages to mSendDataQueue, and the CServer and CClient event handlers add incoming
' messages to mRecvDataQueue. Each tick of the loop does four things in order: it reconnects with
' a growing back-off, enqueues polling while in client mode, drains the send queue, and then
' drains the receive queue into DataReceived. The server side also re-enqueues every message it
' receives, so it relays each one to all clients. Error counters drive both the closing of a side
' at the end of the tick and the delay before that side tries again.
Imports System.Threading.Thread
Imports System.Diagnostics.Stopwatch

Public Class CDataNetworkThread
    Inherits CThreadBase

#Region "イベント定義"
    ''' <summary>
    ''' ServerError, ClientError, DataSent and DataReceived are raised from inside Action, on the
    ''' loop's own thread. NetworkLog is raised from the handlers attached to CServer and CClient
    ''' events.
    ''' </summary>
    Public Event ServerError(ByVal sender As Object, ByVal e As MessageEventArgs)
    Protected Overridable Sub OnServerError(ByVal e As MessageEventArgs)
        RaiseEvent ServerError(Me, e)
    End Sub
    Public Event ClientError(ByVal sender As Object, ByVal e As MessageEventArgs)
    Protected Overridable Sub OnClientError(ByVal e As MessageEventArgs)
        RaiseEvent ClientError(Me, e)
    End Sub
    Public Event NetworkLog(ByVal sender As Object, ByVal e As MessageEventArgs)
    Protected Overridable Sub OnNetworkLog(ByVal e As MessageEventArgs)
        RaiseEvent NetworkLog(Me, e)
    End Sub
    Public Event DataSent(ByVal sender As Object, ByVal e As NetworkDataEventArgs)
    Protected Overridable Sub OnDataSent(ByVal e As NetworkDataEventArgs)
        RaiseEvent DataSent(Me, e)
    End Sub
    Public Event DataReceived(ByVal sender As Object, ByVal e As NetworkDataEventArgs)
    Protected Overridable Sub OnDataReceived(ByVal e As NetworkDataEventArgs)
        RaiseEvent DataReceived(Me, e)
    End Sub
#End Region

#Region "変数定義"
    ''' <summary>
    ''' Milliseconds between loop ticks. The loop sleeps 50 ms between checks, so a tick can start
    ''' up to about 50 ms late.
    ''' </summary>
    Private mInterval As Integer = 100
    Private mHost As String = "127.0.0.1"
    Private mPort As Integer = 50000
    ''' <summary>
    ''' Mode flags. After ConnectServer or ConnectClient, at most one of these two flags is true.
    ''' When both are false, each tick closes both sides.
    ''' </summary>
    Private mUseServer As Boolean
    Private mUseClient As Boolean
    Private WithEvents mServer As New CServer
    Private WithEvents mClient As New CClient
    ''' <summary>
    ''' Filled by the CServer and CClient ReceivedData handlers and drained only by Action. Enqueue
    ''' and dequeue each take a lock on the queue itself.
    ''' </summary>
    Private mRecvDataQueue As New Queue(Of CNetworkData)
    Private mSendDataQueue As New Queue(Of CNetworkData)
    ''' <summary>
    ''' Set whenever a message is taken from the send queue, and cleared when a message from a
    ''' different name is received. While it is set, incoming messages that carry this side's own
    ''' ClientName are dropped as echoes.
    ''' </summary>
    Private mSendFlag As Boolean = False
    ''' <summary>
    ''' Counts consecutive failures since the last successful Listen. Any value above zero closes
    ''' the server at the end of the tick, and GetWaitSec turns the count into a delay before the
    ''' next attempt.
    ''' </summary>
    Private mServerErrorCount As Integer = 0
    Private mServerErrorMessage As String = ""
    Private mClientErrorCount As Integer = 0
    Private mClientErrorMessage As String = ""
    ''' <summary>
    ''' Milliseconds between polling messages while connected as a client.
    ''' </summary>
    Private mClientPollingInterval As Integer = 5000
    ''' <summary>
    ''' While this flag is set, Action closes both sides instead of connecting. It is cleared only
    ''' once neither side is up, so a new host or port is used from a clean start.
    ''' </summary>
    Private mReConnectFlag As Boolean = False
#End Region

#Region "プロパティ定義"
    Public Property Interval() As Integer
        Get
            Return mInterval
        End Get
        Set(ByVal value As Integer)
            mInterval = value
        End Set
    End Property
    Public ReadOnly Property Host() As String
        Get
            Return mHost
        End Get
    End Property
    Public ReadOnly Property Port() As Integer
        Get
            Return mPort
        End Get
    End Property
    Public ReadOnly Property IsServer() As Boolean
        Get
            Return mUseServer
        End Get
    End Property
    Public ReadOnly Property IsClient() As Boolean
        Get
            Return mUseClient
        End Get
    End Property
    Public ReadOnly Property Server() As CServer
        Get
            Return mServer
        End Get
    End Property
    Public ReadOnly Property Client() As CClient
        Get
            Return mClient
        End Get
    End Property
    ''' <summary>
    ''' The name stamped on outgoing strings and compared against incoming ones. It is the server's
    ''' name while bound, otherwise the client's name while connected, and otherwise empty.
    ''' </summary>
    Public ReadOnly Property ClientName() As String
        Get
            If (mServer.IsBound) Then
                Return mServer.ServerName
            ElseIf (mClient.IsConnected) Then
                Return mClient.ClientName
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property ServerErrorFlag() As Boolean
        Get
            Return (mServerErrorCount > 0)
        End Get
    End Property
    Public ReadOnly Property ServerErrorCount() As Integer
        Get
            Return mServerErrorCount
        End Get
    End Property
    Public ReadOnly Property ServerErrorMessage() As String
        Get
            Return mServerErrorMessage
        End Get
    End Property
    Public ReadOnly Property ClientErrorFlag() As Boolean
        Get
            Return (mClientErrorCount > 0)
        End Get
    End Property
    Public ReadOnly Property ClientErrorCount() As Integer
        Get
            Return mClientErrorCount
        End Get
    End Property
    Public ReadOnly Property ClientErrorMessage() As String
        Get
            Return mClientErrorMessage
        End Get
    End Property
#End Region

#Region "連結制御"
    '-------------------------------------------------
    '  連結処理 
    '-------------------------------------------------
    Public Sub ConnectServer( _
        ByVal host As String, _
        ByVal port As Integer)
        ' A repeated call with the same mode, host and port returns here, so a working server is
        ' not torn down and rebuilt.
        If (mUseServer AndAlso Not mUseClient AndAlso mHost = host AndAlso mPort = port) Then
            Exit Sub
        End If
        mHost = host
        mPort = port
        mUseServer = True
        mUseClient = False
        ' Forces the current connection closed before the new endpoint is tried on a later tick.
        mReConnectFlag = True
    End Sub
    Public Sub ConnectClient( _
        ByVal host As String, _
        ByVal port As Integer)
        ' Same guard as ConnectServer, applied to client mode.
        If (Not mUseServer AndAlso mUseClient AndAlso mHost = host AndAlso mPort = port) Then
            Exit Sub
        End If
        mHost = host
        mPort = port
        mUseServer = False
        mUseClient = True
        mReConnectFlag = True
    End Sub
    Public Sub ReConnect()
        mReConnectFlag = True
    End Sub
    ''' <summary>
    ''' Leaves mReConnectFlag untouched. With both mode flags false, the next tick closes both sides
    ''' through the Else branches.
    ''' </summary>
    Public Sub Disconnect()
        mUseServer = False
        mUseClient = False
    End Sub

#End Region

#Region "送信処理"
    '-------------------------------------------------
    '  送信処理 
    '-------------------------------------------------
    Public Sub EnqueueSendData(ByVal data As String)
        ' Uses ClientName as it is at enqueue time, so text queued before any connection is up
        ' carries an empty name.
        Me.EnqueueSendData(New CNetworkData(Me.ClientName, data))
    End Sub
    Public Sub EnqueueSendData(ByVal networkData As CNetworkData)
        SyncLock mSendDataQueue
            mSendDataQueue.Enqueue(networkData)
        End SyncLock
    End Sub
    Public Sub EnqueueSendPolling()
        ' The polling constant goes through the String overload and gets the current name in front
        ' of it. With the name "A", the wire text becomes "A,Polling,,".
        Me.EnqueueSendData(CNetworkData.SENDDATA_POLLING)
    End Sub
#End Region

#Region "受信処理"
    '-------------------------------------------------
    '  受信処理 
    '-------------------------------------------------
    Public Sub EnqueueRecvData(ByVal networkData As CNetworkData)
        SyncLock mRecvDataQueue
            mRecvDataQueue.Enqueue(networkData)
        End SyncLock
    End Sub
#End Region

#Region "メインスレッド"
    '-------------------------------------------------
    '  メインスレッド 
    '-------------------------------------------------
    Protected Overrides Sub Action()
        ' Each tick runs only once this stopwatch reaches mInterval. Reset stops it at the start
        ' of the tick and Start restarts it at the end, so the interval is measured from the end
        ' of one tick's work.
        Dim sendStopwatch As New Diagnostics.Stopwatch
        sendStopwatch.Start()
        Do Until StopFlag
            If (sendStopwatch.ElapsedMilliseconds >= mInterval) Then
                sendStopwatch.Reset()
                '-----------------------------------------
                '  接続を試みます
                '-----------------------------------------
                If (mUseServer AndAlso Not mReConnectFlag) Then
                    '----------------------
                    'サーバーに接続試行
                    '----------------------
                    If (Not mServer.IsBound) Then
                        ' Back-off before retrying. Error counts 0 and 1 give no wait, count 2
                        ' gives 10 s, and the wait caps at 300 s. Wait returns early on StopFlag,
                        ' so this exits the loop rather than listening during shutdown.
                        Wait(GetWaitSec(mServerErrorCount))
                        If (StopFlag) Then Exit Do
                        Try
                            mServer.Listen(mHost, mPort)
                            mServerErrorCount = 0
                            mServerErrorMessage = ""
                        Catch ex As Exception
                            ' Leaves the server closed after a failed Listen, so the next tick
                            ' sees IsBound false and tries again.
                            mServer.Close()
                            mServerErrorCount += 1
                            mServerErrorMessage = ex.Message
                            OnServerError(New MessageEventArgs(ex.Message))
                        End Try
                    End If
                Else
                    ' Reached when server mode is off or a reconnect is pending. Zeroing the count
                    ' means a later switch back to server mode starts without a back-off.
                    mServer.Close()
                    mServerErrorCount = 0
                End If
                If (mUseClient AndAlso Not mReConnectFlag) Then
                    '----------------------
                    'クライアントに接続試行
                    '----------------------
                    If (Not mClient.IsConnected) Then
                        ' Same back-off and stop check as the server branch, driven by the
                        ' client's own error count.
                        Wait(GetWaitSec(mClientErrorCount))
                        If (StopFlag) Then Exit Do
                        Try
                            mClient.Connect(mHost, mPort)
                            mClientErrorCount = 0
                            mClientErrorMessage = ""
                        Catch ex As Exception
                            ' Leaves the client closed after a failed Connect, so the next tick
                            ' tries again.
                            mClient.Close()
                            mClientErrorCount += 1
                            mClientErrorMessage = ex.Message
                            OnClientError(New MessageEventArgs(ex.Message))
                        End Try
                    End If
                Else
                    ' Closes the client when client mode is off or a reconnect is pending, and
                    ' clears its back-off.
                    mClient.Close()
                    mClientErrorCount = 0
                End If
                ' Connection attempts resume on the next tick, not this one, because the mode
                ' checks above have already run.
                If (Not mServer.IsBound AndAlso Not mClient.IsConnected) Then
                    mReConnectFlag = False
                End If

                '-----------------------------------------
                '  ポーリング送信の設定 
                '-----------------------------------------
                If (mUseClient AndAlso mClient.IsConnected) Then
                    ' A Static local keeps its value between ticks. It is not running on the first
                    ' connected tick, so a poll is queued at once and then again every
                    ' mClientPollingInterval ms.
                    Static pollingTimer As New Stopwatch
                    If (Not pollingTimer.IsRunning OrElse _
                        pollingTimer.ElapsedMilliseconds >= mClientPollingInterval) Then
                        pollingTimer.Reset()
                        EnqueueSendPolling()
                        pollingTimer.Start()
                    End If
                End If

                '-----------------------------------------
                '  データを送信キューから送信します 
                '-----------------------------------------
                ' While neither side is up the queue is kept, and sent once one is.
                Do While mSendDataQueue.Count > 0 AndAlso (mServer.IsBound OrElse mClient.IsConnected)
                    '----------------------
                    '送信キューからオブジェクトを取り出し
                    '----------------------
                    Dim networkData As CNetworkData
                    SyncLock mSendDataQueue
                        networkData = mSendDataQueue.Dequeue
                    End SyncLock
                    ' Marks that this side has sent something, so that its own message relayed
                    ' back by the server is not reported as received.
                    mSendFlag = True
                    '----------------------
                    'データ送信
                    '----------------------
                    If (mServer.IsBound) Then
                        Try
                            ' A failure here raises the error count, which closes the server at
                            ' the end of this tick. The dequeued message is not put back on the
                            ' queue.
                            mServer.SendMessageToAllClients(networkData.ToString)
                            OnDataSent(New NetworkDataEventArgs(networkData))
                        Catch ex As Exception
                            mServerErrorCount += 1
                            mServerErrorMessage = ex.Message
                            OnServerError(New MessageEventArgs(ex.Message))
                        End Try
                    ElseIf (mClient.IsConnected) Then
                        Try
                            ' Same handling as the server branch: on failure the client is closed
                            ' at the end of the tick and the message is not requeued.
                            mClient.SendMessage(networkData.ToString)
                            OnDataSent(New NetworkDataEventArgs(networkData))
                        Catch ex As Exception
                            mClientErrorCount += 1
                            mClientErrorMessage = ex.Message
                            OnClientError(New MessageEventArgs(ex.Message))
                        End Try
                    End If
                Loop

                '-----------------------------------------
                '  受信キューに溜まったデータを通知します 
                '-----------------------------------------
                Do While (mRecvDataQueue.Count > 0)
                    '----------------------
                    '受信キューからオブジェクトを取り出し
                    '----------------------
                    Dim networkData As CNetworkData
                    SyncLock mRecvDataQueue
                        networkData = mRecvDataQueue.Dequeue
                    End SyncLock
                    '----------------------
                    '送信したデータの受信は無視
                    '----------------------
                    If (networkData.ClientName = ClientName) Then
                        ' Example: client "A" sends "A,x", and the server relays it to every
                        ' client, including A. A receives "A,x" while mSendFlag is true and drops
                        ' it. If "B,y" arrives first, the flag is cleared and a later "A,x" would
                        ' be reported.
                        If (mSendFlag) Then
                            networkData = Nothing
                        End If
                    Else
                        mSendFlag = False
                    End If
                    '----------------------
                    'データ受信通知
                    '----------------------
                    If (networkData IsNot Nothing) Then
                        OnDataReceived(New NetworkDataEventArgs(networkData))
                    End If
                Loop

                '-----------------------------------------
                '  サーバーでエラーが発生している場合、一旦切断します 
                '-----------------------------------------
                If (mServerErrorCount > 0) Then
                    Try
                        mServer.Close()
                    Catch ex As Exception
                        OnServerError(New MessageEventArgs(ex.Message))
                    End Try
                End If

                '-----------------------------------------
                '  クライアントでエラーが発生している場合、一旦切断します 
                '-----------------------------------------
                If (mClientErrorCount > 0) Then
                    ' Same reset for the client after any connect or send error during this tick.
                    Try
                        mClient.Close()
                    Catch ex As Exception
                        OnClientError(New MessageEventArgs(ex.Message))
                    End Try
                End If

                '-----------------------------------------
                '  一定間隔終了 
                '-----------------------------------------
                sendStopwatch.Start()
            ElseIf (Not sendStopwatch.IsRunning) Then
                sendStopwatch.Start()
            End If

            '-----------------------------------------
            '  休憩 
            '-----------------------------------------
            Sleep(50)
        Loop
        ' Shutdown closes both sides, each in its own Try so that a failure closing the client
        ' does not skip closing the server.
        sendStopwatch.Stop()
        Try
            mClient.Close()
        Catch ex As Exception
        End Try
        Try
            mServer.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "待機関数"
    '-------------------------------------------------
    '  待機関数(秒単位) 
    '-------------------------------------------------
    Private Function GetWaitSec(ByVal number As Integer) As Integer
        ' The result is (number - 1) * 10 seconds, capped at 300. Counts 0 and 1 give -10 and 0,
        ' which Wait treats as no wait; count 5 gives 40, and count 31 or more gives 300.
        Return Math.Min(300, (number - 1) * 10)
    End Function
    ''' <summary>
    ''' Waits in 50 ms steps and checks StopFlag each time, so a stop request ends the wait within
    ''' about 50 ms.
    ''' </summary>
    Private Sub Wait(ByVal waitSec As Integer)
        '----------------------
        'ゼロなら終了
        '----------------------
        If (waitSec <= 0) Then Exit Sub
        '----------------------
        'タイマー開始
        '----------------------
        Dim waitMSec As Integer = waitSec * 1000
        Dim waitTimer As New Stopwatch
        waitTimer.Start()
        Do Until StopFlag
            '----------------------
            '時刻到達で終了
            '----------------------
            If (waitTimer.ElapsedMilliseconds >= waitMSec) Then Exit Sub
            '----------------------
            '休憩
            '----------------------
            Sleep(50)
        Loop
        waitTimer.Stop()
    End Sub
#End Region

#Region "イベントハンドラー"
    '-------------------------------------------------
    '  サーバーのイベントハンドラー 
    '-------------------------------------------------
    Private Sub mServer_ListenStarted(ByVal sender As Object, ByVal e As EventArgs) Handles mServer.ListenStarted
        Dim message As String = String.Format( _
               "Listen({0})を開始しました", mServer.LocalEndPoint.ToString)
        OnNetworkLog(New MessageEventArgs(message))
    End Sub
    Private Sub mServer_ListenStopped(ByVal sender As Object, ByVal e As EventArgs) Handles mServer.ListenStopped
        Dim message As String = String.Format( _
               "Listen({0})を停止しました", mServer.LocalEndPoint.ToString)
        OnNetworkLog(New MessageEventArgs(message))
    End Sub
    Private Sub mServer_AcceptedClient(ByVal sender As Object, ByVal e As ServerEventArgs) Handles mServer.AcceptedClient
        Dim message As String = String.Format( _
               "クライアント({0})が接続しました", e.Client.RemoteEndPoint.ToString)
        OnNetworkLog(New MessageEventArgs(message))
    End Sub
    Private Sub mServer_DisconnectedClient(ByVal sender As Object, ByVal e As ServerEventArgs) Handles mServer.DisconnectedClient
        Dim message As String = String.Format( _
               "クライアント({0})が切断しました", e.Client.RemoteEndPoint.ToString)
        OnNetworkLog(New MessageEventArgs(message))
    End Sub
    ''' <summary>
    ''' The server both reports a client's message locally and queues it for relay to all clients on
    ''' a later tick, including the client that sent it.
    ''' </summary>
    Private Sub mServer_ReceivedData(ByVal sender As Object, e As NetworkDataEventArgs) Handles mServer.ReceivedData
        Me.EnqueueRecvData(e.NetworkData)
        Me.EnqueueSendData(e.NetworkData)
    End Sub

    '-------------------------------------------------
    '  クライアントのイベントハンドラー 
    '-------------------------------------------------
    Private Sub mClient_Connected(ByVal sender As Object, ByVal e As EventArgs) Handles mClient.Connected
        Dim message As String = String.Format( _
               "サーバー({0})に接続しました", mClient.RemoteEndPoint.ToString)
        OnNetworkLog(New MessageEventArgs(message))
    End Sub
    Private Sub mClient_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles mClient.Disconnected
        Dim message As String = String.Format( _
               "サーバー({0})から切断しました", mClient.RemoteEndPoint.ToString)
        OnNetworkLog(New MessageEventArgs(message))
    End Sub
    ''' <summary>
    ''' The client only reports what it receives; unlike the server, it relays nothing.
    ''' </summary>
    Private Sub mClient_ReceivedData(ByVal sender As Object, e As NetworkDataEventArgs) Handles mClient.ReceivedData
        Me.EnqueueRecvData(e.NetworkData)
    End Sub
#End Region
End Class
