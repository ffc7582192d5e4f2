''' <summary>
''' The identity of the module in one chassis slot.
''' </summary>
Public Class ModuleInfo
    Public Property SlotNumber As Byte
    Public Property VendorID As UShort
    Public Property DeviceType As UShort
    Public Property ProductCode As UShort
    ''' <summary>Major.minor, e.g. "20.11".</summary>
    Public Property Revision As String
    Public Property Status As UShort
    Public Property SerialNumber As UInteger
    ''' <summary>Empty when the slot gave no identity.</summary>
    Public Property ProductName As String
End Class
