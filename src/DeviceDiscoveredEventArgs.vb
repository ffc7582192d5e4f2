''' <summary>
''' Carries a discovered PLCDevice to DeviceDiscovered handlers; the constructor sets it once, and
''' the Device property only reads it.
''' </summary>
Public Class DeviceDiscoveredEventArgs
    Inherits EventArgs
    
    Private _Device As PLCDevice
    
    Public ReadOnly Property Device() As PLCDevice
        Get
            Return _Device
        End Get
    End Property

    Public Sub New(ByVal device As PLCDevice)
        _Device = device
    End Sub
End Class
