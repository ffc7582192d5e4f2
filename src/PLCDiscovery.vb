Imports System.Net.Sockets
Imports System.Net
Imports System.Text

''' <summary>
''' Discovers EtherNet/IP devices over UDP port 44818 and reads chassis slot identities over TCP.
''' Results come back from each call and are also raised through StatusUpdate and DeviceDiscovered.
''' </summary>
Public Class PLCDiscovery

    Public Event StatusUpdate As EventHandler(Of StatusUpdateEventArgs)
    Public Event DeviceDiscovered As EventHandler(Of DeviceDiscoveredEventArgs)

    Private Sub OnStatusUpdate(message As String)
        RaiseEvent StatusUpdate(Me, New StatusUpdateEventArgs(message))
    End Sub

    Private Sub OnDeviceDiscovered(device As PLCDevice)
        RaiseEvent DeviceDiscovered(Me, New DeviceDiscoveredEventArgs(device))
    End Sub

    ' Configuration
    Public Property BroadcastTimeout As Integer = 2000
    ''' <summary>
    ''' Milliseconds that each single-address probe waits on send and on receive.
    ''' </summary>
    Public Property UnicastTimeout As Integer = 100
    ''' <summary>
    ''' Milliseconds that each Receive may block inside the broadcast collection window.
    ''' </summary>
    Public Property ReceiveTimeout As Integer = 500

    ''' <summary>
    ''' Collects every reply to one broadcast until BroadcastTimeout runs out. A bad address or
    ''' socket failure is reported through StatusUpdate, and whatever was found so far is returned.
    ''' </summary>
    Public Function ScanBroadcast(broadcastAddress As String) As List(Of PLCDevice)
        Dim devices As New List(Of PLCDevice)

        Try
            Using udpClient As New UdpClient()
                udpClient.EnableBroadcast = True
                udpClient.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, True)

                ' This is a 24-byte encapsulation header with command 0x63, the ListIdentity
                ' request; every other field, including the length, is zero.
                Dim broadcastMessage As Byte() = New Byte(23) {}
                broadcastMessage(0) = CMD_LIST_IDENTITY
                Dim broadcastEndpoint As New IPEndPoint(IPAddress.Parse(broadcastAddress), DEFAULT_PORT)

                udpClient.Send(broadcastMessage, broadcastMessage.Length, broadcastEndpoint)
                udpClient.Client.ReceiveTimeout = ReceiveTimeout

                ' A Receive that is already blocking can run past the deadline by up to
                ' ReceiveTimeout, so the defaults end after at most about 2000 + 500 ms.
                Dim endTime As DateTime = DateTime.Now.AddMilliseconds(BroadcastTimeout)

                While DateTime.Now < endTime
                    Try
                        Dim remoteEndPoint As IPEndPoint = Nothing
                        Dim response As Byte() = udpClient.Receive(remoteEndPoint)
                        Dim device = ParseIdentityResponse(response, remoteEndPoint.Address.ToString())

                        ' An empty IPAddress means the parser rejected the reply. A device that
                        ' answers more than once with the same address and serial is only added
                        ' once.
                        If Not String.IsNullOrEmpty(device.IPAddress) AndAlso
                           Not devices.Any(Function(d) d.IPAddress = device.IPAddress AndAlso d.Serial = device.Serial) Then
                            devices.Add(device)
                            OnStatusUpdate(String.Format("Found PLC at {0}: {1}", device.IPAddress, device.ProductName))
                            OnDeviceDiscovered(device)
                        End If
                    Catch ex As SocketException
                        ' A receive timeout lands here. The loop keeps listening until endTime, so
                        ' quiet periods do not end the scan early.
                        System.Threading.Thread.Sleep(50)
                    End Try
                End While
            End Using
        Catch ex As Exception
            OnStatusUpdate(String.Format("Error scanning {0}: {1}", broadcastAddress, ex.Message))
        End Try

        Return devices
    End Function

    ''' <summary>
    ''' Probes each address from startIP to endIP in turn. If start is above end, no address is
    ''' probed and the list comes back empty.
    ''' </summary>
    Public Function ScanIPRange(startIP As String, endIP As String) As List(Of PLCDevice)
        Dim devices As New List(Of PLCDevice)

        OnStatusUpdate(String.Format("Scanning IP range {0} to {1}...", startIP, endIP))

        Try
            Dim start As IPAddress = IPAddress.Parse(startIP)
            Dim [end] As IPAddress = IPAddress.Parse(endIP)

            ' Convert IPs to uint for range scanning
            Dim startBytes As Byte() = start.GetAddressBytes()
            Dim endBytes As Byte() = [end].GetAddressBytes()

            Dim startUint As UInteger = BitConverter.ToUInt32(startBytes.Reverse().ToArray(), 0)
            Dim endUint As UInteger = BitConverter.ToUInt32(endBytes.Reverse().ToArray(), 0)

            ' The probes run one after another, each waiting up to UnicastTimeout. At 100 ms, 254
            ' silent hosts take about 25 s.
            For ip As UInteger = startUint To endUint
                ' Convert back to IP address
                Dim ipBytes As Byte() = BitConverter.GetBytes(ip).Reverse().ToArray()
                Dim currentIP As New IPAddress(ipBytes)

                Try
                    Using udpClient As New UdpClient()
                        udpClient.Client.SendTimeout = UnicastTimeout
                        udpClient.Client.ReceiveTimeout = UnicastTimeout

                        Dim message As Byte() = New Byte(23) {}
                        message(0) = CMD_LIST_IDENTITY
                        Dim endpoint As New IPEndPoint(currentIP, DEFAULT_PORT)

                        udpClient.Send(message, message.Length, endpoint)

                        Try
                            Dim remoteEndPoint As IPEndPoint = Nothing
                            Dim response As Byte() = udpClient.Receive(remoteEndPoint)
                            Dim device = ParseIdentityResponse(response, remoteEndPoint.Address.ToString())

                            If Not String.IsNullOrEmpty(device.IPAddress) AndAlso
                               Not devices.Any(Function(d) d.IPAddress = device.IPAddress AndAlso d.Serial = device.Serial) Then
                                devices.Add(device)
                                OnStatusUpdate(String.Format("Found PLC at {0}: {1}", device.IPAddress, device.ProductName))
                                OnDeviceDiscovered(device)
                            End If
                        Catch
                            ' No response or timeout
                        End Try
                    End Using
                Catch
                    ' Socket error
                End Try
            Next
        Catch ex As Exception
            OnStatusUpdate(String.Format("Error scanning range: {0}", ex.Message))
        End Try

        Return devices
    End Function

    ''' <summary>
    ''' Returns Nothing on no reply, an unparseable reply or an error; events are raised only when a
    ''' device is found.
    ''' </summary>
    Public Function ScanSingleIP(targetIP As String) As PLCDevice
        Try
            Using udpClient As New UdpClient()
                udpClient.Client.SendTimeout = UnicastTimeout
                udpClient.Client.ReceiveTimeout = UnicastTimeout

                Dim message As Byte() = New Byte(23) {}
                message(0) = CMD_LIST_IDENTITY
                Dim endpoint As New IPEndPoint(IPAddress.Parse(targetIP), DEFAULT_PORT)

                udpClient.Send(message, message.Length, endpoint)

                Try
                    Dim remoteEndPoint As IPEndPoint = Nothing
                    Dim response As Byte() = udpClient.Receive(remoteEndPoint)
                    Dim device = ParseIdentityResponse(response, remoteEndPoint.Address.ToString())

                    If Not String.IsNullOrEmpty(device.IPAddress) Then
                        OnStatusUpdate(String.Format("Found PLC at {0}: {1}", device.IPAddress, device.ProductName))
                        OnDeviceDiscovered(device)
                        Return device
                    End If
                Catch
                    ' No response or timeout
                End Try
            End Using
        Catch ex As Exception
            OnStatusUpdate(String.Format("Error scanning {0}: {1}", targetIP, ex.Message))
        End Try

        Return Nothing
    End Function

    ' Get backplane modules from a CompactLogix/ControlLogix PLC
    ' Uses proper CIP message format with Route Path to backplane chassis
    Public Function GetBackplaneModules(plcIP As String, Optional maxSlots As Integer = 10) As List(Of ModuleInfo)
        ' Connect and session failures leave this list empty. Slots whose identity has no product
        ' name are never added.
        Dim modules As New List(Of ModuleInfo)

        Try
            Using client As New TcpClient()
                client.ReceiveTimeout = 3000
                client.SendTimeout = 3000
                client.Connect(plcIP, DEFAULT_PORT)

                Using stream As NetworkStream = client.GetStream()
                    ' Step 1: Register session
                    Dim sessionHandle As UInteger = RegisterSession(stream)
                    ' A zero handle also results from a short read in RegisterSession.
                    If sessionHandle = 0 Then
                        OnStatusUpdate("Failed to register session")
                        Return modules
                    End If
                    OnStatusUpdate(String.Format("Session registered: 0x{0:X8}", sessionHandle))

                    ' Step 2: For each slot, send GetAttributeAll with proper routing
                    For slot As Byte = 0 To maxSlots
                        ' GetSlotIdentity catches its own errors, so one failing slot does not
                        ' stop the rest.
                        Dim moduleInfo = GetSlotIdentity(stream, sessionHandle, slot)
                        If Not String.IsNullOrEmpty(moduleInfo.ProductName) Then
                            modules.Add(moduleInfo)
                            OnStatusUpdate(String.Format("Slot {0}: {1} (Code: {2})", slot, moduleInfo.ProductName, moduleInfo.ProductCode))
                        End If
                    Next

                    ' Step 3: Unregister session
                    UnregisterSession(stream, sessionHandle)
                End Using
            End Using
        Catch ex As Exception
            OnStatusUpdate(String.Format("Error: {0}", ex.Message))
        End Try

        Return modules
    End Function

    ''' <summary>
    ''' The request is 28 bytes: a 24-byte header plus 4 bytes of version and flags. The reply is
    ''' also 28 bytes and carries the session handle at offset 4.
    ''' </summary>
    Private Function RegisterSession(stream As NetworkStream) As UInteger
        Dim data As New List(Of Byte)

        ' EtherNet/IP encapsulation header for RegisterSession
        data.AddRange(BitConverter.GetBytes(CMD_REGISTER_SESSION)) ' Command: 0x65
        data.AddRange(BitConverter.GetBytes(CUShort(4)))     ' Length
        data.AddRange(BitConverter.GetBytes(0UI))            ' Session handle
        data.AddRange(BitConverter.GetBytes(0UI))            ' Status
        data.AddRange(New Byte(7) {})                        ' Sender context
        data.AddRange(BitConverter.GetBytes(0UI))            ' Options

        ' Command specific data (protocol version and options flags)
        data.AddRange(BitConverter.GetBytes(CUShort(1)))     ' Protocol version
        data.AddRange(BitConverter.GetBytes(CUShort(0)))     ' Options flags

        stream.Write(data.ToArray(), 0, data.Count)

        Dim response(27) As Byte
        ' A single Read may return fewer than 28 bytes; that case yields 0 here.
        Dim bytesRead = stream.Read(response, 0, response.Length)

        If bytesRead >= 28 Then
            Return BitConverter.ToUInt32(response, 4)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Only the 24-byte header is sent, and no reply is read.
    ''' </summary>
    Private Sub UnregisterSession(stream As NetworkStream, sessionHandle As UInteger)
        Dim data As New List(Of Byte)

        data.AddRange(BitConverter.GetBytes(CMD_UNREGISTER_SESSION)) ' Command: 0x66
        data.AddRange(BitConverter.GetBytes(CUShort(0)))     ' Length
        data.AddRange(BitConverter.GetBytes(sessionHandle))  ' Session handle
        data.AddRange(New Byte(15) {})                       ' Status, sender context, options

        stream.Write(data.ToArray(), 0, data.Count)
    End Sub

    Private Function GetSlotIdentity(stream As NetworkStream, sessionHandle As UInteger, slot As Byte) As ModuleInfo
        Dim moduleInfo As New ModuleInfo()
        moduleInfo.SlotNumber = slot

        Try
            ' Build the full message with proper header for unconnected message
            Dim fullMessage As New List(Of Byte)

            ' EtherNet/IP encapsulation header for SendRRData
            fullMessage.AddRange(BitConverter.GetBytes(CMD_SEND_RR_DATA)) ' Command: SendRRData (0x6F)
            fullMessage.AddRange(BitConverter.GetBytes(CUShort(36)))  ' Length of data after the header
            fullMessage.AddRange(BitConverter.GetBytes(sessionHandle))
            fullMessage.AddRange(BitConverter.GetBytes(0UI))          ' Status
            ' Sender context (8 bytes)
            fullMessage.Add(&H9)
            fullMessage.Add(&H0)
            fullMessage.Add(&H0)
            fullMessage.Add(&H0)
            ' Sender context is echoed back by the target; the reply's copy is never checked.
            fullMessage.AddRange(BitConverter.GetBytes(sessionHandle))
            fullMessage.AddRange(BitConverter.GetBytes(0UI))          ' Options

            ' Command Specific Data for SendRRData
            fullMessage.AddRange(BitConverter.GetBytes(0UI))          ' Interface handle (0 for CIP)
            fullMessage.AddRange(BitConverter.GetBytes(CUShort(3)))   ' Timeout
            fullMessage.AddRange(BitConverter.GetBytes(CUShort(2)))   ' Item count
            fullMessage.AddRange(BitConverter.GetBytes(CUShort(0)))   ' Null address item type
            fullMessage.AddRange(BitConverter.GetBytes(CUShort(0)))   ' Null address item length
            fullMessage.AddRange(BitConverter.GetBytes(CUShort(&HB2))) ' Unconnected data item type

            ' Build CIP message data
            Dim messageData As New List(Of Byte)

            ' Service: Unconnected Send (0x52) to the Connection Manager
            messageData.Add(SVC_UNCONNECTED_SEND)  ' Service code
            messageData.Add(2)     ' Path size (2 words = 4 bytes)
            messageData.Add(&H20)  ' Class segment (0x20)
            messageData.Add(CLASS_CONN_MANAGER)   ' Class ID: 6 (Connection Manager)
            messageData.Add(&H24)  ' Instance segment (0x24)
            messageData.Add(&H1)   ' Instance ID: 1
            ' A low nibble of 4 gives a 16 ms tick, and 0xB6 is 182 ticks, about 2.9 s for the
            ' routed request.
            messageData.Add(&H4)   ' Priority / time tick
            messageData.Add(&HB6)  ' Timeout ticks
            ' Six matches the embedded request bytes below: service, path size and a four-byte
            ' path.
            messageData.Add(6)     ' Embedded message size (low byte)
            messageData.Add(0)     ' Embedded message size (high byte)

            ' Embedded request: Get_Attribute_All (0x01) on Identity Object, Instance 1
            messageData.Add(SVC_GET_ATTRIBUTES_ALL)   ' Service code
            messageData.Add(2)     ' Path size (2 words = 4 bytes)
            messageData.Add(&H20)  ' Class segment (0x20)
            messageData.Add(&H1)   ' Class ID: 1 (Identity Object)
            messageData.Add(&H24)  ' Instance segment (0x24)
            messageData.Add(&H1)   ' Instance ID: 1

            ' Route Path to reach module in slot
            messageData.Add(1)     ' Route path size in 16-bit words
            messageData.Add(0)     ' Reserved
            messageData.Add(&H1)   ' Port 1 (backplane)
            messageData.Add(slot)  ' Slot address

            ' Update total packet length in the encapsulation header
            fullMessage.AddRange(BitConverter.GetBytes(CUShort(messageData.Count)))  ' Data portion length
            fullMessage.AddRange(messageData)
            Array.Copy(BitConverter.GetBytes(CUShort(fullMessage.Count - 24)), 0, fullMessage.ToArray(), 2, 2)

            ' Send the complete message
            Dim dataToSend As Byte() = fullMessage.ToArray()
            stream.Write(dataToSend, 0, dataToSend.Length)
            stream.Flush()

            ' Receive response
            stream.ReadTimeout = 3000
            ' VB upper bounds are inclusive, so this buffer holds 513 bytes, which caps a reply.
            Dim response(512) As Byte
            Dim totalBytesRead As Integer = 0
            Dim expectedLength As Integer = 24 ' Minimum header length

            While totalBytesRead < expectedLength AndAlso totalBytesRead < response.Length
                ' The first pass reads only the 24-byte header. Once its length field at offset 2
                ' is known, the target grows to 24 + that length.
                Dim bytesRead = stream.Read(response, totalBytesRead, Math.Min(expectedLength - totalBytesRead, response.Length - totalBytesRead))
                If bytesRead = 0 Then Exit While
                totalBytesRead += bytesRead

                ' Update expected length once we have the header
                If totalBytesRead >= 4 AndAlso expectedLength = 24 Then
                    Dim dataLength As UShort = BitConverter.ToUInt16(response, 2)
                    expectedLength = 24 + dataLength
                End If
            End While

            ' Parse the response
            ' Response structure:
            ' Bytes 0-23: Encapsulation header
            ' Bytes 24-39: Command Specific Data (CPF items)
            ' Bytes 40+: CIP Response (reply service, general status, data)
            If totalBytesRead >= 44 AndAlso response(42) = STATUS_SUCCESS Then
                Dim dataOffset As Integer = 44 ' General status at byte 42, data starts at 44

                ' Identity object response format (Get_Attribute_All):
                ' Attribute 1: Vendor ID (UINT)
                If totalBytesRead >= dataOffset + 14 Then
                    moduleInfo.VendorID = BitConverter.ToUInt16(response, dataOffset)

                    ' Attribute 2: Device Type (UINT)
                    dataOffset += 2
                    moduleInfo.DeviceType = BitConverter.ToUInt16(response, dataOffset)

                    ' Attribute 3: Product Code (UINT)
                    dataOffset += 2
                    moduleInfo.ProductCode = BitConverter.ToUInt16(response, dataOffset)

                    ' Attribute 4: Revision (Major.Minor)
                    dataOffset += 2
                    ' The minor revision is padded to two digits, so bytes 3 and 5 give "3.05".
                    moduleInfo.Revision = String.Format("{0}.{1:D2}", response(dataOffset), response(dataOffset + 1))

                    ' Attribute 5: Status Word
                    dataOffset += 2
                    moduleInfo.Status = BitConverter.ToUInt16(response, dataOffset)

                    ' Attribute 6: Serial Number
                    dataOffset += 2
                    moduleInfo.SerialNumber = BitConverter.ToUInt32(response, dataOffset)

                    ' Attribute 7: Product Name String (SHORT_STRING)
                    dataOffset += 4
                    ' A SHORT_STRING is one length byte followed by that many ASCII characters. A
                    ' truncated name is left unset, which makes the caller drop the slot.
                    If totalBytesRead > dataOffset Then
                        Dim nameLength As Byte = response(dataOffset)
                        dataOffset += 1
                        If nameLength > 0 AndAlso totalBytesRead >= dataOffset + nameLength Then
                            moduleInfo.ProductName = Encoding.ASCII.GetString(response, dataOffset, nameLength).Trim()
                        End If
                    End If
                End If
            End If
        Catch ex As TimeoutException
            ' No module in this slot
        Catch ex As Exception
            ' Here the module returns with an empty name, so GetBackplaneModules leaves it out.
            OnStatusUpdate(String.Format("Slot {0}: Error - {1}", slot, ex.Message))
        End Try

        Return moduleInfo
    End Function

    ''' <summary>
    ''' Rejections return a device with an empty IPAddress, and callers treat that as no device.
    ''' </summary>
    Private Function ParseIdentityResponse(response As Byte(), sourceIP As String) As PLCDevice
        Dim device As New PLCDevice()

        Try
            Dim command As UShort = BitConverter.ToUInt16(response, 0)
            Dim dataLength As UShort = BitConverter.ToUInt16(response, 2)

            If command <> CMD_LIST_IDENTITY OrElse dataLength = 0 Then
                Return device
            End If

            ' Sixty-three bytes cover every fixed field read below, up to the name length byte at
            ' 62.
            If response.Length < 63 Then
                Return device
            End If

            device.IPAddress = sourceIP

            ' The socket address port is in network byte order, unlike the little-endian fields
            ' around it; 0xAF 0x12 gives 44818.
            Dim portHigh As Integer = response(34)
            Dim portLow As Integer = response(35)
            device.Port = portHigh * 256 + portLow

            device.VendorID = BitConverter.ToUInt16(response, 48)
            device.DeviceType = BitConverter.ToUInt16(response, 50)
            device.ProductCode = BitConverter.ToUInt16(response, 52)
            device.Revision = String.Format("{0}.{1:D2}", response(54), response(55))
            ' Bytes 56–57 hold the status word and are skipped.
            device.Serial = BitConverter.ToUInt32(response, 58)

            Dim nameLength As Byte = response(62)

            ' The name is set only if it fits completely.
            If nameLength > 0 AndAlso response.Length >= 63 + nameLength Then
                device.ProductName = Encoding.ASCII.GetString(response, 63, nameLength)
            End If

            ' The state byte directly follows the name and is read only if the reply is long
            ' enough to hold it.
            If response.Length > 63 + nameLength Then
                device.State = response(63 + nameLength)
            End If
        Catch ex As Exception
        End Try

        Return device
    End Function

End Class
