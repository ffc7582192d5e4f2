''' <summary>
''' Exercises PLCDiscovery against the devices of the shared Simulator collection on loopback
''' addresses: broadcast scan, range scan, a single-address identity query and backplane listing.
''' The constructor subscribes to StatusUpdate and DeviceDiscovered, so each test can check the
''' messages and devices raised alongside the returned lists. xUnit builds a new instance per test,
''' so both lists start empty.
''' </summary>
<Collection("Simulator")>
Public Class DiscoveryTests
    ''' <summary>An address in the loopback range where nothing listens.</summary>
    Private Const SILENT_ADDRESS As String = "127.0.0.9"

    ''' <summary>
    ''' Short timeouts keep the waits on addresses where nothing answers brief.
    ''' </summary>
    Private ReadOnly _discovery As New PLCDiscovery With {.BroadcastTimeout = 500, .ReceiveTimeout = 100}
    Private ReadOnly _messages As New List(Of String)
    Private ReadOnly _discovered As New List(Of PLCDevice)

    Public Sub New()
        AddHandler _discovery.StatusUpdate, Sub(sender, e) _messages.Add(e.Message)
        AddHandler _discovery.DeviceDiscovered, Sub(sender, e) _discovered.Add(e.Device)
    End Sub

    <Fact>
    Public Sub BroadcastFindsEveryDeviceOnce()
        Dim devices = _discovery.ScanBroadcast(PlcSimulator.BROADCAST_ADDRESS)

        Assert.Equal({"127.0.0.1", "127.0.0.2", "127.0.0.3", "127.0.0.5"}, devices.Select(Function(d) d.IPAddress).Order())
        ' DeviceDiscovered fires once per returned device, in the same order as the returned list.
        Assert.Equal(devices, _discovered)
        Assert.Contains("Found PLC at 127.0.0.3: 2080-LC50-24QWB", _messages)
    End Sub

    <Fact>
    Public Sub BroadcastToAMalformedAddressReportsAnError()
        ' An octet above 255 gives an empty list and exactly one error status message, not an
        ' exception.
        Assert.Empty(_discovery.ScanBroadcast("300.1.2.3"))
        Assert.StartsWith("Error scanning 300.1.2.3:", Assert.Single(_messages))
    End Sub

    <Fact>
    Public Sub RangeScanFindsTheDevicesInIt()
        Dim devices = _discovery.ScanIPRange("127.0.0.1", "127.0.0.4")

        ' Here the range results come back in ascending address order without sorting, and only
        ' addresses that answered are included.
        Assert.Equal({"127.0.0.1", "127.0.0.2", "127.0.0.3"}, devices.Select(Function(d) d.IPAddress))
        Assert.Equal(3, _discovered.Count)
    End Sub

    <Fact>
    Public Sub SingleAddressGivesItsIdentityOrNothing()
        Dim adapter = _discovery.ScanSingleIP("127.0.0.2")

        Assert.Equal(("1734-AENTR/B", 44818, 1US, 12US, 125US, "6.01", 1090519555UI, CByte(3)),
                     (adapter.ProductName, adapter.Port, adapter.VendorID, adapter.DeviceType, adapter.ProductCode, adapter.Revision, adapter.Serial, adapter.State))
        ' A short name makes a reply shorter than 75 bytes.
        Assert.Equal("1794-AENT", _discovery.ScanSingleIP("127.0.0.5").ProductName)
        ' An address with nothing listening gives Nothing rather than throwing.
        Assert.Null(_discovery.ScanSingleIP(SILENT_ADDRESS))
    End Sub

    <Fact>
    Public Sub BackplaneListsTheFilledSlots()
        Dim modules = _discovery.GetBackplaneModules("127.0.0.1")

        ' Slot 3 does not appear, so empty slots are left out of the list; the first entry is slot
        ' 0.
        Assert.Equal({0, 1, 2, 4}, modules.Select(Function(m) CInt(m.SlotNumber)))
        Dim controller = modules.First()
        Assert.Equal(("1756-L83E/B", 14US, 152US, "33.11", 1610612993UI), (controller.ProductName, controller.DeviceType, controller.ProductCode, controller.Revision, controller.SerialNumber))
        Assert.Equal("1756-IB16/A", modules(1).ProductName)
    End Sub

    <Fact>
    Public Sub BackplaneOfAnAddressWithNoDeviceIsEmpty()
        Assert.Empty(_discovery.GetBackplaneModules(SILENT_ADDRESS))
        ' The failure is reported as one StatusUpdate message plus an empty list.
        Assert.StartsWith("Error:", Assert.Single(_messages))
    End Sub
End Class
