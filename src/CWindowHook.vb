Imports System.Runtime.InteropServices

''' <summary>
''' A global low-level input hook (SetWindowsHookEx) of the type given by the derived class, which
''' is told of each input through OnHook.
''' </summary>
Public MustInherit Class CWindowHook

#Region "Win32 API"
    Private Delegate Function HookProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowsHookEx(ByVal idHook As Integer, ByVal lpfn As HookProc, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UnhookWindowsHookEx(ByVal hhk As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function CallNextHookEx(ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function
#End Region

#Region "変数"
    Private mHookType As Integer
    ''' <summary>Kept here so that the delegate lives as long as the hook.</summary>
    Private mHookProc As HookProc
    Private mHook As IntPtr = IntPtr.Zero
#End Region

    Protected Sub New(ByVal hookType As Integer)
        mHookType = hookType
        mHookProc = AddressOf HookCallback
    End Sub

    Protected MustOverride Sub OnHook()

    Public Sub SetWindowHook()
        mHook = SetWindowsHookEx(mHookType, mHookProc, Marshal.GetHINSTANCE(GetType(CWindowHook).Module), 0)
    End Sub

    ''' <summary>Removes the hook; does nothing where none is set.</summary>
    Public Sub UnhookWindowHook()
        If mHook = IntPtr.Zero Then
            Return
        End If
        UnhookWindowsHookEx(mHook)
        mHook = IntPtr.Zero
    End Sub

    Private Function HookCallback(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        ' A negative code must be passed on untouched.
        If nCode >= 0 Then
            OnHook()
        End If
        Return CallNextHookEx(mHook, nCode, wParam, lParam)
    End Function

End Class
