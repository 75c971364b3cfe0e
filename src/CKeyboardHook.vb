''' <summary>
''' A global low-level keyboard hook: raises KeyboardHook on every key input in the system.
''' </summary>
Public Class CKeyboardHook
    Inherits CWindowHook

    Private Const WH_KEYBOARD_LL As Integer = 13

    Public Event KeyboardHook(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        MyBase.New(WH_KEYBOARD_LL)
    End Sub

    Protected Overrides Sub OnHook()
        RaiseEvent KeyboardHook(Me, EventArgs.Empty)
    End Sub
End Class
