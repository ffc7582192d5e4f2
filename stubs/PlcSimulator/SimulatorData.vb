' Stand-in for EtherNet/IP devices and chassis, for running CIPLibrary here: the shape of its
' data file (devices.json), read with System.Text.Json.

Public Class SimulatorData
    Public Property Devices As New List(Of SimDevice)
    ''' <summary>Structure layouts, shared by every controller.</summary>
    Public Property Templates As New List(Of SimTemplate)
End Class

''' <summary>A module in a chassis slot, or the identity of a device itself.</summary>
Public Class SimModule
    Public Property Slot As Byte
    Public Property VendorId As UShort
    Public Property DeviceType As UShort
    Public Property ProductCode As UShort
    ''' <summary>Major.minor, e.g. "33.11".</summary>
    Public Property Revision As String
    Public Property Status As UShort
    Public Property Serial As UInteger
    Public Property Name As String
    Public Property State As Byte
    ''' <summary>Tags of the module when it is a controller; Nothing for any other module.</summary>
    Public Property Controller As SimController
End Class

''' <summary>A device at its own loopback address; its Slots are reached by routing.</summary>
Public Class SimDevice
    Inherits SimModule
    Public Property Address As String
    Public Property Slots As New List(Of SimModule)
End Class

Public Class SimController
    ''' <summary>Instance id of the first controller-scope symbol; the others follow it in order.</summary>
    Public Property FirstInstance As Integer = 1
    Public Property Tags As New List(Of SimTag)
    Public Property Programs As New List(Of SimProgram)
End Class

Public Class SimProgram
    Public Property Name As String
    Public Property Tags As New List(Of SimTag)
End Class

''' <summary>A tag, or a member of a structure layout.</summary>
Public Class SimTag
    Public Property Name As String
    ''' <summary>An atomic type (CIPConstants' TYPE_ names), a template name, or a code as "0x1068".</summary>
    Public Property Type As String
    Public Property Dims As New List(Of UInteger)
    ''' <summary>Members only: byte offset, and the bit number of a BOOL.</summary>
    Public Property Offset As UInteger
    Public Property Bit As UShort
End Class

Public Class SimTemplate
    Public Property Id As UShort
    Public Property Name As String
    Public Property Size As UShort
    ''' <summary>A built-in type (such as TIMER) whose definition the controller refuses to read.</summary>
    Public Property Predefined As Boolean
    Public Property Members As New List(Of SimTag)
End Class
