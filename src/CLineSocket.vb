Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The wire format that CServer and CClient share: one message is one line of UTF-8 text ended by
''' CR LF.
''' </summary>
Friend NotInheritable Class CLineSocket

    Private Sub New()
    End Sub

    ''' <summary>The bytes of the message as one line.</summary>
    Public Shared Function ToLine(ByVal message As String) As Byte()
        Return Encoding.UTF8.GetBytes(message & vbCrLf)
    End Function

    ''' <summary>
    ''' Hands on each line that arrives as a message, until the link ends, breaks or is closed.
    ''' </summary>
    Public Shared Sub ReadLines(ByVal socket As Socket, ByVal received As Action(Of NetworkDataEventArgs))
        Try
            Using reader As New StreamReader(New NetworkStream(socket, False), Encoding.UTF8)
                Dim line As String = reader.ReadLine()
                Do While (line IsNot Nothing)
                    received(New NetworkDataEventArgs(New CNetworkData(line)))
                    line = reader.ReadLine()
                Loop
            End Using
        Catch ex As Exception
            ' The link broke, or Close closed the socket.
        End Try
    End Sub

    Public Shared Sub Close(ByVal socket As Socket)
        Try
            socket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        socket.Close()
    End Sub

End Class
