' Builds one player control per configured player section, links each configured hotkey to its
' control, and registers those hotkeys on this window so WndProc can route WM_HOTKEY messages to
' ActionHotKey. A player's send button queues that control's Data on the network thread, which
' connects as server or client depending on the network settings. The thread's events come back as
' status-bar messages, log lines and network-status refreshes. A timer restarts the thread
' whenever it stops and, if auto-activation is configured, reactivates the window after an idle
' period that the keyboard and mouse hooks reset. Settings are loaded before InitControls runs,
' and FinalControls runs before settings are saved on close.
Option Explicit On
Option Strict On

Public Class frmMain

#Region "メンバ"

	''' <summary>
	''' Loaded in Me_Load before InitControls, which reads its player, network and application
	''' sections.
	''' </summary>
	Private mIniData As New CIniData

	''' <summary>プレイヤーコントロールのリスト</summary>
	Private mPlayerControlList As New List(Of UCPlayer)

	''' <summary>プレイヤーコントロールとホットキーの照合リスト</summary>
	Private mHotKeyAndPlayerControlList As New List(Of CHotKeyAndPlayer)

	''' <summary>
	''' Its events are handled below; ChangeMessage and ChangeNetworkStatus check InvokeRequired, so
	''' these handlers can run on any thread.
	''' </summary>
	Private WithEvents mDataNetworkThread As New CDataNetworkThread

	''' <summary>
	''' Stops RegisterHotKeys from registering twice and UnRegisterHotKeys from running when nothing
	''' is registered.
	''' </summary>
	Private mIsHotKeyRegistered As Boolean = False

	''' <summary>
	''' Wait time in milliseconds; 0 or less turns off both the input hooks and auto-activation.
	''' </summary>
	Private mAutoActiveWaitTime As Integer = 0

	''' <summary>
	''' Measures idle time; started by the timer while the form is inactive and reset by any hooked
	''' input or activation.
	''' </summary>
	Private mIdleTimeStopwatch As New Stopwatch

	Private WithEvents mKeyboardHook As New CKeyboardHook
	Private WithEvents mMouseHook As New CMouseHook

	Private mActivationWindow As New CActivationWindow

#End Region

#Region "イベントハンドラ"

	Private Sub Me_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		mIniData.LoadINIFile()
		mIniData.LoadFormSettings(Me)
		AddLog(GetAppTitle() & "を開始しました。")

		Me.InitControls()
	End Sub

	Private Sub Me_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		Me.FinalControls()
		mIniData.SaveFormSettings(Me)
		AddLog(GetAppTitle() & "を終了しました。")
	End Sub

	''' <summary>
	''' A hotkey message is consumed only when ActionHotKey finds a matching ID; every other message
	''' falls through to the base handler.
	''' </summary>
	Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
		Const WM_HOTKEY As Integer = &H312
		Select Case m.Msg
			Case WM_HOTKEY
				' wParam carries the ID that RegisterHotKeys passed when registering the key.
				Dim hotkeyID As Integer = m.WParam.ToInt32
				If Me.ActionHotKey(hotkeyID) = True Then
					Return
				End If
		End Select

		MyBase.WndProc(m)
	End Sub

#Region "初期化と終了"

	Private Sub InitControls()
		Dim sectionPlayerList As List(Of CIniData.CSectionPlayer_N) = mIniData.SectionPlayerList
		Dim playerCount As Integer = sectionPlayerList.Count

		For i As Integer = 0 To playerCount - 1
			Dim sectionPlayer As CIniData.CSectionPlayer_N = sectionPlayerList(i)

			Dim player As New UCPlayer
			With player
				' Leaves a 6 px margin on each side; Math.Max keeps the width at 1 or more when
				' the client area is very narrow.
				.Width = Math.Max(1, Me.ClientSize.Width - 12)
				' Stacks the controls with 6 px gaps, e.g. with a height of 30 the third control
				' (i = 2) sits at y = 2 * 36 + 6 = 78.
				.Location = New Point(6, (i * (player.Height + 6)) + 6)
				.Caption = sectionPlayer.Caption
				.HotKey = sectionPlayer.HotKey
				.DataFormat = sectionPlayer.DataFormat
				.VID = sectionPlayer.VID

				AddHandler .SendButtonClick, AddressOf PlayerControl_SendButtonClick
			End With
			pnlMain.Controls.Add(player)
			player.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
			mPlayerControlList.Add(player)

			' ホットキーとプレイヤーの照合
			If sectionPlayer.HotKey <> Keys.None Then
				' Only players whose hotkey is not None get an entry, so this list can be shorter
				' than mPlayerControlList.
				Dim hotKey As New CHotKey(sectionPlayer.HotKey)
				mHotKeyAndPlayerControlList.Add(New CHotKeyAndPlayer(hotKey, player))
			End If
		Next

		' ホットキーの登録
		RegisterHotKeys()

		' ネットワークの始動
		With mDataNetworkThread
			Dim sectionNetwork As CIniData.CSectionNetwork = mIniData.SectionNetwork
			' The server flag wins when both flags are set; with neither, no connection is made
			' and the network label stays hidden.
			If sectionNetwork.ServerFlag = True Then
				.ConnectServer(sectionNetwork.Host, sectionNetwork.Port)
			ElseIf sectionNetwork.ClientFlag = True Then
				.ConnectClient(sectionNetwork.Host, sectionNetwork.Port)
			End If
		End With

		' Seconds become milliseconds, e.g. 5 gives 5000; the hooks are set only when the result
		' is positive.
		mAutoActiveWaitTime = mIniData.SectionApplication.AutoActiveWaitTimeSec * 1000
		If mAutoActiveWaitTime > 0 Then
			mKeyboardHook.SetWindowHook()
			mMouseHook.SetWindowHook()
		End If

		With mActivationWindow
			.AutoActiveType = mIniData.SectionApplication.AutoActiveType
		End With

		ChangeNetworkStatus()
		' The timer starts last, so its first tick sees the network thread already set up.
		timCheck.Enabled = True
	End Sub

	Private Sub FinalControls()
		mKeyboardHook.UnhookWindowHook()
		mMouseHook.UnhookWindowHook()

		' ホットキーの解除
		UnRegisterHotKeys()

		' The timer must stop before the thread does, or the next tick would see IsRunning as
		' False and start the thread again.
		timCheck.Enabled = False

		' ネットワークの停止
		mDataNetworkThread.Stop()

		For Each player As UCPlayer In mPlayerControlList
			With player
				RemoveHandler .SendButtonClick, AddressOf PlayerControl_SendButtonClick
			End With
		Next
	End Sub

	''' <summary>
	''' Joins the three parts with commas, e.g. ("A", "1", "2") gives "A,1,2"; commas inside a part
	''' are not escaped.
	''' </summary>
	Private Function CreateData(ByVal operationType As String, ByVal vid As String, ByVal value As String) As String
		Dim format As String = "{0},{1},{2}"
		Return String.Format(format, operationType, vid, value)
	End Function

#End Region

#Region "Static Functions"

	Private Sub ActionActivate()
		' Static locals are set only on the first call, so a later change to the retry count
		' setting is not picked up.
		Static retryCount As Integer = mIniData.SectionApplication.AutoActiveRetryCount
		Dim rval As Integer = mActivationWindow.ActivationWindow(Me, retryCount)
		' A negative result means failure, zero means success, and a positive result is logged in
		' parentheses with the success message.
		Select Case rval
			Case Is < 0
				AddLog("ウィンドウのアクティブ化に失敗しました。")
			Case 0
				AddLog("ウィンドウをアクティブ化しました。")
			Case Else
				AddLog(String.Format("ウィンドウをアクティブ化しました。({0})", rval))
		End Select

		mIdleTimeStopwatch.Reset()
	End Sub

	Private Sub ChangeMessageAndAddLog(ByVal message As String)
		ChangeMessage(message)
		AddLog(message)
	End Sub

	Private Sub ChangeMessage(ByVal message As String)
		' Marshals the call onto the UI thread, because network events can arrive from the worker
		' thread.
		If Me.InvokeRequired Then
			Me.Invoke(New Action(Of String)(AddressOf ChangeMessage), message)
			Return
		End If

		slblMessage.Text = String.Format("[{0}] {1}", Date.Now.ToString("yyyy/MM/dd HH:mm:ss"), message)
	End Sub

	Private Sub ChangeNetworkStatus()
		If Me.InvokeRequired Then
			Me.Invoke(New MethodInvoker(AddressOf ChangeNetworkStatus))
			Return
		End If

		' Normal text color unless the current mode's error flag is set, which turns the label
		' red.
		Dim color As Color = System.Drawing.SystemColors.ControlText
		Dim text As String
		Dim visible As Boolean

		With mDataNetworkThread
			If .IsServer = True Then
				visible = True
				text = String.Format("接続待ち({0}:{1})", .Host, .Port)
				If .ServerErrorFlag = True Then
					color = Color.Red
				End If
			ElseIf .IsClient = True Then
				visible = True
				text = String.Format("接続先({0}:{1})", .Host, .Port)
				If .ClientErrorFlag = True Then
					color = Color.Red
				End If
			Else
				visible = False
				text = ""
			End If
		End With

		With slblNetwork
			.ForeColor = color
			.Text = text
			.Visible = visible
		End With
	End Sub

	Private Sub AddLog(ByVal message As String)
		Dim logFilePath As String = mIniData.SectionApplication.LogFilePath
		' An empty log path turns logging off.
		If logFilePath.Length = 0 Then
			Return
		End If

		Try
			' The lock serializes appends from the UI and network threads, and any write failure
			' is swallowed so logging never breaks its caller.
			SyncLock Me
				Using streamWriter As New System.IO.StreamWriter(logFilePath, True, System.Text.Encoding.UTF8)
					Dim line As String = String.Format("{0},{1}", Date.Now.ToString("yyyy/MM/dd HH:mm:ss"), message)
					streamWriter.WriteLine(line)
				End Using
			End SyncLock
		Catch ex As Exception
			' do nothing
		End Try
	End Sub

	Private Function GetAppTitle() As String
		Dim appVersion As Version = My.Application.Info.Version
		Return String.Format("{0} Ver{1}.{2}.{3}", _
					   My.Application.Info.ProductName, appVersion.Major, appVersion.Minor, appVersion.Revision)
	End Function

#End Region

#Region "タイマー"

	Private Sub timCheck_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timCheck.Tick
		If mDataNetworkThread.IsRunning = False Then
			mDataNetworkThread.Start()
		End If

		' Nothing happens while this form is active; when it is inactive, the stopwatch starts on
		' the first tick and the window is reactivated once the elapsed time reaches the wait
		' time.
		If Me Is System.Windows.Forms.Form.ActiveForm Then
		ElseIf mAutoActiveWaitTime > 0 Then
			If mIdleTimeStopwatch.IsRunning = False Then
				mIdleTimeStopwatch.Start()
			End If
			If mIdleTimeStopwatch.ElapsedMilliseconds >= mAutoActiveWaitTime Then
				Me.ActionActivate()
				mIdleTimeStopwatch.Reset()
			End If
		End If
	End Sub

#End Region

#Region "Player functions"

	Private Sub PlayerControl_SendButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
		' Only UCPlayer senders are handled; anything else is ignored.
		If (sender Is Nothing) OrElse (Not TypeOf sender Is UCPlayer) Then
			Return
		End If

		Dim playerControl As UCPlayer = CType(sender, UCPlayer)
		' Sending happens later on the network thread and is reported through DataSent.
		mDataNetworkThread.EnqueueSendData(playerControl.Data)
	End Sub

#End Region

#Region "Data Network Thread イベントハンドラー"

#Region "Thread イベントハンドラー"

	Private Sub mDataNetworkThread_ThreadStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataNetworkThread.ThreadStarted
	End Sub

	Private Sub mDataNetworkThread_ThreadStopped(ByVal sender As Object, ByVal e As System.EventArgs) Handles mDataNetworkThread.ThreadStopped
	End Sub

	Private Sub mDataNetworkThread_ThreadLog(ByVal sender As Object, ByVal e As CThreadBase.MessageEventArgs) Handles mDataNetworkThread.ThreadLog
	End Sub

	Private Sub mDataNetworkThread_ThreadError(ByVal sender As Object, ByVal e As CThreadBase.MessageEventArgs) Handles mDataNetworkThread.ThreadError
		ChangeMessageAndAddLog(e.Message)
	End Sub

	Private Sub mDataNetworkThread_ServerError(ByVal sender As Object, ByVal e As CThreadBase.MessageEventArgs) Handles mDataNetworkThread.ServerError
		ChangeMessageAndAddLog(e.Message)
		ChangeNetworkStatus()
	End Sub

	Private Sub mDataNetworkThread_ClientError(ByVal sender As Object, ByVal e As CThreadBase.MessageEventArgs) Handles mDataNetworkThread.ClientError
		ChangeMessageAndAddLog(e.Message)
		ChangeNetworkStatus()
	End Sub

	Private Sub mDataNetworkThread_NetworkLog(ByVal sender As Object, ByVal e As CThreadBase.MessageEventArgs) Handles mDataNetworkThread.NetworkLog
		ChangeMessageAndAddLog(e.Message)
		ChangeNetworkStatus()
	End Sub

	Private Sub mDataNetworkThread_DataSent(ByVal sender As Object, ByVal e As DataNetwork.NetworkDataEventArgs) Handles mDataNetworkThread.DataSent
		' Polling data is not logged, but the network status is still refreshed.
		If e.NetworkData.Data = CNetworkData.SENDDATA_POLLING Then
		Else
			ChangeMessageAndAddLog("(送信)" & e.NetworkData.Data)
		End If
		ChangeNetworkStatus()
	End Sub

	Private Sub mDataNetworkThread_DataReceived(ByVal sender As Object, ByVal e As DataNetwork.NetworkDataEventArgs) Handles mDataNetworkThread.DataReceived
	End Sub

#End Region

#End Region

#Region "Hook function"

	Private Sub mKeyboardHook_KeyboardHook(ByVal sender As Object, ByVal e As System.EventArgs) Handles mKeyboardHook.KeyboardHook
		' Any key press counts as activity and restarts the idle time.
		mIdleTimeStopwatch.Reset()
	End Sub

	Private Sub mMouseHook_MouseHook(ByVal sender As Object, ByVal e As System.EventArgs) Handles mMouseHook.MouseHook
		mIdleTimeStopwatch.Reset()
	End Sub

#End Region

#End Region

#Region "HotKey functions"

	Public Sub RegisterHotKeys()
		If mIsHotKeyRegistered = True Then
			Me.UnRegisterHotKeys()
		End If

		Dim windowHandle As IntPtr = Me.Handle
		' IDs start at 1 and increase only after a successful registration, so a failed key uses
		' no ID; ActionHotKey matches against these IDs.
		Dim ID As Integer = 1
		For Each hotKeyAndPlayer As CHotKeyAndPlayer In mHotKeyAndPlayerControlList
			Dim hotKey As CHotKey = hotKeyAndPlayer.HotKey
			Try
				hotKey.Register(windowHandle, ID, True)
				ID += 1
				AddLog(String.Format("{1}のホットキーを登録({0})しました。", hotKey.Key.ToString, hotKeyAndPlayer.PlayerControl.Caption))
			Catch ex As Exception
				AddLog(String.Format("ホットキー登録({0})に失敗しました。{1}", hotKey.Key.ToString, ex.Message))
			End Try
		Next

		' Set even when some keys failed, so UnRegisterHotKeys still runs for the keys that did
		' register.
		mIsHotKeyRegistered = True
	End Sub

	Public Sub UnRegisterHotKeys()
		If mIsHotKeyRegistered = False Then
			Return
		End If

		For Each hotKeyAndPlayer As CHotKeyAndPlayer In mHotKeyAndPlayerControlList
			Dim hotKey As CHotKey = hotKeyAndPlayer.HotKey
			Try
				' Keys whose ID is 0 are skipped because they were never registered.
				If hotKey.ID <> 0 Then
					hotKey.Unregister()
					AddLog(String.Format("{1}のホットキーを解除({0})しました。", hotKey.Key.ToString, hotKeyAndPlayer.PlayerControl.Caption))
				End If
			Catch ex As Exception

			End Try
		Next

		mIsHotKeyRegistered = False
	End Sub

	''' <summary>
	''' Returns True only for a registered ID: the window is activated first, then that player's
	''' control gets focus.
	''' </summary>
	Public Function ActionHotKey(ByVal id As Integer) As Boolean
		For Each hotKeyAndPlayer As CHotKeyAndPlayer In mHotKeyAndPlayerControlList
			If hotKeyAndPlayer.HotKey.ID = id Then
				ActionActivate()
				hotKeyAndPlayer.PlayerControl.ActionFocus()
				Return True
			End If
		Next

		Return False
	End Function

#End Region

End Class
