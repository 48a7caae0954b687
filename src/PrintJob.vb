' Wraps one EFASTPrint2007 request as a queue entry for the spooler, pairing it with an
' image-compression flag and a cancellation flag. Job number, name and pages are read from the
' wrapped object on each access rather than stored here, so they always reflect its current state.
' The cancellation flag is set by PrintSpooler.CancelPrintJobs while the job waits in the queue,
' and the spooler thread reads it when it dequeues the job.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
<ComClass(PrintJob.ClassId, PrintJob.InterfaceId, PrintJob.EventsId)> _
Public NotInheritable Class PrintJob

#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute registers the class, its interface and its events interface under
    ''' these GUIDs, so changing any of them changes the identity COM clients bind to.
    ''' </summary>
    Public Const ClassId As String = "B95B35E3-2007-4687-B7D2-96837751F979"
    Public Const InterfaceId As String = "546B400E-2007-4bc5-8793-AA5262513AE2"
    Public Const EventsId As String = "78F0CC82-2007-4fde-BF90-996035B198D4"
#End Region

    Private myEFASTPrint2007 As EFASTPrint2007
    Private myCompressImage As Boolean

    Private myIsCancelled As Boolean

    '---------------------------------------------------------------------------------------
    ' Procedure : Public New
    ' DateTime  : 7/2/2007 14:30
    ' Purpose   : This New method is not to be used!
    ' Parms     : None
    ' Return    : 
    ' ReturnType: 
    '---------------------------------------------------------------------------------------
    Public Sub New()

    End Sub

    Public Sub New(ByVal anEFASTPrint2007 As EFASTPrint2007, ByVal CompressImage As Boolean)

        ' Any exception here is caught and discarded, so a failed construction leaves the fields
        ' at their defaults and no error reaches the caller.
        Try
            If anEFASTPrint2007 Is Nothing Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    TraceWrapper.TracePrintCom("anEFASTPrint2007 is nothing.", TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
                End If
            End If
            If anEFASTPrint2007.Pages Is Nothing Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    TraceWrapper.TracePrintCom("anEFASTPrint2007.Pages is nothing.", TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
                End If
            End If

            myCompressImage = CompressImage
            myEFASTPrint2007 = anEFASTPrint2007

            myIsCancelled = False

        Catch ex As Exception

        End Try

    End Sub

    Public Property TheIsCancelled() As Boolean
        Get
            Return myIsCancelled
        End Get
        Set(ByVal Value As Boolean)
            ' CancelPrintJobs writes this while holding the queue lock, and the spooler skips a
            ' dequeued job whose flag is True.
            myIsCancelled = Value
        End Set
    End Property

    Public ReadOnly Property TheJobNumber() As Integer
        Get
            Return myEFASTPrint2007.ThePrintJobNumber
        End Get
    End Property

    Public ReadOnly Property TheCompressImage() As Boolean
        Get
            Return myCompressImage
        End Get
    End Property

    Public ReadOnly Property TheName() As String
        Get
            Return myEFASTPrint2007.ThePrintJobName
        End Get
    End Property

    Public Property TheEFASTPrint2007() As EFASTPrint2007
        Get
            Return myEFASTPrint2007
        End Get
        Set(ByVal Value As EFASTPrint2007)
            myEFASTPrint2007 = Value
        End Set
    End Property

    Public ReadOnly Property ThePages() As Pages
        Get
            Return myEFASTPrint2007.Pages
        End Get
    End Property

End Class
