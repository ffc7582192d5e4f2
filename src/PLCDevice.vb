''' <summary>
''' One EtherNet/IP device as its ListIdentity reply describes it.
''' </summary>
Public Class PLCDevice
    ''' <summary>Address the reply came from; empty when the reply was rejected.</summary>
    Public Property IPAddress As String
    Public Property Port As Integer
    Public Property VendorID As UShort
    Public Property DeviceType As UShort
    Public Property ProductCode As UShort
    ''' <summary>Major.minor, e.g. "20.11".</summary>
    Public Property Revision As String
    Public Property Serial As UInteger
    Public Property ProductName As String
    Public Property State As Byte
End Class
