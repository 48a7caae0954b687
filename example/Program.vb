''' <summary>
''' A caller of EFAST: files two jobs of the form in EFAST.xml through a PrintSpooler and prints each
''' event they raise as a line. Its first argument is the folder for the page images and EFAST.elf.
''' </summary>
Module Program

    Private mySteps As Integer

    Sub Main(ByVal args() As String)
        Dim anOutputPath As String = If(args.Length > 0, args(0), CurDir())
        Dim aSpooler As New PrintSpooler

        aSpooler.StartTheThread()
        Dim aPrintJob As EFASTPrint2007 = NewJob("Return", EFASTPrint2007.ePrintJobType.PrintWithOptions, anOutputPath)
        aPrintJob.ThePrintWithOptionsJobTypePrintImages = True
        aPrintJob.ThePrintWithOptionsJobTypeSaveImages = True
        aPrintJob.TheELFOption = True
        Dim anElfJob As EFASTPrint2007 = NewJob("Amended return", EFASTPrint2007.ePrintJobType.CreateElfJobType, anOutputPath)
        anElfJob.TheAppendELF = True

        For Each aJob As EFASTPrint2007 In {aPrintJob, anElfJob}
            PrintSpooler.AddPrintJobToSpooler(aJob, True)
            aJob.ThePrintJobIsReleased = True
        Next
        ' The first job reports three steps, the second one; a minute at most.
        For i As Integer = 1 To 600
            If mySteps >= 4 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        aSpooler.TerminateThePrintSpooler = True
    End Sub

    Private Function NewJob(ByVal aName As String, ByVal aType As EFASTPrint2007.ePrintJobType, ByVal anOutputPath As String) As EFASTPrint2007
        Dim aJob As New EFASTPrint2007

        aJob.ThePrintJobName = aName
        aJob.ThePrintJobType = aType
        aJob.TheOutputPath = anOutputPath
        AddHandler aJob.PrintJobInQueue, Sub(n, name) Console.WriteLine("PrintJobInQueue: job " & n & " " & name)
        AddHandler aJob.ProcessStatus, Sub(n, name, message, time, outcome)
                                           Console.WriteLine("ProcessStatus: job " & n & " " & name & ", " & outcome.ToString & ": " & message & " (" & time & ")")
                                           Threading.Interlocked.Increment(mySteps)
                                       End Sub
        AddHandler aJob.Message, Sub(n, text) Console.WriteLine("Message: " & n & " " & text)

        Dim aPage As Page = aJob.Pages.Add(1, 1, 1)
        aPage.PageHeader = "Form 1: " & aName
        aPage.Fields(aJob.TheEFAST_DS)("Name").Value = "John Smith"
        aPage.Fields(aJob.TheEFAST_DS)("SSN").Value = "123456789"
        aPage = aJob.Pages.Add(1, 2, 1)
        aPage.Fields(aJob.TheEFAST_DS)("Income").Value = "52000"
        aPage.Fields(aJob.TheEFAST_DS)("Signature").Value = "J. Smith"
        Return aJob
    End Function

End Module
