''' <summary>
''' The library's error messages: (0) the number, (1) the text.
''' </summary>
Module Errors

    Public ReadOnly CONST_ERROR_10015() As String = {"10015", "Unable to load the fields of the page."}

End Module
