''' <summary>
''' The fields of one page in the order they were added, with a key value pair for each field: the
''' key is the field's name.
''' </summary>
Public Class Fields
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, Field)

    '--- The page is not kept: nothing reads it back.
    Public Sub New(ByVal aPage As Page)
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal aField As Field) As String
        Return aField.Name
    End Function

End Class
