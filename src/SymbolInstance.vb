''' <summary>
''' One entry of a controller's symbol listing: instance, name, type code and dimensions.
''' </summary>
Public Class SymbolInstance
    Public Property InstanceId As UInteger
    Public Property SymbolName As String
    ''' <summary>Type code: an atomic code in the low byte, or TYPE_STRUCT plus a template id in the low 12 bits.</summary>
    Public Property SymbolType As UShort
    Public Property ArrayDimension1 As UInteger
    Public Property ArrayDimension2 As UInteger
    Public Property ArrayDimension3 As UInteger

    Public ReadOnly Property IsStructure As Boolean
        Get
            Return (SymbolType And TYPE_STRUCT) <> 0
        End Get
    End Property

    ''' <summary>Template instance ID for a structure (0 if not structure).</summary>
    Public ReadOnly Property TemplateInstanceId As UShort
        Get
            Return If(IsStructure, CUShort(SymbolType And &HFFF), 0US)
        End Get
    End Property

    Public ReadOnly Property IsArray As Boolean
        Get
            Return ArrayDimension1 > 0
        End Get
    End Property

    ''' <summary>Logix type name, e.g. "DINT", or "UDT_1234" for a structure.</summary>
    Public ReadOnly Property DataTypeName As String
        Get
            Return GetDataTypeName(SymbolType)
        End Get
    End Property

    ''' <summary>Dimensions as "10", "3,4" or "2,3,4"; empty when not an array.</summary>
    Public ReadOnly Property DimensionsString As String
        Get
            If Not IsArray Then Return ""
            Dim dims As New List(Of UInteger) From {ArrayDimension1}
            If ArrayDimension2 > 0 Then dims.Add(ArrayDimension2)
            If ArrayDimension3 > 0 Then dims.Add(ArrayDimension3)
            Return String.Join(",", dims)
        End Get
    End Property
End Class
