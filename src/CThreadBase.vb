' Runs a subclass's Action on a background thread and reports its lifecycle through events. Start
' builds and starts the thread, or keeps a live one. ActionBackground raises the started and log
' events, runs Action, turns exceptions into log or error events, and raises ThreadStopped on
' every exit. Stop only sets the flag that StopFlag exposes, while Final aborts the thread.
' Dispose calls Final once.
Imports System.Threading
Imports System.Net.Sockets

Public MustInherit Class CThreadBase
    Implements IDisposable

    Public Class MessageEventArgs
        Inherits EventArgs

        Private mMessage As String

        Public Sub New(ByVal message As String)
            MyBase.New()
            Me.mMessage = message
        End Sub

        Public Property Message() As String
            Get
                Return Me.mMessage
            End Get
            Set(ByVal Value As String)
                Me.mMessage = Value
            End Set
        End Property
    End Class

    Public Event ThreadStarted(ByVal sender As Object, ByVal e As EventArgs)

    Protected Overridable Sub OnThreadStarted(ByVal e As EventArgs)
        RaiseEvent ThreadStarted(Me, e)
    End Sub

    Public Event ThreadStopped(ByVal sender As Object, ByVal e As EventArgs)

    Protected Overridable Sub OnThreadStopped(ByVal e As EventArgs)
        RaiseEvent ThreadStopped(Me, e)
    End Sub

    Public Event ThreadLog(ByVal sender As Object, ByVal e As MessageEventArgs)

    Protected Overridable Sub OnThreadLog(ByVal e As MessageEventArgs)
        RaiseEvent ThreadLog(Me, e)
    End Sub

    Public Event ThreadError(ByVal sender As Object, ByVal e As MessageEventArgs)

    Protected Overridable Sub OnThreadError(ByVal e As MessageEventArgs)
        RaiseEvent ThreadError(Me, e)
    End Sub

    Private mThread As Thread = Nothing
    ''' <summary>
    ''' Cleared by Start and set by Stop; the worker can read it only through StopFlag.
    ''' </summary>
    Private mStopFlag As Boolean = False

    Protected MustOverride Sub Action()

    Public ReadOnly Property IsRunning() As Boolean
        Get
            ' Before the first Start and after Final the field is Nothing, so this reports False.
            If Me.mThread Is Nothing Then
                Return False
            End If
            If Me.mThread.IsAlive Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property StopFlag() As Boolean
        Get
            Return Me.mStopFlag
        End Get
    End Property

    Public Function Start() As Boolean
        Try
            If Not Me.mThread Is Nothing Then
                If Me.mThread.IsAlive Then
                    ' A Stop that the running thread has not yet seen is taken back.
                    Me.mStopFlag = False
                    Return True
                Else
                    ' A finished thread cannot be started again, so it is dropped and a fresh one
                    ' is built below.
                    Me.mThread = Nothing
                End If
            End If

            Me.mStopFlag = False
            Me.mThread = New Thread(AddressOf Me.ActionBackground)
            ' A background thread does not keep the process alive when the other threads exit.
            Me.mThread.IsBackground = True
            Me.mThread.Start()
            Return True
        Catch ex As Exception
            ' A failed start is reported through ThreadError, and the caller gets False instead of
            ' an exception.
            RaiseEvent ThreadError(Me, New MessageEventArgs("スレッドの開始でエラーが発生しました。" & ex.Message))
            Return False
        End Try
    End Function

    Public Overridable Sub [Stop]()
        Me.mStopFlag = True
    End Sub

    Public Overridable Sub Final()
        If Me.mThread Is Nothing Then
            Exit Sub
        End If
        Dim targetThread As Thread = Me.mThread
        ' The field is cleared before the abort, so IsRunning is False and a later Start builds a
        ' new thread even while the old one is still unwinding.
        Me.mThread = Nothing
        If targetThread.IsAlive Then
            targetThread.Abort()
        End If
    End Sub

    Private Sub ActionBackground()
        RaiseEvent ThreadStarted(Me, New EventArgs())
        RaiseEvent ThreadLog(Me, New MessageEventArgs( _
            "スレッドを開始しました。"))
        Try
            Me.Action()
        Catch ex_abort As ThreadAbortException
            RaiseEvent ThreadLog(Me, New MessageEventArgs( _
                "ThreadAbortExceptionによりスレッドを終了します。"))
            ' Without this, the abort would be raised again at the end of this Catch; with it, the
            ' thread ends normally after the Finally.
            Thread.ResetAbort()
        Catch ex_socket As SocketException
            ' A socket exception is logged as an ordinary end rather than raised as ThreadError.
            RaiseEvent ThreadLog(Me, New MessageEventArgs( _
                "SocketExceptionによりスレッドを終了します。"))
        Catch ex As Exception
            RaiseEvent ThreadError(Me, New MessageEventArgs( _
                String.Format("スレッドでエラーが発生しました。{0}", ex.Message)))
        Finally
            ' A Finally runs on every path out of the Try, so each ThreadStarted is followed by
            ' ThreadStopped.
            RaiseEvent ThreadStopped(Me, New EventArgs())
            RaiseEvent ThreadLog(Me, New MessageEventArgs( _
                "スレッドを終了しました。"))
        End Try
    End Sub

    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Final runs only on the first call, and the disposing argument is not consulted, so both
        ' paths do the same work.
        If Not Me.disposedValue Then
            Me.Final()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
