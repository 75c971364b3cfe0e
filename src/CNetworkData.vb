''' <summary>
''' Holds one message as a sender name plus a payload and converts it to and from the wire text
''' "name,data". The parsing constructor splits at the first comma only, so commas in the payload
''' survive: "A,Polling,," gives the name "A" and the data "Polling,,". Text with no comma becomes
''' the name, with empty data.
''' </summary>
Public Class CNetworkData
    Public Const SENDDATA_POLLING As String = "Polling,,"

    Private Const SEPARATOR_STRING As String = ","
    Private mClientName As String
    Private mData As String

    Public ReadOnly Property ClientName() As String
        Get
            Return mClientName
        End Get
    End Property
    Public ReadOnly Property Data() As String
        Get
            Return mData
        End Get
    End Property

    Public Sub New(ByVal clientName As String, ByVal data As String)
        mClientName = clientName
        mData = data
    End Sub
    Public Sub New(ByVal networkDataString As String)
        Dim result As String() = Split(networkDataString, SEPARATOR_STRING, 2)
        If (result.Length >= 2) Then
            mClientName = result(0)
            mData = result(1)
        Else
            mClientName = networkDataString
            mData = ""
        End If
    End Sub
    Public Overrides Function ToString() As String
        Return mClientName & SEPARATOR_STRING & mData
    End Function
End Class
