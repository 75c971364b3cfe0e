Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Brings a form to the front, trying again until it is the active form.
''' </summary>
Public Class CActivationWindow

    ''' <summary>The way the window is brought to the front.</summary>
    Public Enum EAutoActiveType
        ''' <summary>Form.Activate</summary>
        Activate = 0
        ''' <summary>SetForegroundWindow (Win32)</summary>
        ForegroundWindow = 1
    End Enum

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>How long one try waits for the window system to make the form active.</summary>
    Private Const TRY_WAIT_MSEC As Integer = 200

    Public Property AutoActiveType As EAutoActiveType = EAutoActiveType.Activate

    ''' <summary>
    ''' Returns 0 where the first try made the form the active one, the number of retries where a
    ''' later try did, and -1 where none of the 1 + retryCount tries did.
    ''' </summary>
    Public Function ActivationWindow(ByVal form As Form, ByVal retryCount As Integer) As Integer
        For retry As Integer = 0 To retryCount
            If AutoActiveType = EAutoActiveType.ForegroundWindow Then
                SetForegroundWindow(form.Handle)
            Else
                form.Activate()
            End If

            ' The activation reaches the form through its message queue.
            Dim tryStopwatch As Stopwatch = Stopwatch.StartNew()
            Do
                Application.DoEvents()
                If form Is Form.ActiveForm Then
                    Return retry
                End If
                Thread.Sleep(10)
            Loop While tryStopwatch.ElapsedMilliseconds < TRY_WAIT_MSEC
        Next

        Return -1
    End Function

End Class
