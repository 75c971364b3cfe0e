''' <summary>
''' Bringing a window to the front, and the input hooks that tell of idle time.
''' </summary>
Public Class WindowTests

    <Fact>
    Public Sub ActivationWindowRetriesUntilTheFormIsActive()
        Dim target As New Form
        Dim other As New Form
        Try
            target.Show()
            other.Show()
            other.Activate()
            Assert.True(WaitFor(Function() Form.ActiveForm Is other))
            Dim activation As New CActivationWindow
            Assert.InRange(activation.ActivationWindow(target, 3), 0, 3)
            Assert.Same(target, Form.ActiveForm)

            ' Where no try succeeds (the stand-in's foreground window never changes), below 0.
            activation.AutoActiveType = CActivationWindow.EAutoActiveType.ForegroundWindow
            other.Activate()
            Assert.True(WaitFor(Function() Form.ActiveForm Is other))
            Assert.True(activation.ActivationWindow(target, 1) < 0)
        Finally
            target.Close()
            other.Close()
        End Try
    End Sub

    <Fact>
    Public Sub KeyboardHookRaisesItsEventForEachInput()
        Dim hook As New CKeyboardHook
        Dim count As Integer = 0
        AddHandler hook.KeyboardHook, Sub(sender, e) count += 1
        hook.SetWindowHook()
        Try
            ' The call Windows makes: the delegate handed to SetWindowsHookEx, through a native pointer.
            Dim proc As [Delegate] = CType(GetType(CWindowHook).GetField("mHookProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(hook), [Delegate])
            Dim native As [Delegate] = Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(proc), proc.GetType())
            native.DynamicInvoke(0, New IntPtr(&H100), IntPtr.Zero)
            Assert.Equal(1, count)
            ' A negative code is only passed on.
            native.DynamicInvoke(-1, New IntPtr(&H100), IntPtr.Zero)
            Assert.Equal(1, count)
        Finally
            hook.UnhookWindowHook()
        End Try
    End Sub

End Class
