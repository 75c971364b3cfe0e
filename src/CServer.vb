Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' A TCP server that exchanges lines of UTF-8 text ended by CR LF with its clients. Clients are
''' accepted on a background thread and each one is read on a thread of its own, so the events
''' come from those threads.
''' </summary>
Public Class CServer

#Region "イベント定義"
    Public Event ListenStarted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ListenStopped(ByVal sender As Object, ByVal e As EventArgs)
    Public Event AcceptedClient(ByVal sender As Object, ByVal e As ServerEventArgs)
    ''' <summary>
    ''' A client closed or failed and has been dropped. Raised before its socket is closed.
    ''' </summary>
    Public Event DisconnectedClient(ByVal sender As Object, ByVal e As ServerEventArgs)
    Public Event ReceivedData(ByVal sender As Object, ByVal e As NetworkDataEventArgs)
#End Region

#Region "変数"
    Private mLock As New Object
    Private mListener As Socket = Nothing
    Private mClients As New List(Of Socket)
    Private mLocalEndPoint As EndPoint = Nothing
    Private mServerName As String = ""
#End Region

#Region "プロパティ"
    Public ReadOnly Property IsBound() As Boolean
        Get
            Return (mListener IsNot Nothing)
        End Get
    End Property
    ''' <summary>
    ''' The end point of the last Listen; kept after Close.
    ''' </summary>
    Public ReadOnly Property LocalEndPoint() As EndPoint
        Get
            Return mLocalEndPoint
        End Get
    End Property
    ''' <summary>
    ''' The local end point's text, e.g. "127.0.0.1:50000"; it holds no comma.
    ''' </summary>
    Public ReadOnly Property ServerName() As String
        Get
            Return mServerName
        End Get
    End Property
#End Region

#Region "接続"
    ''' <summary>
    ''' Binds to the address and port and starts accepting clients. Throws where it can't.
    ''' </summary>
    Public Sub Listen(ByVal host As String, ByVal port As Integer)
        Dim listener As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            listener.Bind(New IPEndPoint(IPAddress.Parse(host), port))
            listener.Listen(10)
        Catch
            listener.Close()
            Throw
        End Try
        SyncLock mLock
            mListener = listener
            mLocalEndPoint = listener.LocalEndPoint
            mServerName = mLocalEndPoint.ToString
        End SyncLock
        RaiseEvent ListenStarted(Me, EventArgs.Empty)
        StartThread(Sub() AcceptLoop(listener))
    End Sub

    ''' <summary>
    ''' Stops listening and drops every client. Does nothing when nothing is open.
    ''' </summary>
    Public Sub Close()
        Dim listener As Socket
        Dim clients As Socket()
        SyncLock mLock
            listener = mListener
            mListener = Nothing
            clients = mClients.ToArray
            mClients.Clear()
        End SyncLock
        For Each client As Socket In clients
            CLineSocket.Close(client)
        Next
        If (listener IsNot Nothing) Then
            listener.Close()
            RaiseEvent ListenStopped(Me, EventArgs.Empty)
        End If
    End Sub
#End Region

#Region "送信"
    ''' <summary>
    ''' Writes the message as one line to every client. A client whose send fails is dropped.
    ''' </summary>
    Public Sub SendMessageToAllClients(ByVal message As String)
        Dim bytes As Byte() = CLineSocket.ToLine(message)
        Dim clients As Socket()
        SyncLock mLock
            clients = mClients.ToArray
        End SyncLock
        For Each client As Socket In clients
            Try
                client.Send(bytes)
            Catch ex As Exception
                DropClient(client)
            End Try
        Next
    End Sub
#End Region

#Region "スレッド"
    Private Sub AcceptLoop(ByVal listener As Socket)
        Do
            Dim client As Socket
            Try
                client = listener.Accept()
            Catch ex As Exception
                ' The listening socket was closed.
                Exit Do
            End Try
            Dim current As Boolean
            SyncLock mLock
                current = (listener Is mListener)
                If (current) Then mClients.Add(client)
            End SyncLock
            If (Not current) Then
                client.Close()
                Exit Do
            End If
            Try
                RaiseEvent AcceptedClient(Me, New ServerEventArgs(client))
            Catch ex As Exception
                ' Nothing may escape a thread of its own: that would end the program.
            End Try
            StartThread(Sub() ReceiveLoop(client))
        Loop
    End Sub

    Private Sub ReceiveLoop(ByVal client As Socket)
        CLineSocket.ReadLines(client, Sub(e) RaiseEvent ReceivedData(Me, e))
        DropClient(client)
    End Sub

    ''' <summary>
    ''' Removes a client that is still listed, raises DisconnectedClient, then closes its socket.
    ''' A client already removed by Close raises nothing; a failing handler does not stop the drop.
    ''' </summary>
    Private Sub DropClient(ByVal client As Socket)
        Dim found As Boolean
        SyncLock mLock
            found = mClients.Remove(client)
        End SyncLock
        If (found) Then
            Try
                RaiseEvent DisconnectedClient(Me, New ServerEventArgs(client))
            Catch ex As Exception
                ' It may run on a receive thread, where nothing may escape.
            End Try
            CLineSocket.Close(client)
        End If
    End Sub

    Private Shared Sub StartThread(ByVal start As ThreadStart)
        Dim thread As New Thread(start)
        thread.IsBackground = True
        thread.Start()
    End Sub
#End Region
End Class
