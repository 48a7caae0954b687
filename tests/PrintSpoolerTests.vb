' The spooler's queue is shared, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test runs its own PrintSpooler thread, stopped when the test ends, and jobs of the form
''' in src/EFAST.xml whose events it records as "JobNumber Outcome Message".
''' </summary>
Public Class PrintSpoolerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test builds its own spooler and stops it in Dispose, but jobs are queued through
    ''' AddPrintJobToSpooler on the type rather than on this instance.
    ''' </summary>
    Private mySpooler As New PrintSpooler
    ''' <summary>
    ''' A random folder name per test keeps one test's EFAST.elf and page images away from
    ''' another's, which the tests that expect no EFAST.elf rely on.
    ''' </summary>
    Private myOutputPath As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' Event handlers add to this list while the test thread reads it, so Record and Events lock
    ''' the list itself.
    ''' </summary>
    Private myEvents As New List(Of String)

    Public Sub New()
        ' The folder must exist first, since StreamWriter and Bitmap.Save do not create folders.
        IO.Directory.CreateDirectory(myOutputPath)
        mySpooler.StartTheThread()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag does not end the thread at once; TerminateEndsTheThreadAfterThePassInHand shows
        ' the pass in hand runs to its end. Join waits up to 10 s, and the folder is deleted even
        ' if it times out.
        mySpooler.TerminateThePrintSpooler = True
        mySpooler.TheThread.Join(10000)
        IO.Directory.Delete(myOutputPath, True)
    End Sub

    ''' <summary>
    ''' Two pages of form 1 on template 1. The name "Job" plus the number is unique in the process
    ''' because numbers come from a shared counter.
    ''' </summary>
    Private Function NewJob(ByVal aType As ePrintJobType) As EFASTPrint2007
        Dim aJob As New EFASTPrint2007
        aJob.ThePrintJobName = "Job" & aJob.ThePrintJobNumber
        aJob.ThePrintJobType = aType
        aJob.TheOutputPath = myOutputPath
        aJob.Pages.Add(1, 1, 1).PageHeader = "Form 1"
        aJob.Pages.Add(1, 2, 1)
        ' The " InQueue " marker lets Events drop these, so it keeps only ProcessStatus lines such
        ' as "7 FilingStepFinished ELF file written".
        AddHandler aJob.PrintJobInQueue, Sub(n, name) Record(n & " InQueue " & name)
        AddHandler aJob.ProcessStatus, Sub(n, name, m, t, o) Record(n & " " & o.ToString & " " & m)
        Return aJob
    End Function

    Private Sub Record(ByVal anEvent As String)
        SyncLock myEvents
            myEvents.Add(anEvent)
        End SyncLock
    End Sub

    Private Function Events(ByVal aJob As EFASTPrint2007) As List(Of String)
        SyncLock myEvents
            ' Matching the number plus a space keeps job 1 from taking job 12's events, since "12
            ' ..." does not start with "1 ". The result is a copy made under the lock.
            Return myEvents.FindAll(Function(e) e.StartsWith(aJob.ThePrintJobNumber & " ") AndAlso Not e.Contains(" InQueue "))
        End SyncLock
    End Function

    ''' <summary>
    ''' The second argument is the one the image theory sets to choose PNG over BMP. Release False
    ''' leaves the job queued but held, so the jobs behind it wait.
    ''' </summary>
    Private Sub Queue(ByVal aJob As EFASTPrint2007, Optional ByVal Release As Boolean = True)
        PrintSpooler.AddPrintJobToSpooler(aJob, True)
        aJob.ThePrintJobIsReleased = Release
    End Sub

    ' Waits up to 20 s for the job's status events to number count, and returns them.
    Private Function WaitFor(ByVal aJob As EFASTPrint2007, ByVal count As Integer) As List(Of String)
        ' Polls every 20 ms and gives up after 20 s, so a missing event fails the caller's
        ' assertion instead of hanging.
        Dim aWatch As Stopwatch = Stopwatch.StartNew
        While Events(aJob).Count < count AndAlso aWatch.ElapsedMilliseconds < 20000
            Threading.Thread.Sleep(20)
        End While
        Return Events(aJob)
    End Function

    ''' <summary>
    ''' ReadAllLines throws on a missing file, so tests that expect no file use File.Exists instead.
    ''' </summary>
    Private Function Elf() As String()
        Return IO.File.ReadAllLines(IO.Path.Combine(myOutputPath, "EFAST.elf"))
    End Function

    ''' <summary>
    ''' Waiting for the one status event keeps the next ElfJob from starting before this job's write
    ''' is done.
    ''' </summary>
    Private Function ElfJob(ByVal Append As Boolean) As EFASTPrint2007
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.CreateElfJobType)
        aJob.TheAppendELF = Append
        Queue(aJob)
        WaitFor(aJob, 1)
        Return aJob
    End Function

    <Fact>
    Public Sub AQueuedJobReportsItsNumber()
        ' This type only reports "Invalid print job type", so it serves as a job with no filing,
        ' here and as the blocker below.
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.InValidPrintJobType)

        Assert.Equal(aJob.ThePrintJobNumber, mySpooler.AddPrintJobToSpooler_(aJob, False))
        ' Nothing waits here, so the InQueue event must already be recorded when
        ' AddPrintJobToSpooler_ returns.
        Assert.Contains(aJob.ThePrintJobNumber & " InQueue " & aJob.ThePrintJobName, myEvents)
        ' Released so the spooler's thread is not left holding it when Dispose stops it.
        aJob.ThePrintJobIsReleased = True
    End Sub

    <Fact>
    Public Sub ACancelledJobIsReportedAndSkipped()
        Dim aBlocker As EFASTPrint2007 = NewJob(ePrintJobType.InValidPrintJobType)
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.CreateElfJobType)
        Dim aLast As EFASTPrint2007 = NewJob(ePrintJobType.InValidPrintJobType)

        ' While aBlocker is held, aJob and aLast stay queued, so the cancel reaches aJob before it
        ' runs.
        Queue(aBlocker, False)
        Queue(aJob)
        Queue(aLast)
        ' Only aJob's number comes back; an empty list of numbers gives Nothing.
        Assert.Equal(New Integer() {aJob.ThePrintJobNumber}, mySpooler.CancelPrintJobs_(New Integer() {aJob.ThePrintJobNumber}))
        Assert.Null(PrintSpooler.CancelPrintJobs(New Integer() {}))
        aBlocker.ThePrintJobIsReleased = True
        ' aLast was queued after aJob, so once aLast reports, aJob has been passed.
        WaitFor(aLast, 1)
        Assert.Equal(New String() {aJob.ThePrintJobNumber & " PrintJobCancelled User cancelled"}, Events(aJob))
        Assert.False(IO.File.Exists(IO.Path.Combine(myOutputPath, "EFAST.elf")))
    End Sub

    <Fact>
    Public Sub JobsRunInQueueOrderOnceReleased()
        Dim aFirst As EFASTPrint2007 = NewJob(ePrintJobType.InValidPrintJobType)
        Dim aSecond As EFASTPrint2007 = NewJob(ePrintJobType.InValidPrintJobType)

        Queue(aFirst, False)
        Queue(aSecond)
        ' 500 ms is longer than the 200 ms the spooler waits between looks, so aSecond would have
        ' run by now had it not waited on aFirst.
        Threading.Thread.Sleep(500)
        Assert.Empty(Events(aSecond))
        aFirst.ThePrintJobIsReleased = True
        WaitFor(aSecond, 1)
        ' Positions in the full log prove aFirst reported before aSecond.
        Assert.True(myEvents.IndexOf(Events(aFirst)(0)) < myEvents.IndexOf(Events(aSecond)(0)))
    End Sub

    <Fact>
    Public Sub PrintOnlyPrintsAPdfPageForEachPage()
        Dim aPdfPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' One second back, so a file written within the same second as the start still counts by
        ' its timestamp.
        Dim aStart As Date = Now.AddSeconds(-1)
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.PrintOnly)
        Dim aPdf As String = ""

        Queue(aJob)
        Assert.Equal(New String() {aJob.ThePrintJobNumber & " FilingStepFinished Pages printed"}, WaitFor(aJob, 1))
        ' The printer stand-in writes the PDF a moment after the job is printed.
        Dim aWatch As Stopwatch = Stopwatch.StartNew
        ' Only text that holds the %%EOF trailer ends the loop, so a partly written file is read
        ' again.
        While Not aPdf.Contains("%%EOF") AndAlso aWatch.ElapsedMilliseconds < 30000
            Threading.Thread.Sleep(200)
            For Each aFile As String In IO.Directory.GetFiles(aPdfPath, "*.pdf")
                ' Code page 28591 maps each byte to one character, so the binary parts of the PDF
                ' cannot break the text search.
                If IO.File.GetLastWriteTime(aFile) >= aStart Then aPdf = IO.File.ReadAllText(aFile, Text.Encoding.GetEncoding(28591))
            Next
        End While
        ' The \b keeps "/Pages" from matching, so two matches mean one PDF page for each of the
        ' job's two pages.
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(aPdf, "/Type\s*/Page\b").Count)
    End Sub

    <Theory>
    <InlineData(True, ".png")>
    <InlineData(False, ".bmp")>
    Public Sub PrintWithOptionsSavesImagesAndWritesTheElf(ByVal Compress As Boolean, ByVal Extension As String)
        ' PrintImages stays False, so only the image step and the ELF step run, giving two
        ' FilingStepFinished events.
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.PrintWithOptions)

        aJob.ThePrintWithOptionsJobTypeSaveImages = True
        aJob.TheELFOption = True
        aJob.Pages(0).Fields(aJob.TheEFAST_DS)("Name").Value = "John Smith"
        PrintSpooler.AddPrintJobToSpooler(aJob, Compress)
        aJob.ThePrintJobIsReleased = True
        Assert.Equal(2, WaitFor(aJob, 2).FindAll(Function(e) e.Contains(" FilingStepFinished ")).Count)
        ' Page images are named JobNumber_PageIndex, with PageIndex counted from 1.
        Using aPage As New Bitmap(IO.Path.Combine(myOutputPath, aJob.ThePrintJobNumber & "_1" & Extension))
            Assert.Equal(New Size(850, 1100), aPage.Size)
            Assert.Equal(If(Compress, Imaging.ImageFormat.Png, Imaging.ImageFormat.Bmp), aPage.RawFormat)
            ' The name is drawn in its box, X0,Y0-X1,Y1 = 100,150-500,180, and nowhere below it.
            Assert.True(HasInk(aPage, New Rectangle(100, 150, 400, 30)))
            Assert.False(HasInk(aPage, New Rectangle(100, 300, 400, 30)))
        End Using
        Assert.True(IO.File.Exists(IO.Path.Combine(myOutputPath, aJob.ThePrintJobNumber & "_2" & Extension)))
        Assert.Equal(aJob.ThePrintJobNumber & " " & aJob.ThePrintJobName, Elf()(0))
    End Sub

    ''' <summary>
    ''' Right is Left plus Width and both loops include it. Box (100,150,400,30) covers x 100 to 500
    ''' and y 150 to 180. A pixel darker than brightness 0.5 counts as ink.
    ''' </summary>
    Private Function HasInk(ByVal anImage As Bitmap, ByVal aBox As Rectangle) As Boolean
        For x As Integer = aBox.Left To aBox.Right
            For y As Integer = aBox.Top To aBox.Bottom
                If anImage.GetPixel(x, y).GetBrightness < 0.5 Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub CreateElfWritesEachFieldPaddedToItsLength()
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.CreateElfJobType)

        aJob.Pages(0).Fields(aJob.TheEFAST_DS)("Name").Value = "John Smith"
        aJob.Pages(0).Fields(aJob.TheEFAST_DS)("SSN").Value = "123456789"
        Queue(aJob)
        Assert.Equal(New String() {aJob.ThePrintJobNumber & " FilingStepFinished ELF file written"}, WaitFor(aJob, 1))
        ' After the header comes one line per field: Name padded to 30, the 9-digit SSN unchanged
        ' at Length 9, TaxYear's fixed 2007, then page 2's empty fields as 10 and 20 spaces.
        Assert.Equal(New String() {aJob.ThePrintJobNumber & " " & aJob.ThePrintJobName, _
            "101 " & "John Smith".PadRight(30), "102 123456789", "103 2007", "201 " & Space(10), "202 " & Space(20)}, Elf())
    End Sub

    <Fact>
    Public Sub CreateElfAppendsOnlyWhenAsked()
        Dim aFirst As EFASTPrint2007 = ElfJob(False)
        Dim aSecond As EFASTPrint2007 = ElfJob(True)

        ' Each job writes six lines, a header and five fields. Appending gives 12, with the second
        ' header at index 6.
        Assert.Equal(12, Elf().Length)
        Assert.Equal(aFirst.ThePrintJobNumber & " " & aFirst.ThePrintJobName, Elf()(0))
        Assert.Equal(aSecond.ThePrintJobNumber & " " & aSecond.ThePrintJobName, Elf()(6))
        Dim aThird As EFASTPrint2007 = ElfJob(False)
        ' The third job does not append, so it replaces the file with its own six lines.
        Assert.Equal(6, Elf().Length)
        Assert.Equal(aThird.ThePrintJobNumber & " " & aThird.ThePrintJobName, Elf()(0))
    End Sub

    <Fact>
    Public Sub AValueLongerThanItsFieldFilesNothing()
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.CreateElfJobType)

        ' 31 characters is one past Name's Length of 30. The job fails validation, so no EFAST.elf
        ' is written.
        aJob.Pages(0).Fields(aJob.TheEFAST_DS)("Name").Value = New String("x"c, 31)
        Queue(aJob)
        Assert.Equal(New String() {aJob.ThePrintJobNumber & " InValidFieldData Invalid field data on page 1, field Name"}, WaitFor(aJob, 1))
        Assert.False(IO.File.Exists(IO.Path.Combine(myOutputPath, "EFAST.elf")))
    End Sub

    <Fact>
    Public Sub ANumericFieldTakesOnlyNumbers()
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.CreateElfJobType)

        ' Income is Type "N", and "12a" is not numeric.
        aJob.Pages(1).Fields(aJob.TheEFAST_DS)("Income").Value = "12a"
        Queue(aJob)
        Assert.Equal(New String() {aJob.ThePrintJobNumber & " InValidFieldData Invalid field data on page 2, field Income"}, WaitFor(aJob, 1))
    End Sub

    <Fact>
    Public Sub InvalidAndUnknownJobTypesAreReported()
        Dim anInvalid As EFASTPrint2007 = NewJob(ePrintJobType.InValidPrintJobType)
        Dim anUnknown As EFASTPrint2007 = NewJob(ePrintJobType.UnknownJobType)

        Queue(anInvalid)
        Queue(anUnknown)
        Assert.Equal(New String() {anInvalid.ThePrintJobNumber & " UnableToPrintFiling Invalid print job type"}, WaitFor(anInvalid, 1))
        Assert.Equal(New String() {anUnknown.ThePrintJobNumber & " UnableToPrintFiling Unknown print job type"}, WaitFor(anUnknown, 1))
    End Sub

    <Fact>
    Public Sub TerminateEndsTheThreadAfterThePassInHand()
        Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.InValidPrintJobType)

        Queue(aJob, False)
        ' Long enough for the spooler to have taken the job: it looks every 200 ms.
        Threading.Thread.Sleep(500)
        mySpooler.TerminateThePrintSpooler = True
        ' The thread is still alive 300 ms after the flag because the job it took is not released.
        Assert.False(mySpooler.TheThread.Join(300))
        aJob.ThePrintJobIsReleased = True
        Assert.True(mySpooler.TheThread.Join(5000))
        ' The pass ends with the job's single status event.
        Assert.Single(Events(aJob))
    End Sub

    <Fact>
    Public Sub APageLoadsTheFieldsOfItsFormAndPage()
        Dim aJob As New EFASTPrint2007
        Dim aFields As Fields = aJob.Pages.Add(1, 2, 1).Fields(aJob.TheEFAST_DS)

        Assert.Equal(New String() {"Income", "Signature"}, aFields.Select(Function(f) f.Name))
        ' A load that fails on a mistyped cell, TaxYear's Length, keeps no field, and the next
        ' access loads the page again.
        Dim aPage As Page = aJob.Pages.Add(1, 1, 1)
        ' Copy gives the bad value a separate DataSet, so the job's own data stays sound. Row 2 is
        ' TaxYear's row.
        Dim aBrokenDS = aJob.TheEFAST_DS.Copy
        aBrokenDS.Tables("tblFields").Rows(2)("Length") = "x"
        Assert.ThrowsAny(Of Exception)(Function() aPage.Fields(aBrokenDS))
        ' After the failed load, the next access with the sound DataSet loads the page's fields.
        Assert.Equal("2007", aPage.Fields(aJob.TheEFAST_DS)("TaxYear").Value)
    End Sub

    <Fact>
    Public Sub FormsDataAndTemplatesComeFromTheImageResourcePath()
        ' The path is shared, so it is restored in Finally; otherwise later tests would read this
        ' folder.
        Dim aSaved As String = PrintSpooler.TheImageResourcePath

        IO.File.WriteAllText(IO.Path.Combine(myOutputPath, "EFAST.xml"), _
            IO.File.ReadAllText(IO.Path.Combine(aSaved, "EFAST.xml")).Replace("Signature", "Initials"))
        mySpooler.TheImageResourcePath_ = myOutputPath
        Try
            ' The constructor reads EFAST.xml from the current path, so only a job built after the
            ' change has Initials.
            Dim aJob As EFASTPrint2007 = NewJob(ePrintJobType.PrintWithOptions)
            Assert.NotNull(aJob.Pages(1).Fields(aJob.TheEFAST_DS)("Initials"))
            ' No Template1.png stands in that folder, so the page images cannot be drawn.
            aJob.ThePrintWithOptionsJobTypeSaveImages = True
            Queue(aJob)
            ' Image.FromFile throws inside PrintFiling, which reports the failure as
            ' UnableToPrintFiling.
            Assert.Contains(" UnableToPrintFiling ", WaitFor(aJob, 1)(0))
        Finally
            PrintSpooler.TheImageResourcePath = aSaved
        End Try
    End Sub

End Class
