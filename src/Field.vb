''' <summary>
''' One field of a form page, as a row of tblFields describes it. Its box X0,Y0-X1,Y1 is in
''' hundredths of an inch on the page.
''' </summary>
Public Class Field

    Public ReadOnly Property Name() As String
    Public ReadOnly Property Length() As Short
    Public ReadOnly Property Type() As String
    Public ReadOnly Property ElfFieldNumber() As Short
    Public ReadOnly Property X0() As Long
    Public ReadOnly Property Y0() As Long
    Public ReadOnly Property X1() As Long
    Public ReadOnly Property Y1() As Long
    Public ReadOnly Property FontFace() As String
    Public ReadOnly Property FontSize() As Integer

    '--- Starts as the field's fixed data, empty text where it has none.
    Public Property Value() As String

    ''' <summary>
    ''' Format, IsFixed, FieldSeq, InBarcode, DisplayLength and DisplayFormat come with the row and
    ''' nothing reads them.
    ''' </summary>
    Public Sub New(ByVal NewName As String, ByVal NewLength As Short, ByVal NewType As String, ByVal NewFormat As String, ByVal IsFixed As Boolean, _
                   ByVal NewElfFieldNumber As Short, ByVal NewX0 As Long, ByVal NewY0 As Long, ByVal NewX1 As Long, ByVal NewY1 As Long, _
                   ByVal NewFontFace As String, ByVal NewFontSize As Integer, ByVal NewFieldSeq As Integer, ByVal NewInBarcode As Boolean, _
                   ByVal NewDisplayLength As Short, ByVal NewDisplayFormat As String, ByVal NewFixedData As String)
        Name = NewName
        Length = NewLength
        Type = NewType
        ElfFieldNumber = NewElfFieldNumber
        X0 = NewX0
        Y0 = NewY0
        X1 = NewX1
        Y1 = NewY1
        FontFace = NewFontFace
        FontSize = NewFontSize
        Value = NewFixedData
    End Sub

End Class
