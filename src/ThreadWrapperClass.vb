''' <summary>
''' Base of a class that does its work on a thread of its own. The thread is a background thread,
''' so it does not keep the calling program alive.
''' </summary>
Public MustInherit Class ThreadWrapperClass

    Private myThread As System.Threading.Thread

    Public Sub New()
        myThread = New System.Threading.Thread(AddressOf DoTheThreadWork)
        myThread.IsBackground = True
    End Sub

    Public ReadOnly Property TheThread() As System.Threading.Thread
        Get
            Return myThread
        End Get
    End Property

    Protected MustOverride Sub DoTheThreadWork()

    Public Overridable Sub StartTheThread()
        myThread.Start()
    End Sub

End Class
