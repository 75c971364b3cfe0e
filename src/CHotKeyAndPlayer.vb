''' <summary>
''' A global hotkey and the player row that it selects.
''' </summary>
Public Class CHotKeyAndPlayer
    Private mHotKey As CHotKey
    Private mPlayerControl As UCPlayer

    Public Sub New(ByVal hotKey As CHotKey, ByVal playerControl As UCPlayer)
        mHotKey = hotKey
        mPlayerControl = playerControl
    End Sub

    Public ReadOnly Property HotKey() As CHotKey
        Get
            Return mHotKey
        End Get
    End Property

    Public ReadOnly Property PlayerControl() As UCPlayer
        Get
            Return mPlayerControl
        End Get
    End Property
End Class
