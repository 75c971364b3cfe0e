Imports System.Net.Sockets

''' <summary>
''' Carries the socket of a client that the server accepted or dropped.
''' </summary>
Public Class ServerEventArgs
    Inherits EventArgs

    Private mClient As Socket

    Public Sub New(ByVal client As Socket)
        MyBase.New()
        mClient = client
    End Sub

    Public ReadOnly Property Client() As Socket
        Get
            Return mClient
        End Get
    End Property
End Class
