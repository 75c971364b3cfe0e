''' <summary>
''' A global low-level mouse hook: raises MouseHook on every mouse input in the system.
''' </summary>
Public Class CMouseHook
    Inherits CWindowHook

    Private Const WH_MOUSE_LL As Integer = 14

    Public Event MouseHook(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        MyBase.New(WH_MOUSE_LL)
    End Sub

    Protected Overrides Sub OnHook()
        RaiseEvent MouseHook(Me, EventArgs.Empty)
    End Sub
End Class
