''' <summary>
''' Carries one message that was sent or received.
''' </summary>
Public Class NetworkDataEventArgs
    Inherits EventArgs

    Private mNetworkData As CNetworkData

    Public Sub New(ByVal networkData As CNetworkData)
        MyBase.New()
        mNetworkData = networkData
    End Sub

    Public ReadOnly Property NetworkData() As CNetworkData
        Get
            Return mNetworkData
        End Get
    End Property
End Class
