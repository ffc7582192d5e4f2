' An example of CIPLibrary in use: finds the devices at a broadcast or device address (by default
' the loopback broadcast, where stubs/PlcSimulator answers), describes each, lists its chassis
' modules and downloads its tags.
Module Example
    Sub Main(args As String())
        Dim address = If(args.Length > 0, args(0), "127.255.255.255")
        Dim discovery As New PLCDiscovery()
        Dim devices As New List(Of PLCDevice)
        ' An address ending in ".255" is scanned as a broadcast, collecting every reply; any other
        ' address gets one query, and nothing is added when ScanSingleIP returns Nothing, so the
        ' count can be zero.
        If address.EndsWith(".255") Then
            devices = discovery.ScanBroadcast(address)
        Else
            Dim device = discovery.ScanSingleIP(address)
            If device IsNot Nothing Then devices.Add(device)
        End If
        Console.WriteLine($"{devices.Count} device(s) at {address}")

        For Each device In devices
            Console.WriteLine()
            Console.WriteLine($"{device.IPAddress}  {device.ProductName}, revision {device.Revision}")
            Console.WriteLine($"  {GetVendorName(device.VendorID)}, {GetDeviceType(device.DeviceType)}, {GetPLCFamily(device.ProductName, device.ProductCode, device.DeviceType)}")
            Console.WriteLine($"  {GetProductDetails(device.ProductCode, device.ProductName)}; {GetStateDescription(device.State)}")
            For Each slot In discovery.GetBackplaneModules(device.IPAddress)
                Console.WriteLine($"  Slot {slot.SlotNumber}: {slot.ProductName} ({GetDeviceType(slot.DeviceType)})")
            Next

            ' Using disposes the LogixDevice even when the download throws.
            Using logix As New LogixDevice(device.IPAddress, isStandalone:=IsStandaloneDevice(device))
                Try
                    ' Programs is read only after DownloadDatabase returns; any exception lands in
                    ' the Catch below, so one failing device still lets the loop move on to the
                    ' next.
                    logix.DownloadDatabase()
                    For Each program In logix.Programs
                        Console.WriteLine($"  {program.Name}: {String.Join(", ", program.GetAllTags())}")
                        ' Prints the TagName of each entry from GetExpandedTags.
                        Console.WriteLine($"    expanded: {String.Join(", ", program.GetExpandedTags().Select(Function(t) t.TagName))}")
                    Next
                Catch ex As Exception
                    Console.WriteLine($"  Tags: {ex.Message}")
                End Try
            End Using
        Next
    End Sub
End Module
