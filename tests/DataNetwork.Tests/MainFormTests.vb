''' <summary>
''' The main form as the program starts it: from the INI file at its default path.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' Windows sends this message when a registered hotkey is pressed, with the hotkey's ID in
    ''' WParam.
    ''' </summary>
    Private Const WM_HOTKEY As Integer = &H312

    ''' <summary>The main form, handed WM_HOTKEY as Windows hands it, noting what it passes on.</summary>
    Private Class HotKeyForm
        Inherits frmMain

        Public PassedOn As Boolean = False

        ''' <summary>
        ''' The message goes straight to WndProc, so no key has to be pressed to test the handler.
        ''' </summary>
        Public Sub SendHotKey(ByVal id As Integer)
            Dim m As Message = Message.Create(Handle, WM_HOTKEY, New IntPtr(id), IntPtr.Zero)
            WndProc(m)
        End Sub

        ''' <summary>
        ''' frmMain passes a WM_HOTKEY on to DefWndProc only when it does not handle it; PassedOn
        ''' records that.
        ''' </summary>
        Protected Overrides Sub DefWndProc(ByRef m As Message)
            If m.Msg = WM_HOTKEY Then PassedOn = True
            MyBase.DefWndProc(m)
        End Sub
    End Class

    Private Shared Function Rows(ByVal form As Form) As List(Of UCPlayer)
        Return form.Controls.OfType(Of Panel).Single().Controls.OfType(Of UCPlayer).ToList()
    End Function

    <Fact>
    Public Sub ShowsARowPerPlayerAndTheNetworkAndSavesItsBounds()
        ' ClientFlag=1 shows the host and port in the status bar. The comment line under Left
        ' tests that writes keep other lines.
        WriteIni("[Application]", "LogFilePath=test.log", "[Network]", "ClientFlag=1", "Host=127.0.0.1", "Port=50123",
                 "[Player_1]", "Caption=Alice", "[Player_2]", "Caption=Bob", "[Form]", "Left=40", "; kept")
        Dim mainForm As New frmMain
        mainForm.Show()
        Assert.Equal({"Alice", "Bob"}, Rows(mainForm).Select(Function(row) row.Caption))
        Dim networkLabel As ToolStripItem = mainForm.Controls.OfType(Of StatusStrip).Single().Items(1)
        Assert.Equal("接続先(127.0.0.1:50123)", networkLabel.Text)
        Assert.True(networkLabel.Visible)
        Assert.Contains("DataNetwork Ver1.0.0を開始しました。", ReadLog())

        mainForm.SetBounds(30, 20, 500, 300)
        mainForm.Close()
        Dim ini As String() = File.ReadAllLines(IniPath)
        ' The first ten lines are the other sections. Left is rewritten in place, and Top, Width
        ' and Height are added after "; kept".
        Assert.Equal({"[Form]", "Left=30", "; kept", "Top=20", "Width=500", "Height=300"}, ini.Skip(10))
    End Sub

    <Fact>
    Public Sub RegistersHotKeysInTurnSelectsTheirRowAndReleasesThem()
        WriteIni("[Application]", "LogFilePath=test.log",
                 "[Player_1]", "Caption=A", "HotKey=F7", "[Player_2]", "Caption=B", "HotKey=F7",
                 "[Player_3]", "Caption=C", "HotKey=Control, F8")
        Dim mainForm As New HotKeyForm
        mainForm.Show()
        Dim log As String = ReadLog()
        ' B's F7 is refused because A holds it. Keys.ToString writes the key before its modifier,
        ' as in "F8, Control".
        Assert.Contains("Aのホットキーを登録(F7)しました。", log)
        Assert.Contains("ホットキー登録(F7)に失敗しました。", log)
        Assert.Contains("Cのホットキーを登録(F8, Control)しました。", log)

        ' C took the ID 2 that B failed to register; its key brings the window to the front.
        Dim text As TextBox = Rows(mainForm)(2).Controls.OfType(Of TextBox).Single()
        text.Text = "12"
        text.Select(0, 0)
        Using other As New Form
            other.Show()
            other.Activate()
            Assert.True(WaitFor(Function() Form.ActiveForm Is other))
            mainForm.SendHotKey(2)
            Assert.Same(mainForm, Form.ActiveForm)
        End Using
        Assert.False(mainForm.PassedOn)
        ' The hotkey selected the whole text "12".
        Assert.Equal(2, text.SelectionLength)
        ' No hotkey has ID 3, so frmMain passes it on.
        mainForm.SendHotKey(3)
        Assert.True(mainForm.PassedOn)

        mainForm.Close()
        Assert.Contains("Cのホットキーを解除(F8, Control)しました。", ReadLog())
        ' Register with throwException True would throw a Win32Exception if the closed form still
        ' held either key.
        For Each key As Keys In {Keys.F7, Keys.Control Or Keys.F8}
            Dim hotKey As New CHotKey(key)
            hotKey.Register(New IntPtr(1), 1, True)
            hotKey.Unregister()
        Next
    End Sub

    <Fact>
    Public Sub ComesToTheFrontWhenIdle()
        WriteIni("[Application]", "LogFilePath=test.log", "AutoActiveWaitTimeSec=1", "[Player_1]", "Caption=A")
        Dim mainForm As New frmMain
        Dim other As New Form
        Try
            mainForm.Show()
            other.Show()
            other.Activate()
            Assert.True(WaitFor(Function() Form.ActiveForm Is other))
            ' The log line can take a few seconds, so the wait is 8000 ms.
            Assert.True(WaitFor(Function() ReadLog().Contains("ウィンドウをアクティブ化しました。"), 8000))
            Assert.Same(mainForm, Form.ActiveForm)
        Finally
            ' The Finally block closes both forms even when an assertion fails.
            mainForm.Close()
            other.Close()
        End Try
    End Sub

End Class
