''' <summary>
''' A print job of form pages. The caller adds the pages, fills their fields, sets the job type and
''' options, queues the job on the PrintSpooler and releases it; the spooler's thread then files it
''' and the job reports through its events. The three GUIDs give the class a fixed COM identity.
''' </summary>
<ComClass(EFASTPrint2007.ClassId, EFASTPrint2007.InterfaceId, EFASTPrint2007.EventsId)> _
Public Class EFASTPrint2007

#Region "COM GUIDs"
    Public Const ClassId As String = "F556492B-2007-45a3-A3E2-D1830184F0E6"
    Public Const InterfaceId As String = "C8737A5F-2007-4ab6-9704-C1419066AFB9"
    Public Const EventsId As String = "9FC0563A-2007-46b3-BEE0-891570FF8CDF"
#End Region

    Public Enum ePrintJobType
        InValidPrintJobType
        PrintOnly
        PrintWithOptions
        CreateElfJobType
        UnknownJobType
    End Enum

    Public Enum ePrintJobOutcome
        UnabletoLoadFieldsClass
        InValidParentForFieldsClass
        UnableToPrintFiling
        PrintJobCancelled
        InValidFieldData
        FilingStepFinished
    End Enum

    Public Event PrintJobInQueue(ByVal JobNumber As Integer, ByVal JobName As String)
    Public Event ProcessStatus(ByVal JobNumber As Integer, ByVal JobName As String, ByVal Message As String, ByVal TimeStamp As String, ByVal Outcome As ePrintJobOutcome)
    Public Event Message(ByVal Number As Integer, ByVal Text As String)

    '--- The last job number given out, in this process.
    Private Shared myLastPrintJobNumber As Integer

    Private myEFAST_DS As New DataSet
    Private myPages As Pages

    ''' <summary>
    ''' Takes the next job number and reads the forms data from EFAST.xml in
    ''' PrintSpooler.TheImageResourcePath.
    ''' </summary>
    Public Sub New()
        ThePrintJobNumber = System.Threading.Interlocked.Increment(myLastPrintJobNumber)
        myEFAST_DS.ReadXml(System.IO.Path.Combine(PrintSpooler.TheImageResourcePath, "EFAST.xml"))
        myPages = New Pages(Me)
    End Sub

#Region "Properties"

    Public ReadOnly Property ThePrintJobNumber() As Integer
    Public Property ThePrintJobName() As String
    Public Property ThePrintJobType() As ePrintJobType
    Public Property ThePrintJobIsReleased() As Boolean
    Public Property ThePrintWithOptionsJobTypePrintImages() As Boolean
    Public Property ThePrintWithOptionsJobTypeSaveImages() As Boolean
    '--- With PrintWithOptions: write the ELF file too.
    Public Property TheELFOption() As Boolean
    Public Property TheAppendELF() As Boolean
    '--- The folder for saved page images and the ELF file.
    Public Property TheOutputPath() As String = CurDir()

    Public ReadOnly Property TheEFAST_DS() As DataSet
        Get
            Return myEFAST_DS
        End Get
    End Property

    Public ReadOnly Property Pages() As Pages
        Get
            Return myPages
        End Get
    End Property

#End Region

    Friend Sub RaisePrintJobInQueueEvent(ByVal JobNumber As Integer, ByVal JobName As String)
        RaiseEvent PrintJobInQueue(JobNumber, JobName)
    End Sub

    Friend Sub RaiseProcessStatusEvent(ByVal JobNumber As Integer, ByVal JobName As String, ByVal Message As String, ByVal TimeStamp As String, ByVal Outcome As ePrintJobOutcome)
        RaiseEvent ProcessStatus(JobNumber, JobName, Message, TimeStamp, Outcome)
    End Sub

    Friend Sub RaiseMessage(ByVal aMessage() As String)
        RaiseEvent Message(aMessage(0), aMessage(1))
    End Sub

    ''' <summary>
    ''' Prints the pages on the default printer, or with SaveImages saves each page as the image
    ''' JobNumber_PageIndex in TheOutputPath: PNG when CompressImage, else BMP.
    ''' </summary>
    Friend Function PrintFiling(ByVal SaveImages As Boolean, ByVal JobNumber As Integer, ByVal JobName As String, ByVal CompressImage As Boolean) As Boolean
        Try
            If SaveImages Then
                For Each aPage As Page In Pages
                    Using anImage As Bitmap = DrawPage(aPage)
                        anImage.Save(System.IO.Path.Combine(TheOutputPath, JobNumber & "_" & aPage.PageIndex & If(CompressImage, ".png", ".bmp")), _
                                     If(CompressImage, Imaging.ImageFormat.Png, Imaging.ImageFormat.Bmp))
                    End Using
                Next
            Else
                Using aDocument As New Printing.PrintDocument
                    Dim aPageIndex As Integer = 0

                    aDocument.DocumentName = JobName
                    aDocument.DefaultPageSettings.PaperSize = New Printing.PaperSize("Letter", 850, 1100)
                    AddHandler aDocument.QueryPageSettings, _
                        Sub(sender As Object, e As Printing.QueryPageSettingsEventArgs)
                            For Each aSource As Printing.PaperSource In aDocument.PrinterSettings.PaperSources
                                If aSource.SourceName = Pages(aPageIndex).PrinterTray Then e.PageSettings.PaperSource = aSource
                            Next
                        End Sub
                    AddHandler aDocument.PrintPage, _
                        Sub(sender As Object, e As Printing.PrintPageEventArgs)
                            Using anImage As Bitmap = DrawPage(Pages(aPageIndex))
                                e.Graphics.DrawImage(anImage, 0, 0, 850, 1100)
                            End Using
                            aPageIndex += 1
                            e.HasMorePages = aPageIndex < Pages.Count
                        End Sub
                    aDocument.Print()
                End Using
            End If
            RaiseProcessStatusEvent(JobNumber, JobName, If(SaveImages, "Page images saved", "Pages printed"), Now.ToString, ePrintJobOutcome.FilingStepFinished)
            Return True
        Catch ex As Exception
            RaiseProcessStatusEvent(JobNumber, JobName, ex.Message, Now.ToString, ePrintJobOutcome.UnableToPrintFiling)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws a page as an 850 x 1100 image at 100 dots an inch, so that one dot is a hundredth of
    ''' an inch: the template, the header at the top, each field's value in its box, the footer at
    ''' the bottom.
    ''' </summary>
    Private Function DrawPage(ByVal aPage As Page) As Bitmap
        Dim anImage As New Bitmap(850, 1100)

        anImage.SetResolution(100, 100)
        Using aGraphics As Graphics = Graphics.FromImage(anImage), _
              aTemplate As Image = Image.FromFile(System.IO.Path.Combine(PrintSpooler.TheImageResourcePath, "Template" & aPage.TemplateIndex & ".png")), _
              aFont As New Font(FontFamily.GenericSansSerif, 10)
            aGraphics.DrawImage(aTemplate, 0, 0, 850, 1100)
            aGraphics.DrawString(aPage.PageHeader, aFont, Brushes.Black, 50, 20)
            aGraphics.DrawString(aPage.PageFooter, aFont, Brushes.Black, 50, 1060)
            For Each aField As Field In aPage.Fields(myEFAST_DS)
                Using aFieldFont As New Font(aField.FontFace, aField.FontSize)
                    aGraphics.DrawString(aField.Value, aFieldFont, Brushes.Black, New RectangleF(aField.X0, aField.Y0, aField.X1 - aField.X0, aField.Y1 - aField.Y0))
                End Using
            Next
        End Using
        Return anImage
    End Function

    ''' <summary>
    ''' Does each step that the options ask for; False when any of them failed.
    ''' </summary>
    Friend Function ProcessFiling(ByVal CompressImage As Boolean, ByVal JobNumber As Integer, ByVal JobName As String, ByVal PrintImages As Boolean, ByVal ELFOption As Boolean, ByVal SaveImages As Boolean) As Boolean
        Dim aResult As Boolean = True

        If PrintImages Then aResult = PrintFiling(False, JobNumber, JobName, CompressImage)
        If SaveImages Then aResult = PrintFiling(True, JobNumber, JobName, CompressImage) And aResult
        If ELFOption Then aResult = CreateELF(JobNumber, TheAppendELF) And aResult
        Return aResult
    End Function

    ''' <summary>
    ''' Writes EFAST.elf in TheOutputPath, or appends to it: a line with the job's number and name,
    ''' then a line per field, in page and field order, of its ElfFieldNumber and its Value padded
    ''' with spaces, or cut, to its Length.
    ''' </summary>
    Friend Function CreateELF(ByVal JobNumber As Integer, ByVal AppendELF As Boolean) As Boolean
        Try
            Using aWriter As New System.IO.StreamWriter(System.IO.Path.Combine(TheOutputPath, "EFAST.elf"), AppendELF)
                aWriter.WriteLine(JobNumber & " " & ThePrintJobName)
                For Each aPage As Page In Pages
                    For Each aField As Field In aPage.Fields(myEFAST_DS)
                        aWriter.WriteLine(aField.ElfFieldNumber & " " & LSet(aField.Value, aField.Length))
                    Next
                Next
            End Using
            RaiseProcessStatusEvent(JobNumber, ThePrintJobName, "ELF file written", Now.ToString, ePrintJobOutcome.FilingStepFinished)
            Return True
        Catch ex As Exception
            RaiseProcessStatusEvent(JobNumber, ThePrintJobName, ex.Message, Now.ToString, ePrintJobOutcome.UnableToPrintFiling)
            Return False
        End Try
    End Function

End Class
