Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' A global hotkey: a key with its modifiers (Control, Shift, Alt) carried in the Keys value. Once
''' registered, the window gets WM_HOTKEY with the ID in WParam whenever the key is pressed.
''' </summary>
Public Class CHotKey

#Region "Win32 API"
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function RegisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As Integer, ByVal vk As Integer) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UnregisterHotKey(ByVal hWnd As IntPtr, ByVal id As Integer) As Boolean
    End Function

    Private Const MOD_ALT As Integer = &H1
    Private Const MOD_CONTROL As Integer = &H2
    Private Const MOD_SHIFT As Integer = &H4
#End Region

#Region "変数"
    Private mKey As Keys
    Private mWindowHandle As IntPtr = IntPtr.Zero
    Private mID As Integer = 0
#End Region

#Region "プロパティ"
    Public ReadOnly Property Key() As Keys
        Get
            Return mKey
        End Get
    End Property

    ''' <summary>0 while the key is not registered.</summary>
    Public ReadOnly Property ID() As Integer
        Get
            Return mID
        End Get
    End Property
#End Region

    Public Sub New(ByVal key As Keys)
        mKey = key
    End Sub

    ''' <summary>
    ''' Registers the key for the window under the ID. Where Windows refuses it (the key is taken,
    ''' or the window already uses the ID), throwException True throws; otherwise ID stays 0.
    ''' </summary>
    Public Sub Register(ByVal windowHandle As IntPtr, ByVal id As Integer, ByVal throwException As Boolean)
        Dim modifiers As Integer = 0
        If (mKey And Keys.Alt) = Keys.Alt Then modifiers = modifiers Or MOD_ALT
        If (mKey And Keys.Control) = Keys.Control Then modifiers = modifiers Or MOD_CONTROL
        If (mKey And Keys.Shift) = Keys.Shift Then modifiers = modifiers Or MOD_SHIFT

        If RegisterHotKey(windowHandle, id, modifiers, CInt(mKey And Keys.KeyCode)) Then
            mWindowHandle = windowHandle
            mID = id
        ElseIf throwException Then
            Throw New Win32Exception()
        End If
    End Sub

    Public Sub Unregister()
        Dim result As Boolean = UnregisterHotKey(mWindowHandle, mID)
        mID = 0
        If Not result Then
            Throw New Win32Exception()
        End If
    End Sub

End Class
