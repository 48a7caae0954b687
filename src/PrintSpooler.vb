' Runs one background worker that takes print jobs from a process-wide queue in arrival order and
' files each one according to its job type. Callers add jobs through AddPrintJobToSpooler and can
' mark queued jobs cancelled through CancelPrintJobs; both of these, and the worker's dequeue,
' lock the queue's SyncRoot. The worker polls every 200 ms, waits until each job is released, and
' then dispatches it in PrintFiling, while cancelled jobs are dequeued and dropped.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

<ComClass(PrintSpooler.ClassId, PrintSpooler.InterfaceId, PrintSpooler.EventsId)> _
Public NotInheritable Class PrintSpooler
    Inherits ThreadWrapperClass

#Region "COM GUIDs"
    Public Const ClassId As String = "9914565D-2007-4509-8C20-E951AA223C45"
    Public Const InterfaceId As String = "287E65F6-2007-45ed-B14C-1740FD9BD02A"
    Public Const EventsId As String = "BA52AE30-2007-4957-9C66-8006B761600D"
#End Region

    ''' <summary>
    ''' Because this is Shared, every PrintSpooler instance and the shared entry points use this one
    ''' queue, and every access goes through SyncLock on its SyncRoot.
    ''' </summary>
    Private Shared myPrintJobQueue As New Queue
    Private myPrintSpoolerIsStopped As Boolean = False
    ''' <summary>
    ''' Only GetAPrintJob sets this, and it keeps pointing at the last job taken while the queue is
    ''' empty.
    ''' </summary>
    Private myActivePrintJob As PrintJob
    Private Shared myImageResourcePath As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Instance twin of TheImageResourcePath; COM interop exposes only instance members, so COM
    ''' clients reach the shared field through this property.
    ''' </summary>
    Public Property TheImageResourcePath_() As String
        Get
            Return myImageResourcePath
        End Get
        Set(ByVal Value As String)
            myImageResourcePath = Value
        End Set
    End Property

    Public Shared Property TheImageResourcePath() As String
        Get
            Return myImageResourcePath
        End Get
        Set(ByVal Value As String)
            myImageResourcePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Wraps the request in a PrintJob and queues it, then returns the caller's own
    ''' ThePrintJobNumber, which is the key CancelPrintJobs matches on.
    ''' </summary>
    Public Shared Function AddPrintJobToSpooler(ByVal anEFASTPrint2007 As EFASTPrint2007, ByVal CompressImage As Boolean) As Integer
        AddPrintJob(New PrintJob(anEFASTPrint2007, CompressImage))

        Return anEFASTPrint2007.ThePrintJobNumber
    End Function

    Public Function AddPrintJobToSpooler_(ByVal anEFASTPrint2007 As EFASTPrint2007, ByVal CompressImage As Boolean) As Integer
        Return AddPrintJobToSpooler(anEFASTPrint2007, CompressImage)
    End Function

    ''' <summary>
    ''' The worker reads this only between jobs, so setting it does not interrupt a job in progress,
    ''' including one still waiting to be released.
    ''' </summary>
    Public Property TerminateThePrintSpooler() As Boolean
        Get
            Return myPrintSpoolerIsStopped
        End Get
        Set(ByVal Value As Boolean)
            myPrintSpoolerIsStopped = Value
        End Set
    End Property

    Protected Overrides Sub DoTheThreadWork()
        While True
            If GetAPrintJob() Then
                If myActivePrintJob Is Nothing Then
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        TraceWrapper.TracePrintCom("Active print job is nothing.", TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
                    End If
                ElseIf Not myActivePrintJob.TheIsCancelled Then
                    ' Polls every 10 ms until the owner releases the job; while it waits, the
                    ' worker does not reach the stop check.
                    While Not myActivePrintJob.TheEFASTPrint2007.ThePrintJobIsReleased
                        System.Threading.Thread.Sleep(10)
                    End While
                    If TraceWrapper.DoTrace(TraceLevel.Info) Then
                        TraceWrapper.TracePrintCom("Beginning processing print job '" & myActivePrintJob.TheName, TraceLevel.Info, New StackTrace(True).GetFrame(0).GetMethod.Name)
                    End If
                    ' The Boolean result of PrintFiling is discarded, so failures show only in its
                    ' trace output.
                    PrintFiling(myActivePrintJob.TheJobNumber, myActivePrintJob.TheName, myActivePrintJob.TheCompressImage)
                    If TraceWrapper.DoTrace(TraceLevel.Info) Then
                        TraceWrapper.TracePrintCom("Finished processing print job '" & myActivePrintJob.TheName, TraceLevel.Info, New StackTrace(True).GetFrame(0).GetMethod.Name)
                    End If
                End If
            End If

            If myPrintSpoolerIsStopped Then
                Exit While
            End If

            ' Pause between polls, so at most one job is started per 200 ms cycle even when the
            ' queue is full.
            System.Threading.Thread.Sleep(200)

        End While

        TheThread.Abort()

    End Sub

    Private Function PrintFiling(ByVal theJobNumber As Integer, _
                                 ByVal thePrintJobName As String, _
                                 ByVal CompressImage As Boolean) As Boolean

        Try
            ' Validate print job field values
            If Not myActivePrintJob.TheEFASTPrint2007.Pages.ValidateFieldData Then
                ' A job whose field data fails validation counts as handled: True is returned
                ' without filing and without a status event from this method.
                Return True
            End If

            ' Perform print filing
            With myActivePrintJob.TheEFASTPrint2007
                ' Each recognised type calls a different filing routine on the request object;
                ' invalid and unrecognised types instead raise a status event with outcome
                ' UnableToPrintFiling so the client learns the job was not filed.
                Select Case .ThePrintJobType
                    Case EFASTPrint2007.ePrintJobType.InValidPrintJobType
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            TraceWrapper.TracePrintCom("Invalid print job type for print job '" & myActivePrintJob.TheName & "'", TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
                        End If
                        myActivePrintJob.TheEFASTPrint2007.RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Invalid print job type", Now.ToString(), EFASTPrint2007.ePrintJobOutcome.UnableToPrintFiling)

                    Case EFASTPrint2007.ePrintJobType.PrintOnly
                        If TraceWrapper.DoTrace(TraceLevel.Info) Then
                            TraceWrapper.TracePrintCom("Print only job type for '" & myActivePrintJob.TheName & "'", TraceLevel.Info, New StackTrace(True).GetFrame(0).GetMethod.Name)
                        End If
                        myActivePrintJob.TheEFASTPrint2007.PrintFiling(False, theJobNumber, thePrintJobName, CompressImage)

                    Case EFASTPrint2007.ePrintJobType.PrintWithOptions
                        If TraceWrapper.DoTrace(TraceLevel.Info) Then
                            TraceWrapper.TracePrintCom("Print with options job type for '" & myActivePrintJob.TheName & "'", TraceLevel.Info, New StackTrace(True).GetFrame(0).GetMethod.Name)
                        End If
                        ' Compression comes from the job here rather than from the parameter, but
                        ' DoTheThreadWork passes that same value, so the two agree. The
                        ' print-images, ELF option and save-images settings are read from the
                        ' request.
                        myActivePrintJob.TheEFASTPrint2007.ProcessFiling(myActivePrintJob.TheCompressImage, theJobNumber, thePrintJobName, .ThePrintWithOptionsJobTypePrintImages, .TheELFOption, .ThePrintWithOptionsJobTypeSaveImages)

                    Case EFASTPrint2007.ePrintJobType.CreateElfJobType
                        If TraceWrapper.DoTrace(TraceLevel.Info) Then
                            TraceWrapper.TracePrintCom("Create ELF job type for '" & myActivePrintJob.TheName & "'", TraceLevel.Info, New StackTrace(True).GetFrame(0).GetMethod.Name)
                        End If
                        myActivePrintJob.TheEFASTPrint2007.CreateELF(theJobNumber, .TheAppendELF)

                    Case Else ' ePrintJobType.UnknownJobType
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            TraceWrapper.TracePrintCom("Unknown job type for '" & myActivePrintJob.TheName & "'", TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
                        End If
                        myActivePrintJob.TheEFASTPrint2007.RaiseProcessStatusEvent(theJobNumber, thePrintJobName, "Unknown print job type", Now.ToString(), EFASTPrint2007.ePrintJobOutcome.UnableToPrintFiling)
                End Select
            End With

            ' True means only that no exception was thrown; the filing routines' own results are
            ' not inspected.
            Return True

        Catch ex As Exception
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                TraceWrapper.TracePrintCom("Error in '" & myActivePrintJob.TheName & "' : " & ex.Message, TraceLevel.Warning, New StackTrace(True).GetFrame(0).GetMethod.Name)
            End If
            Return False
        End Try

    End Function

    Private Shared Sub AddPrintJob(ByVal aPrintJob As PrintJob)

        If aPrintJob Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                TraceWrapper.TracePrintCom("Print Job object is nothing (null).", TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
            End If
            Exit Sub
        End If

        ' The in-queue event is raised while the lock is held, so it fires before the worker can
        ' dequeue the job, and a slow handler delays both the worker and other callers waiting on
        ' the lock.
        SyncLock myPrintJobQueue.SyncRoot
            myPrintJobQueue.Enqueue(aPrintJob)
            aPrintJob.TheEFASTPrint2007.RaisePrintJobInQueueEvent(aPrintJob.TheJobNumber, aPrintJob.TheName)
            If TraceWrapper.DoTrace(TraceLevel.Info) Then
                TraceWrapper.TracePrintCom("Added print job '" & aPrintJob.TheName & "' to job queue.", TraceLevel.Info, New StackTrace(True).GetFrame(0).GetMethod.Name)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' When the queue is empty this returns False and leaves myActivePrintJob unchanged; otherwise
    ''' it dequeues the oldest job into that field and returns True. Returning inside SyncLock still
    ''' releases the lock.
    ''' </summary>
    Private Function GetAPrintJob() As Boolean

        SyncLock myPrintJobQueue.SyncRoot
            If myPrintJobQueue.Count = 0 Then
                Return False
            End If

            myActivePrintJob = DirectCast(myPrintJobQueue.Dequeue, PrintJob)
            If TraceWrapper.DoTrace(TraceLevel.Info) Then
                TraceWrapper.TracePrintCom("Retrived print job from queue '" & myActivePrintJob.TheName & "'", TraceLevel.Info, New StackTrace(True).GetFrame(0).GetMethod.Name)
            End If

            Return True
        End SyncLock

    End Function

    Public Function CancelPrintJobs_(ByVal jobNumbersToCancel() As Integer) As Integer()
        Return CancelPrintJobs(jobNumbersToCancel)
    End Function

    ''' <summary>
    ''' Only jobs still in the queue can be cancelled, so the job the worker has already taken is
    ''' not found. Cancelled jobs stay queued and are dropped when they are dequeued.
    ''' </summary>
    Public Shared Function CancelPrintJobs(ByVal jobNumbersToCancel() As Integer) As Integer()
        Dim aPrintJob As PrintJob
        Dim cancelledJobNumbers() As Integer
        Dim cancelledJobNumbersPtr As Integer
        Dim aJobNumberToCancel As Integer

        ' Missing or empty input yields Nothing, and so does input with no queued match, because
        ' the result array is then never allocated.
        If jobNumbersToCancel Is Nothing _
        OrElse jobNumbersToCancel.GetLength(0) = 0 Then
            Return Nothing
        End If

        SyncLock myPrintJobQueue.SyncRoot
            For Each aJobNumberToCancel In jobNumbersToCancel
                ' Make sure the print job is still in the queue to cancel 
                For Each aPrintJob In myPrintJobQueue
                    If aPrintJob.TheJobNumber = aJobNumberToCancel Then
                        aPrintJob.TheIsCancelled = True
                        ' The result grows by one entry per match, and a number repeated in the
                        ' input matches the same job again. For example, a queue holding jobs 5
                        ' and 7 with input {7, 9, 7} returns {7, 7} and raises the cancel event
                        ' twice for job 7.
                        ReDim Preserve cancelledJobNumbers(cancelledJobNumbersPtr)
                        cancelledJobNumbers(cancelledJobNumbersPtr) = aJobNumberToCancel
                        cancelledJobNumbersPtr += 1
                        aPrintJob.TheEFASTPrint2007.RaiseProcessStatusEvent(aJobNumberToCancel, aPrintJob.TheName, "User cancelled", Now.ToString(), EFASTPrint2007.ePrintJobOutcome.PrintJobCancelled)
                        ' Only the first queued job with this number is cancelled.
                        Exit For
                    End If
                Next
            Next
        End SyncLock

        If TraceWrapper.DoTrace(TraceLevel.Info) Then
            TraceWrapper.TracePrintCom("Cancelled print jobs", TraceLevel.Info, New StackTrace(True).GetFrame(0).GetMethod.Name)
        End If

        Return cancelledJobNumbers
    End Function

    Public Overrides Sub StartTheThread()
        Me.TheThread.Start()
    End Sub

End Class
