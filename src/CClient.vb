Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' A TCP client that exchanges lines of UTF-8 text ended by CR LF with a server. The connection is
''' read on a background thread, so ReceivedData and Disconnected come from that thread.
''' </summary>
Public Class CClient

#Region "イベント定義"
    Public Event Connected(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' The server closed or the link broke; IsConnected is already False. Not raised by Close.
    ''' </summary>
    Public Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ReceivedData(ByVal sender As Object, ByVal e As NetworkDataEventArgs)
#End Region

#Region "変数"
    Private mLock As New Object
    Private mSocket As Socket = Nothing
    Private mRemoteEndPoint As EndPoint = Nothing
    Private mClientName As String = ""
#End Region

#Region "プロパティ"
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return (mSocket IsNot Nothing)
        End Get
    End Property
    ''' <summary>
    ''' The server's end point of the last connection; kept after it ends.
    ''' </summary>
    Public ReadOnly Property RemoteEndPoint() As EndPoint
        Get
            Return mRemoteEndPoint
        End Get
    End Property
    ''' <summary>
    ''' The local end point's text, e.g. "127.0.0.1:50123"; it holds no comma.
    ''' </summary>
    Public ReadOnly Property ClientName() As String
        Get
            Return mClientName
        End Get
    End Property
#End Region

#Region "接続"
    ''' <summary>
    ''' Connects to the server and starts reading. Throws where it can't.
    ''' </summary>
    Public Sub Connect(ByVal host As String, ByVal port As Integer)
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            socket.Connect(New IPEndPoint(IPAddress.Parse(host), port))
        Catch
            socket.Close()
            Throw
        End Try
        SyncLock mLock
            mSocket = socket
            mRemoteEndPoint = socket.RemoteEndPoint
            mClientName = socket.LocalEndPoint.ToString
        End SyncLock
        RaiseEvent Connected(Me, EventArgs.Empty)
        Dim thread As New Thread(Sub() ReceiveLoop(socket))
        thread.IsBackground = True
        thread.Start()
    End Sub

    ''' <summary>
    ''' Closes the connection without raising Disconnected. Does nothing when nothing is open.
    ''' </summary>
    Public Sub Close()
        Dim socket As Socket
        SyncLock mLock
            socket = mSocket
            mSocket = Nothing
        End SyncLock
        If (socket IsNot Nothing) Then
            CLineSocket.Close(socket)
        End If
    End Sub
#End Region

#Region "送信"
    ''' <summary>
    ''' Writes the message as one line. Throws where the connection is gone.
    ''' </summary>
    Public Sub SendMessage(ByVal message As String)
        Dim socket As Socket = mSocket
        If (socket Is Nothing) Then
            Throw New InvalidOperationException("サーバーに接続していません")
        End If
        socket.Send(CLineSocket.ToLine(message))
    End Sub
#End Region

#Region "スレッド"
    Private Sub ReceiveLoop(ByVal socket As Socket)
        ' Nothing may escape a thread of its own: that would end the program.
        CLineSocket.ReadLines(socket, Sub(e) RaiseEvent ReceivedData(Me, e))
        ' Only the socket still in use reports a loss; one that Close took raises nothing.
        Dim lost As Boolean
        SyncLock mLock
            lost = (mSocket Is socket)
            If (lost) Then mSocket = Nothing
        End SyncLock
        If (lost) Then
            Try
                RaiseEvent Disconnected(Me, EventArgs.Empty)
            Catch ex As Exception
            End Try
            CLineSocket.Close(socket)
        End If
    End Sub
#End Region
End Class
