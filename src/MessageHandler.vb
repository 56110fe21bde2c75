Option Compare Text

Imports System.Windows.Forms
Imports System.Threading
Imports log4net

''' <summary>
''' Runs a hidden window on its own thread and raises EventSignaled when that window receives
''' WM_CLOSE. The event fires on the message-loop thread, not on the creator's thread.
''' </summary>
Public Class MessageHandler
    Private Const WM_CLOSE As Integer = &H10

    Public Event EventSignaled()

    Private Class MessageWindow
        Inherits Form

        Private messageHandler As MessageHandler

        Public Sub New(ByVal parent As MessageHandler)
            messageHandler = parent
            Me.ShowIcon = False
            Me.ShowInTaskbar = False
            ' The form is never shown, so its window is made here, on the message-loop thread.
            Me.CreateHandle()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            If m.Msg = WM_CLOSE Then
                messageHandler.SignalEvent()
            End If
            MyBase.WndProc(m)
        End Sub
    End Class

    Private Shared Instance As MessageHandler
    Private WithEvents window As MessageWindow
    Private Shared m_window As MessageWindow
    Private Shared execThread As Thread
    Private Shared mre As New ManualResetEvent(False)

    Public Sub New()
        ' This must be set before Start, because the new thread reads the shared Instance to build
        ' the window.
        Instance = Me
        Start()
    End Sub

    Private Shared Sub ThreadSub()

        ' Create a new Message window.
        m_window = New MessageWindow(Instance)

        ' Return control to the caller (likely the main thread)
        ' This ensure the hidden window is created before
        ' the Start() function returns and the caller
        ' then attempts to send a message to our window.
        mre.Set()

        ' Process the message queue. This blocks until
        ' the message queue is exhausted.
        Application.Run()


    End Sub

    Friend Sub SignalEvent()
        RaiseEvent EventSignaled()
    End Sub

    Private Sub Start()
        execThread = New Thread(AddressOf ThreadSub)

        execThread.Name = "MessageEvents message loop"
        ' A background thread, so the message loop never keeps the process alive after Main
        ' returns.
        execThread.IsBackground = True
        execThread.Start()

        ' Blocks until the window exists, so a WM_CLOSE sent right after construction has a
        ' target.
        mre.WaitOne()

    End Sub

End Class
