''' <summary>
''' Helper functions for identifying PLC types and device information
''' </summary>
Public Module PLCHelpers

    ''' <summary>
    ''' Gets the vendor name from a vendor ID
    ''' </summary>
    ''' <param name="vendorId">The vendor ID</param>
    ''' <returns>The vendor name</returns>
    Public Function GetVendorName(vendorId As UShort) As String
        Select Case vendorId
            Case 1 : Return "Rockwell Automation"
            Case 2 : Return "Wago"
            Case 5 : Return "Schneider Electric"
            Case 8 : Return "Molex"
            Case 40 : Return "Omron"
            Case 48 : Return "Turck"
            Case 50 : Return "Real Time Automation"
            Case 57 : Return "Pepperl + Fuchs"
            Case 71 : Return "Weidmuller"
            Case 76 : Return "Festo"
            Case 96 : Return "Beckhoff"
            Case 109 : Return "Siemens"
            Case 283 : Return "Hilscher"
            Case 356 : Return "Softing"
            Case 734 : Return "Emerson"
            Case 850 : Return "Yaskawa"
            ' Unlisted IDs never throw and never give an empty string. They come back as text such
            ' as "Vendor 1234".
            Case Else : Return $"Vendor {vendorId}"
        End Select
    End Function

    ''' <summary>
    ''' Gets the device type name
    ''' </summary>
    ''' <param name="deviceType">The device type ID</param>
    ''' <returns>The device type description</returns>
    Public Function GetDeviceType(deviceType As UShort) As String
        Select Case deviceType
            Case 0 : Return "Generic Device"
            Case 6 : Return "I/O Adapter"
            Case 7 : Return "Discrete I/O"
            Case 8 : Return "Analog I/O"
            Case 10 : Return "Position Controller"
            Case 12 : Return "Communications Adapter"
            Case 14 : Return "Programmable Logic Controller"
            Case 28 : Return "Safety Device"
            Case 29 : Return "AC/DC Drive"
            Case 30 : Return "CIP Motion Drive"
            Case 43 : Return "Process Control Device"
            ' Unlisted types follow the same fallback, so 99 gives "Device Type 99".
            Case Else : Return $"Device Type {deviceType}"
        End Select
    End Function

    ''' <summary>
    ''' Identifies the PLC family based on product code and name
    ''' </summary>
    ''' <param name="productName">The product name from CIP</param>
    ''' <param name="productCode">The product code from CIP</param>
    ''' <param name="deviceType">The device type (14 = PLC)</param>
    ''' <returns>The identified PLC family name</returns>
    Public Function GetPLCFamily(productName As String, productCode As UShort, deviceType As UShort) As String
        ' Null and empty names are handled alike here and never reach the prefix checks, which
        ' would fail on Nothing.
        If String.IsNullOrEmpty(productName) Then
            ' If no product name, try to identify by device type
            If deviceType = 14 Then ' PLC device type
                Return "PLC (Unknown Model)"
            ElseIf deviceType = 12 Then ' Communication adapter
                Return "Communication Adapter"
            ElseIf deviceType = 7 Then ' Discrete I/O
                Return "Discrete I/O Module"
            ElseIf deviceType = 29 Then ' Drive
                Return "Drive"
            End If
            Return "Unknown Device Type"
        End If

        ' Rockwell Automation (Vendor ID = 1) PLC families
        If productName.StartsWith("1756-") Then
            Return "ControlLogix"
        ElseIf productName.StartsWith("1769-") Then
            Return "CompactLogix"
        ElseIf productName.StartsWith("5069-") Then
            Return "CompactLogix 5380"
        ElseIf productName.StartsWith("5094-") Then
            Return "CompactLogix 5480"
        ElseIf productName.StartsWith("1768-") Then
            Return "CompactLogix"
        ElseIf productName.StartsWith("2080-") Then
            ' Micro800 family - check specific model
            If productName.Contains("LC20") Then
                Return "Micro820"
            ElseIf productName.Contains("LC30") Then
                Return "Micro830"
            ElseIf productName.Contains("LC50") Then
                Return "Micro850"
            ElseIf productName.Contains("LC70") Then
                Return "Micro870"
            Else
                Return "Micro800"
            End If
        ElseIf productName.StartsWith("2085-") Then
            Return "Micro850"
        ElseIf productName.StartsWith("1766-") Then
            Return "MicroLogix 1400"
        ElseIf productName.StartsWith("1763-") Then
            Return "MicroLogix 1100"
        ElseIf productName.StartsWith("1761-") Then
            Return "MicroLogix 1000"
        ElseIf productName.StartsWith("1747-") Then
            Return "SLC 500"
        ElseIf productName.Contains("SLC") OrElse productCode = 25 Then
            ' SLC 5/05 detection: product code 25 (0x19) or contains "SLC"
            Return "SLC 5/05"
        ElseIf productName.StartsWith("1771-") Then
            Return "PLC-5"
        ElseIf productName.StartsWith("1734-") Then
            Return "POINT I/O"
        ElseIf productName.StartsWith("1794-") Then
            Return "FLEX I/O"
        ElseIf productName.StartsWith("1732") Then
            Return "ArmorBlock I/O"
        ElseIf productName.StartsWith("1783-") Then
            Return "Stratix Switch"
        ElseIf productName.StartsWith("22-") OrElse productName.StartsWith("20-") Then
            Return "PowerFlex Drive"
        ElseIf deviceType = 14 Then
            ' Generic PLC identification based on device type
            Return "PLC (Unknown Model)"
        ElseIf deviceType = 12 Then
            Return "Communication Adapter"
        ElseIf deviceType = 7 Then
            Return "Discrete I/O Module"
        ElseIf deviceType = 29 Then
            Return "Drive"
        End If

        Return "Unknown Device Type"
    End Function

    ''' <summary>
    ''' Gets detailed product information
    ''' </summary>
    ''' <param name="productCode">The product code</param>
    ''' <param name="productName">The product name</param>
    ''' <returns>Detailed product description</returns>
    Public Function GetProductDetails(productCode As UShort, productName As String) As String
        ' Provide detailed product information based on product code
        Select Case productCode
            ' Rockwell Automation EtherNet/IP Modules
            Case 58 : Return "1756-ENBT/A Ethernet Bridge (10/100 Mbps)"
            Case 166 : Return "1756-EN2T Ethernet Bridge (10/100 Mbps, Enhanced)"
            Case 168 : Return "1756-EN3TR Ethernet Bridge (10/100 Mbps, Dual Port)"
            Case 183 : Return "1756-EN4TR Ethernet Bridge (Gigabit, 4-Port)"
            Case 93 : Return "1756-EWEB Ethernet Web Server Module"
            Case 9 : Return "1756-IA16/A AC Input Module (16 Points)"
            Case 11 : Return "1756-IB16/A DC Input Module (16 Points)"
            Case 13 : Return "1756-OA16/A AC Output Module (16 Points)"
            Case 16 : Return "1756-OB16E/A DC Output Module with Electronic Fuse"
            Case 18 : Return "1756-OB8/A DC Output Module (8 Points)"
            Case 56 : Return "1756-L63/B ControlLogix Processor"

            ' ControlLogix Processors - L7 Series
            Case 96 : Return "1756-L71 Processor (2MB Memory)"
            Case 97 : Return "1756-L72 Processor (4MB Memory)"
            Case 98 : Return "1756-L73 Processor (8MB Memory)"
            Case 99 : Return "1756-L74 Processor (16MB Memory)"
            Case 117 : Return "1756-L75 Processor (32MB Memory)"

            ' ControlLogix Safety Processors - 5570 Series
            Case 150 : Return "1756-L81E Processor (3MB/1.5MB Safety)"
            Case 151 : Return "1756-L82E Processor (5MB/2.5MB Safety)"
            Case 152 : Return "1756-L83E Processor (10MB/5MB Safety)"
            Case 153 : Return "1756-L84E Processor (20MB/10MB Safety)"
            Case 154 : Return "1756-L85E Processor (40MB/20MB Safety)"

            ' CompactLogix Family
            Case 107 : Return "1769-L30ER CompactLogix (1MB Memory)"
            Case 108 : Return "1769-L33ER CompactLogix (2MB Memory)"
            Case 109 : Return "1769-L36ERM CompactLogix (3MB Memory)"
            Case 88 : Return "1769-L32E CompactLogix (750KB/1MB Memory)"
            Case 89 : Return "1769-L35E CompactLogix (1.5MB/2MB Memory)"

            ' CompactLogix 5380 Family
            Case 192 : Return "5069-L310ER CompactLogix 5380 (1MB Memory)"
            Case 193 : Return "5069-L320ER CompactLogix 5380 (2MB Memory)"
            Case 194 : Return "5069-L330ER CompactLogix 5380 (3MB Memory)"
            Case 195 : Return "5069-L340ER CompactLogix 5380 (4MB Memory)"
            Case 196 : Return "5069-L350ERM CompactLogix 5380 (5MB Memory)"
            Case 197 : Return "5069-L380ERM CompactLogix 5380 (8MB Memory)"
            Case 198 : Return "5069-L3100ERM CompactLogix 5380 (10MB Memory)"

            ' CompactLogix 5480 Family
            Case 200 : Return "5094-L306ERS CompactLogix 5480 (6MB Memory)"
            Case 201 : Return "5094-L310ERS CompactLogix 5480 (10MB Memory)"

            ' Micro820 Family
            Case 180 : Return "2080-LC20-20AWB Micro820 (AC In/Relay Out)"
            Case 181 : Return "2080-LC20-20QBB Micro820 (DC In/DC Out)"
            Case 182 : Return "2080-LC20-20QWB Micro820 (DC In/Relay Out)"

            ' MicroLogix 1400 Family
            Case 90 : Return "1766-L32BWA MicroLogix 1400 (10K/10K Memory)"
            Case 91 : Return "1766-L32BWAA MicroLogix 1400 (20K/20K Memory)"

            ' SLC 5/05 Family
            Case 25 : Return "SLC 5/05 Processor with Ethernet"

            ' I/O Adapters
            Case 125 : Return "1734-AENTR POINT I/O Ethernet Adapter"
            Case 126 : Return "1734-AENT POINT I/O Ethernet Adapter"
            Case 103 : Return "1794-AENTR FLEX I/O Ethernet Adapter"
            Case 104 : Return "1794-AENT FLEX I/O Ethernet Adapter"

            ' GuardLogix Safety Controllers
            Case 160 : Return "1756-L61S GuardLogix Controller"
            Case 161 : Return "1756-L62S GuardLogix Controller"
            Case 162 : Return "1756-L63S GuardLogix Controller"
            Case 163 : Return "1756-L71S GuardLogix Controller"
            Case 164 : Return "1756-L72S GuardLogix Controller"
            Case 165 : Return "1756-L73S GuardLogix Controller"

            ' PowerFlex Drives
            Case 71 : Return "PowerFlex 525 Drive"
            Case 72 : Return "PowerFlex 755 Drive"
            Case 73 : Return "PowerFlex 753 Drive"

            Case Else
                ' The name is used only for codes not listed above; a listed code returns its
                ' fixed text whatever the name says. For example, code 500 with name "X" gives "X
                ' (Product Code: 500)", and code 500 with no name gives "Product Code: 500".
                If Not String.IsNullOrEmpty(productName) Then
                    Return $"{productName} (Product Code: {productCode})"
                End If
                Return $"Product Code: {productCode}"
        End Select
    End Function

    ''' <summary>
    ''' Gets a descriptive string for the device state
    ''' </summary>
    ''' <param name="state">The state byte</param>
    ''' <returns>State description</returns>
    Public Function GetStateDescription(state As Byte) As String
        Select Case state
            Case 0 : Return "Non-existent"
            Case 1 : Return "Configuring"
            Case 2 : Return "Standby"
            Case 3 : Return "Operational"
            Case 4 : Return "Major Recoverable Fault"
            Case 5 : Return "Major Unrecoverable Fault"
            ' Unlisted values print as two upper-case hex digits, so 8 gives "State 0x08" and 255
            ' gives "State 0xFF".
            Case Else : Return $"State 0x{state:X2}"
        End Select
    End Function

    ''' <summary>
    ''' Determines if a device is a standalone controller
    ''' </summary>
    ''' <param name="device">The PLC device</param>
    ''' <returns>True if the device is a standalone controller</returns>
    Public Function IsStandaloneDevice(device As PLCDevice) As Boolean
        ' Standalone PLCs that are discovered via UDP but can be controlled via TCP
        ' These devices typically don't support I/O data - only status/control data

        If String.IsNullOrEmpty(device.ProductName) Then
            ' A device with no product name is never counted as standalone. The device itself must
            ' not be Nothing, because its ProductName is read before any other check.
            Return False
        End If

        ' Micro800 family (2080-LC##)
        If device.ProductName.StartsWith("2080-") OrElse device.ProductName.StartsWith("2085-") Then
            ' Every "2080-" or "2085-" name counts as standalone, whatever model code follows.
            Return True
        End If

        ' MicroLogix family
        If device.ProductName.StartsWith("1766-") OrElse device.ProductName.StartsWith("1763-") OrElse _
           device.ProductName.StartsWith("1764-") OrElse device.ProductName.StartsWith("1761-") Then
            Return True
        End If

        ' SoftLogix (virtual controller)
        If device.ProductName.Contains("SoftLogix") Then
            ' "SoftLogix" may appear anywhere in the name, and the match is case-sensitive.
            Return True
        End If

        ' Any other name, including the "1756-" and "1769-" prefixes, gives False.
        Return False
    End Function

End Module
