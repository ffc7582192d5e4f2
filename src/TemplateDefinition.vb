''' <summary>
''' A structure (UDT) layout read from a controller's Template object or taken from BuiltInTemplates.
''' </summary>
Public Class TemplateDefinition
    Public Property TemplateInstanceId As UShort
    Public Property TemplateName As String
    Public Property TemplateHandle As UShort
    Public Property MemberCount As UShort
    Public Property StructureSize As UShort
    ''' <summary>Size of the member definition in bytes.</summary>
    Public Property DefinitionSize As UInteger
    ''' <summary>True when the controller refuses to read the definition (built-in types such as TIMER).</summary>
    Public Property IsPredefined As Boolean
    Public Property Members As New List(Of TemplateMember)
End Class

''' <summary>
''' One member of a structure layout.
''' </summary>
Public Class TemplateMember
    Public Property MemberName As String
    ''' <summary>Type code; TemplateParser keeps the 0x2000 array flag in it.</summary>
    Public Property MemberType As UShort
    Public Property Offset As UInteger
    Public Property ArrayDimension1 As UInteger
    Public Property ArrayDimension2 As UInteger
    Public Property ArrayDimension3 As UInteger

    Public ReadOnly Property IsStructure As Boolean
        Get
            Return (MemberType And TYPE_STRUCT) <> 0
        End Get
    End Property

    ''' <summary>Template instance ID of a structure member (0 if not structure).</summary>
    Public ReadOnly Property NestedTemplateId As UShort
        Get
            Return If(IsStructure, CUShort(MemberType And &HFFF), 0US)
        End Get
    End Property

    Public ReadOnly Property DataTypeName As String
        Get
            Return GetDataTypeName(MemberType)
        End Get
    End Property
End Class
