''' <summary>
''' Tests the lookup helpers that turn identity fields (vendor id, device type, product code,
''' product name and state) into text, and the helper that decides whether a device is standalone.
''' Listed values map to fixed text, and unlisted ones fall back to text built from the number. The
''' family is decided by name prefix first, then by product code, then by device type.
''' </summary>
Public Class PLCHelpersTests
    <Fact>
    Public Sub DescribesAListedDevice()
        Dim device As New PLCDevice With {.ProductName = "1756-L83E/B", .VendorID = 1, .DeviceType = 14, .ProductCode = 152, .State = 3}

        Assert.Equal("Rockwell Automation", GetVendorName(device.VendorID))
        Assert.Equal("Programmable Logic Controller", GetDeviceType(device.DeviceType))
        Assert.Equal("ControlLogix", GetPLCFamily(device.ProductName, device.ProductCode, device.DeviceType))
        Assert.Equal("1756-L83E Processor (10MB/5MB Safety)", GetProductDetails(device.ProductCode, device.ProductName))
        Assert.Equal("Operational", GetStateDescription(device.State))
        Assert.False(IsStandaloneDevice(device))
    End Sub

    <Fact>
    Public Sub UnlistedValuesAndEmptyNamesFallBackToText()
        Assert.Equal("Vendor 1234", GetVendorName(1234))
        Assert.Equal("Device Type 99", GetDeviceType(99))
        ' An unlisted state is printed in hex, so 255 gives 0xFF.
        Assert.Equal("State 0xFF", GetStateDescription(255))
        ' An unlisted code with a name puts the code in brackets after the name; with Nothing,
        ' only the code text remains.
        Assert.Equal("X (Product Code: 500)", GetProductDetails(500, "X"))
        Assert.Equal("Product Code: 500", GetProductDetails(500, Nothing))
        ' A listed code keeps its text whatever the name says.
        Assert.Equal("SLC 5/05 Processor with Ethernet", GetProductDetails(25, "Other"))
        ' With no name and no listed code, device type 12 still gives a category, while 99 gives
        ' the unknown text.
        Assert.Equal("Communication Adapter", GetPLCFamily("", 0, 12))
        Assert.Equal("Unknown Device Type", GetPLCFamily(Nothing, 0, 99))
        Assert.False(IsStandaloneDevice(New PLCDevice With {.ProductName = ""}))
    End Sub

    <Theory>
    <InlineData("2080-LC50-24QWB", 0, 14, "Micro850")>
    <InlineData("2080-XYZ", 0, 14, "Micro800")>
    <InlineData("Ethernet Bridge", 25, 12, "SLC 5/05")>
    <InlineData("Custom CPU", 1, 14, "PLC (Unknown Model)")>
    <InlineData("Custom Valve", 1, 99, "Unknown Device Type")>
    Public Sub FamilyFollowsNamePrefixThenCodeThenDeviceType(name As String, code As Integer, deviceType As Integer, family As String)
        ' InlineData integers are converted to UShort for the helper. The 2080 prefix wins over
        ' code 0, and a name without a known prefix falls back to code 25, then to device type 14
        ' or 99.
        Assert.Equal(family, GetPLCFamily(name, CUShort(code), CUShort(deviceType)))
    End Sub

    <Theory>
    <InlineData("2080-LC30-48QWB", True)>
    <InlineData("1766-L32BWA", True)>
    <InlineData("1789-L60 SoftLogix5800", True)>
    <InlineData("1769-L33ER/A", False)>
    <InlineData("softlogix", False)>
    Public Sub StandaloneControllersAreMicroAndSoftLogix(name As String, standalone As Boolean)
        ' Names starting with 2080, 1766 or 1789 count as standalone; the bare lower-case
        ' "softlogix" does not.
        Assert.Equal(standalone, IsStandaloneDevice(New PLCDevice With {.ProductName = name}))
    End Sub
End Class
