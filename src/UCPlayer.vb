''' <summary>
''' A user control that shows a caption label, a text box and a send button. Clicking the button or
''' pressing Enter in the text box goes through the same path: it raises SendButtonClick, then
''' refocuses the text box and selects all its text. Listeners read Data, which fills DataFormat
''' with VID and the current text.
''' </summary>
Public Class UCPlayer

#Region "Event"
    Public Event SendButtonClick(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Derived controls can override this to act before the event is raised, or instead of it.
    ''' </summary>
    Protected Overridable Sub OnSendButtonClick(ByVal e As EventArgs)
        RaiseEvent SendButtonClick(Me, e)
    End Sub

#End Region

#Region "変数"
    Private mCaption As String = "No Name"
    Private mHotKey As Keys = Keys.None

#End Region

#Region "property"
    Public Property Caption() As String
        Get
            Return mCaption
        End Get
        Set(ByVal value As String)
            mCaption = value
            lbl.Text = mCaption
        End Set
    End Property

    Public Property HotKey() As Keys
        Get
            Return mHotKey
        End Get
        Set(ByVal value As Keys)
            mHotKey = value
        End Set
    End Property

    ' データフォーマットはInitializeによって設定され、fileによって読み込まれる。
    ' したがって、Private変数として値を保持する必要があり、そのためPropertyが必要である
    Private mDataFormat As String = "ChangePlayer,{0},{1}"
    Public Property DataFormat() As String
        Get
            Return mDataFormat
        End Get
        Set(ByVal value As String)
            mDataFormat = value
        End Set
    End Property

    ' PlayerUCは他のPlayerUCとともにWinFormUCに組み込まれる。
    ' このとき、当該Playerのテキストが更新の際には他のPluyerが参照されているかどうか
    ' 確認してからにする必要がある。
    ' そのための識別子として使用VIDが必要である。
    Private mVID As String = "{PlayerSelector}"
    Public Property VID() As String
        Get
            Return mVID
        End Get
        Set(ByVal value As String)
            mVID = value
        End Set
    End Property

    Public ReadOnly Property Data() As String
        Get
            ' The string is rebuilt on every read. With the default format and VID and the text
            ' "Alice", it is "ChangePlayer,{PlayerSelector},Alice".
            Return String.Format(DataFormat, VID, txt.Text)
        End Get
    End Property

#End Region

    Private Sub btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn.Click
        RaiseEventSendButtonClick()
        ' Listeners run first, so the text box is refocused only after they have read Data.
        ActionFocus()
    End Sub

    ''' <summary>
    ''' SendButtonClickEventを咬ます
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RaiseEventSendButtonClick()
        OnSendButtonClick(New EventArgs)
    End Sub

    Public Sub ActionFocus()
        txt.Focus()
        txt.SelectAll()
    End Sub

    ''' <summary>
    ''' ReturnキーでSendButtonClickEventを咬ます
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txt.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                RaiseEventSendButtonClick()
                ActionFocus()
                ' Stops the Enter keystroke from reaching the text box once it has been handled as
                ' a send.
                e.SuppressKeyPress = True
        End Select
    End Sub
End Class
