''' <summary>
''' One tag or member as TagExpander lists it.
''' </summary>
Public Class TagInfo
    Public Property TagName As String
    Public Property Scope As String
    Public Property Access As String
    Public Property DataType As String
    Public Property Dimensions As String
End Class
