''' <summary>
''' The pages of one print job in the order they were added, keyed by each page's Key.
''' </summary>
Public Class Pages
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, Page)

    Private myParent As EFASTPrint2007

    Friend Sub New(ByVal aParent As EFASTPrint2007)
        myParent = aParent
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal aPage As Page) As String
        Return aPage.Key
    End Function

    ''' <summary>
    ''' Adds a page of the form to the end of the job. Its PageIndex is its place in the job,
    ''' counted from 1, and its key is "Page" and that index.
    ''' </summary>
    Public Overloads Function Add(ByVal FormID As Short, ByVal PageNumber As Short, ByVal TemplateIndex As Short) As Page
        Dim aPageIndex As Short = CShort(Count + 1)
        Dim aPage As New Page(FormID, PageNumber, myParent, aPageIndex, "Page" & aPageIndex, TemplateIndex)

        Add(aPage)
        Return aPage
    End Function

    ''' <summary>
    ''' False at the first value that is longer than its field's Length, or not numeric in a field
    ''' of Type "N", after raising ProcessStatus for it. Empty values pass.
    ''' </summary>
    Friend Function ValidateFieldData() As Boolean
        For Each aPage As Page In Me
            For Each aField As Field In aPage.Fields(myParent.TheEFAST_DS)
                If Len(aField.Value) > aField.Length _
                OrElse (aField.Type = "N" AndAlso aField.Value <> "" AndAlso Not IsNumeric(aField.Value)) Then
                    myParent.RaiseProcessStatusEvent(myParent.ThePrintJobNumber, myParent.ThePrintJobName, _
                        "Invalid field data on page " & aPage.PageIndex & ", field " & aField.Name, Now.ToString, _
                        EFASTPrint2007.ePrintJobOutcome.InValidFieldData)
                    Return False
                End If
            Next
        Next
        Return True
    End Function

End Class
