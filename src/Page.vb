' Represents one page of a form for printing and exposes it to COM clients. The Friend constructor
' fixes the form ID and page number. The field list is filled lazily on the first Fields access:
' it queries the tblFields table of the given DataSet for rows matching both values and builds a
' Field for each row. The Loaded flag is the state shared by the Fields property and Load_Fields.
' It stops a second load, and it lets Load_Fields add to the collection through the property
' without starting another load. Header, footer, tray, occurrence and index values are plain
' properties set by callers.
Imports Microsoft.VisualBasic

''' <summary>
''' The three GUID constants below identify the COM class, its interface and its event interface;
''' changing them breaks existing COM registrations.
''' </summary>
<ComClass(Page.ClassId, Page.InterfaceId, Page.EventsId)> _
Public Class Page

    Public Const ClassId As String = "0C367D6B-2007-47ef-A8DA-A8DD0CCDA796"
    Public Const InterfaceId As String = "8EE79A5A-2007-4ae7-9EC7-FB6B1C04953F"
    Public Const EventsId As String = "0E90A29C-2007-4c94-AB1B-1AA4C06B99D0"

    ''' <summary>
    ''' Holds the DataSet last passed to Load_Fields; it is kept even when the load then fails.
    ''' </summary>
    Private myEFAST_DS As DataSet

    '--- Contains a key value pair for each clsField within the clsPage.
    Private _Fields As New Fields(Me)

    '--- Number of clsPage out of clsPage object.
    Private _intPageNumber As Short

    '--- ID of the EFAST/1 Form.
    Private _intFormID As Short

    '--- Name of the EFAST/1 Form.
    Private _strFormName As String
    '--- Will be set to the form title.
    Private _strPageHeader As String
    '--- Will be set to the footer for the form. While in the schedule layout, this will be footer for the form and page.
    Private _strPageFooter As String

    Private _Key As String
    Private _Parent As EFASTPrint2007
    '--- Form occurence for the specific pages in the Eform Schedule( Usually zero if not an EForm Schedule.
    Private _intSchedule_Occurrence As Short
    Private _intPage_Occurrence As Short
    Private _intPageIndex As Short
    Private _blnLoaded As Boolean
    Private _intDBID As Integer
    Private _intTemplateIndex As Short
    Private _sPrinterTray As String

    ''' <summary>
    ''' COM creation needs a public constructor without arguments; a page built this way has form ID
    ''' and page number zero, so its field query only matches rows with those values.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Set only by the Friend constructor; together with FormID it forms the row filter in
    ''' Load_Fields.
    ''' </summary>
    Public ReadOnly Property PageNumber() As Short
        Get
            Return _intPageNumber
        End Get
    End Property

    Public ReadOnly Property FormID() As Short
        Get

            Return _intFormID

        End Get
    End Property

    ''' <summary>
    ''' Fields are read from the dataset only on the first call that loads them. Later calls return
    ''' the cached collection and ignore aDS.
    ''' </summary>
    Public ReadOnly Property Fields(ByVal aDS As DataSet) As Fields
        Get
            ' Load_Fields sets the flag before adding rows, so its own calls back into this
            ' property land here and get the same collection.
            If Loaded() Then
                Return _Fields
            Else
                If aDS Is Nothing Then
                    If DoTrace(TraceLevel.Error) Then
                        TracePrintCom("DA trace error: DS is nothing", TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
                    End If

                End If
                ' A successful load marks the page loaded; a failure inside Load_Fields reaches
                ' the caller of this property as an exception after the collection has been
                ' cleared.
                If Load_Fields(Me.FormID, Me.PageNumber, aDS) Then
                    _blnLoaded = True
                    Return _Fields
                Else
                    _blnLoaded = False
                    Parent.RaiseMessage(CONST_ERROR_10015)
                    Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, CONST_ERROR_10015(1), Now.ToString, EFASTPrint2007.ePrintJobOutcome.UnabletoLoadFieldsClass)
                    If DoTrace(TraceLevel.Error) Then
                        TracePrintCom("Unable to load fields.", TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
                    End If

                End If
            End If
        End Get
    End Property


    Public Property PageHeader() As String
        Get
            Return _strPageHeader
        End Get
        Set(ByVal Value As String)
            _strPageHeader = Value
        End Set
    End Property

    Public Property PageFooter() As String
        Get
            Return _strPageFooter
        End Get
        Set(ByVal Value As String)
            _strPageFooter = Value
        End Set
    End Property

    Public Property PrinterTray() As String
        Get
            Return _sPrinterTray
        End Get
        Set(ByVal Value As String)
            _sPrinterTray = Value
        End Set
    End Property
    Friend Property FormName() As String
        Get
            Return _strFormName
        End Get
        Set(ByVal Value As String)
            _strFormName = Value
        End Set
    End Property

    Friend Property Schedule_Occurrence() As Short
        Get
            Return _intSchedule_Occurrence
        End Get
        Set(ByVal Value As Short)
            _intSchedule_Occurrence = Value
        End Set
    End Property


    Friend Property Page_Occurrence() As Short
        Get
            Return _intPage_Occurrence
        End Get
        Set(ByVal Value As Short)
            _intPage_Occurrence = Value
        End Set
    End Property

    Friend Property PageIndex() As Short
        Get
            Return _intPageIndex
        End Get
        Set(ByVal Value As Short)
            _intPageIndex = Value
        End Set
    End Property
    Friend Property [Key]() As String
        Get
            Return _Key
        End Get
        Set(ByVal Value As String)
            _Key = Value
        End Set
    End Property

    Friend Property Parent() As EFASTPrint2007
        Get
            Return _Parent
        End Get
        Set(ByVal Value As EFASTPrint2007)
            Try
                _Parent = Value

            Catch ex As Exception
                Parent.RaiseProcessStatusEvent(Parent.ThePrintJobNumber, Parent.ThePrintJobName, "Parent of Fields class is not of type EFASTPrint2007", Now.ToString, EFASTPrint2007.ePrintJobOutcome.InValidParentForFieldsClass)
                If DoTrace(TraceLevel.Error) Then
                    TracePrintCom("Unable to get parent of the page.", TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
                End If
            End Try
        End Set
    End Property

    Friend Property TemplateIndex() As Short
        Get
            Return _intTemplateIndex
        End Get
        Set(ByVal Value As Short)
            _intTemplateIndex = Value
        End Set
    End Property
    ''' <summary>
    ''' True from the start of a load attempt until that attempt fails; written only by Fields and
    ''' Load_Fields.
    ''' </summary>
    Friend ReadOnly Property Loaded() As Boolean
        Get
            Return _blnLoaded
        End Get
    End Property
#End Region


    Private Function Load_Fields(ByVal FormID As Short, ByVal PageNumber As Short, ByVal aDS As DataSet) As Boolean

        Dim myRow As DataRow
        Dim myRows() As DataRow
        Try
            ' A missing DataSet is only traced here; the actual failure comes at the Tables lookup
            ' below.
            If aDS Is Nothing Then
                If DoTrace(TraceLevel.Error) Then
                    TracePrintCom("DA trace error: DS is nothing", TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
                End If

            End If

            myEFAST_DS = aDS
            ' Must be set before the loop: each Add goes through the Fields property, which would
            ' otherwise call Load_Fields again and recurse without end.
            _blnLoaded = True
            ' Builds a filter such as FormID = 3 and Page = 2; both values are numbers, so no
            ' quoting is needed.
            myRows = myEFAST_DS.Tables("tblFields").Select("FormID = " & FormID & " and Page = " & PageNumber)
            For Each myRow In myRows
                ' The fifth argument is True when the FixedData cell holds non-empty text, and the
                ' same cell is passed again as the last argument; each CType throws on a null or
                ' unconvertible cell, which sends control to the Catch block.
                Fields(myEFAST_DS).Add( _
                    New Field( _
                    CType(myRow("FieldName"), String), _
                    CType(myRow("Length"), Short), _
                    CType(myRow("Type"), String), _
                    CType(myRow("Format"), String), _
                    Not myRow("FixedData") = "", _
                    CType(myRow("ElfFieldNumber"), Short), _
                    CType(myRow("X0"), Long), _
                    CType(myRow("Y0"), Long), _
                    CType(myRow("X1"), Long), _
                    CType(myRow("Y1"), Long), _
                    CType(myRow("FontFace"), String), _
                    CType(myRow("FontSize"), Integer), _
                    CType(myRow("FieldSeq"), Integer), _
                    CType(myRow("InBarcode"), Boolean), _
                    CType(myRow("DisplayLength"), Short), _
                    CType(myRow("DisplayFormat"), String), _
                    CType(myRow("FixedData"), String)) _
                    )
            Next
            ' Also reached when no row matches, leaving an empty collection that still counts as
            ' loaded.
            Return True
        Catch ex As Exception
            ' A missing dataset or a null or mistyped cell in any column ends up here. The fields
            ' added before that row are dropped and the page is not loaded, so the next access to
            ' Fields loads it again. The error is traced and rethrown.
            _Fields.Clear()
            _blnLoaded = False
            If DoTrace(TraceLevel.Error) Then
                TracePrintCom("Unable to load fields: " & ex.Message, TraceLevel.Error, New StackTrace(True).GetFrame(0).GetMethod.Name)
            End If
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Fixes the page's identity; the field list starts unloaded and is read on the first Fields
    ''' access.
    ''' </summary>
    Friend Sub New(ByVal NewFormID As Short, ByVal NewPageNumber As Short, ByVal NewParent As EFASTPrint2007, ByVal NewPageIndex As Short, ByVal NewKey As String, ByVal NewTemplateIndex As Short)
        _intFormID = NewFormID
        _intPageNumber = NewPageNumber
        _Parent = NewParent
        _intPageIndex = NewPageIndex
        _Key = NewKey
        _intTemplateIndex = NewTemplateIndex
    End Sub
End Class
