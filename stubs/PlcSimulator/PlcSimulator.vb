' Stand-in for EtherNet/IP devices and chassis, for running CIPLibrary here. It is no controller:
' it answers, on loopback addresses only, the requests that the library sends (ListIdentity,
' sessions, Unconnected Send routed to a slot, Identity, Symbol and Template objects), every reply
' computed from the request and the data file.

''' <summary>
''' Serves the devices of a data file, each on UDP and TCP port 44818 of its own 127.0.0.x address,
''' and answers ListIdentity sent to the loopback broadcast from every device.
''' </summary>
Public Class PlcSimulator
    Implements IDisposable

    Public Const BROADCAST_ADDRESS As String = "127.255.255.255"
    ''' <summary>Bytes of symbol records in one listing reply; more go to the next page.</summary>
    Private Const PAGE_BYTES As Integer = 200
    ' CIP general status codes
    Private Const STATUS_CONNECTION_FAILURE As Byte = &H1
    Private Const STATUS_PATH_UNKNOWN As Byte = &H5
    Private Const STATUS_SERVICE_NOT_SUPPORTED As Byte = &H8
    Private Const STATUS_GENERAL_ERROR As Byte = &HFF

    Private ReadOnly _data As SimulatorData
    Private ReadOnly _deviceSockets As New Dictionary(Of SimDevice, UdpClient)
    Private ReadOnly _sockets As New List(Of IDisposable)
    Private _lastSession As Integer

    Public Sub New(dataFile As String)
        _data = JsonSerializer.Deserialize(Of SimulatorData)(File.ReadAllText(dataFile), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
    End Sub

    Public ReadOnly Property Devices As List(Of SimDevice)
        Get
            Return _data.Devices
        End Get
    End Property

    Public Sub Start()
        For Each device In _data.Devices
            Dim address = IPAddress.Parse(device.Address)
            If Not IPAddress.IsLoopback(address) Then Throw New ArgumentException($"{device.Address} is not a loopback address")

            Dim udp As New UdpClient(New IPEndPoint(address, DEFAULT_PORT))
            Dim listener As New TcpListener(address, DEFAULT_PORT)
            listener.Start()
            _deviceSockets(device) = udp
            _sockets.Add(udp)
            _sockets.Add(listener)
            Dim thisDevice = device
            Run(Sub() ServeUdp(udp, {thisDevice}))
            Run(Sub() AcceptConnections(listener, thisDevice))
        Next

        Dim broadcast As New UdpClient(New IPEndPoint(IPAddress.Parse(BROADCAST_ADDRESS), DEFAULT_PORT))
        _sockets.Add(broadcast)
        Run(Sub() ServeUdp(broadcast, _data.Devices))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each socket In _sockets
            socket.Dispose()
        Next
    End Sub

    Private Shared Sub Run(work As Action)
        Dim worker As New Thread(Sub()
                                     Try
                                         work()
                                     Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
                                         ' The socket was closed, by Dispose or by the peer.
                                     End Try
                                 End Sub) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub ServeUdp(socket As UdpClient, devices As IEnumerable(Of SimDevice))
        Do
            Dim sender As IPEndPoint = Nothing
            Dim request = socket.Receive(sender)
            If request.Length >= 24 AndAlso BitConverter.ToUInt16(request, 0) = CMD_LIST_IDENTITY Then
                ' Each device answers from its own address.
                For Each device In devices
                    Dim reply = ListIdentityReply(device, request)
                    _deviceSockets(device).Send(reply, reply.Length, sender)
                Next
            End If
        Loop
    End Sub

    Private Sub AcceptConnections(listener As TcpListener, device As SimDevice)
        Do
            Dim client = listener.AcceptTcpClient()
            Run(Sub() ServeConnection(client, device))
        Loop
    End Sub

    Private Sub ServeConnection(client As TcpClient, device As SimDevice)
        Using client
            Dim stream = client.GetStream()
            Do
                Dim header = New Byte(23) {}
                If stream.ReadAtLeast(header, 24, False) < 24 Then Return
                Dim body = New Byte(BitConverter.ToUInt16(header, 2) - 1) {}
                stream.ReadExactly(body)

                Dim command = BitConverter.ToUInt16(header, 0)
                Dim reply As Byte()
                Select Case command
                    Case CMD_REGISTER_SESSION
                        ' The reply echoes the protocol version and flags, with a new handle.
                        reply = Encapsulate(command, CUInt(Interlocked.Increment(_lastSession)), header, body)
                    Case CMD_SEND_RR_DATA
                        reply = Encapsulate(command, BitConverter.ToUInt32(header, 4), header, SendRRDataReply(device, body))
                    Case Else
                        ' UnregisterSession, or a command no device here answers.
                        Return
                End Select
                stream.Write(reply, 0, reply.Length)
            Loop
        End Using
    End Sub

    Private Shared Function Encapsulate(command As UShort, session As UInteger, requestHeader As Byte(), data As IEnumerable(Of Byte)) As Byte()
        Dim packet As New List(Of Byte)
        packet.AddRange(BitConverter.GetBytes(command))
        packet.AddRange(BitConverter.GetBytes(CUShort(data.Count())))
        packet.AddRange(BitConverter.GetBytes(session))
        packet.AddRange(BitConverter.GetBytes(0UI))                ' Status
        packet.AddRange(requestHeader.Skip(12).Take(8))            ' Sender context, echoed
        packet.AddRange(BitConverter.GetBytes(0UI))                ' Options
        packet.AddRange(data)
        Return packet.ToArray()
    End Function

    Private Shared Function ListIdentityReply(device As SimDevice, request As Byte()) As Byte()
        Dim item As New List(Of Byte)
        item.AddRange(BitConverter.GetBytes(1US))                  ' Encapsulation protocol version
        ' Socket address in network byte order: family (AF_INET), port, address, eight zeros
        item.AddRange(New Byte() {0, 2, CByte(DEFAULT_PORT >> 8), CByte(DEFAULT_PORT And &HFF)})
        item.AddRange(IPAddress.Parse(device.Address).GetAddressBytes())
        item.AddRange(New Byte(7) {})
        item.AddRange(IdentityAttributes(device))
        item.Add(device.State)

        Dim data As New List(Of Byte)
        data.AddRange(BitConverter.GetBytes(1US))                  ' Item count
        data.AddRange(BitConverter.GetBytes(&HCUS))                ' CIP Identity item
        data.AddRange(BitConverter.GetBytes(CUShort(item.Count)))
        data.AddRange(item)
        Return Encapsulate(CMD_LIST_IDENTITY, 0, request, data)
    End Function

    ''' <summary>Vendor, device type, product code, revision, status, serial and name, as Identity's Get_Attribute_All gives them.</summary>
    Private Shared Function IdentityAttributes(identity As SimModule) As List(Of Byte)
        Dim revision = identity.Revision.Split("."c)
        Dim data As New List(Of Byte)
        data.AddRange(BitConverter.GetBytes(identity.VendorId))
        data.AddRange(BitConverter.GetBytes(identity.DeviceType))
        data.AddRange(BitConverter.GetBytes(identity.ProductCode))
        data.Add(CByte(revision(0)))
        data.Add(CByte(revision(1)))
        data.AddRange(BitConverter.GetBytes(identity.Status))
        data.AddRange(BitConverter.GetBytes(identity.Serial))
        data.Add(CByte(identity.Name.Length))
        data.AddRange(Encoding.ASCII.GetBytes(identity.Name))
        Return data
    End Function

    ''' <summary>Unwraps the unconnected data item, answers it, and wraps the answer the same way.</summary>
    Private Function SendRRDataReply(device As SimDevice, body As Byte()) As List(Of Byte)
        ' Interface handle (4), timeout (2), item count (2), then items of type, length and data.
        Dim request As Byte() = Nothing
        Dim offset = 8
        For item = 1 To BitConverter.ToUInt16(body, 6)
            Dim itemLength = BitConverter.ToUInt16(body, offset + 2)
            If BitConverter.ToUInt16(body, offset) = &HB2 Then request = body.Skip(offset + 4).Take(itemLength).ToArray()
            offset += 4 + itemLength
        Next

        Dim reply = Route(device, request)
        Dim cpf As New List(Of Byte)
        cpf.AddRange(New Byte(5) {})                               ' Interface handle, timeout
        cpf.AddRange(BitConverter.GetBytes(2US))                   ' Item count
        cpf.AddRange(New Byte(3) {})                               ' Null address item
        cpf.AddRange(BitConverter.GetBytes(&HB2US))                ' Unconnected data item
        cpf.AddRange(BitConverter.GetBytes(CUShort(reply.Length)))
        cpf.AddRange(reply)
        Return cpf
    End Function

    ''' <summary>
    ''' An Unconnected Send to the Connection Manager goes to the module in its route path's slot;
    ''' any other request to the device itself.
    ''' </summary>
    Private Function Route(device As SimDevice, request As Byte()) As Byte()
        Dim path = New RequestPath(request)
        If request(0) <> SVC_UNCONNECTED_SEND OrElse path.ClassId <> CLASS_CONN_MANAGER Then Return Answer(device, request)

        ' Priority, timeout ticks, embedded size, embedded request (padded to a word), then the
        ' route path: size in words, reserved, port, link address.
        Dim size = BitConverter.ToUInt16(request, path.DataStart + 2)
        Dim embedded = request.Skip(path.DataStart + 4).Take(size).ToArray()
        Dim routeStart = path.DataStart + 4 + size + (size Mod 2)
        Dim port = request(routeStart + 2)
        Dim slot = request(routeStart + 3)
        Dim target = device.Slots.FirstOrDefault(Function(m) port = 1 AndAlso m.Slot = slot)
        If target Is Nothing Then Return Reply(request(0), STATUS_CONNECTION_FAILURE, {&H312US}) ' Link address not valid
        Return Answer(target, embedded)
    End Function

    Private Function Answer(target As SimModule, request As Byte()) As Byte()
        Dim service = request(0)
        Dim path = New RequestPath(request)

        If service = SVC_GET_ATTRIBUTES_ALL AndAlso path.ClassId = 1 Then
            Return Reply(service, STATUS_SUCCESS, Nothing, IdentityAttributes(target))
        End If
        If target.Controller Is Nothing OrElse (path.ClassId <> CLASS_SYMBOL AndAlso path.ClassId <> CLASS_TEMPLATE) Then
            Return Reply(service, STATUS_PATH_UNKNOWN)
        End If
        If path.ClassId = CLASS_SYMBOL Then
            If service <> SVC_GET_INSTANCE_ATTR_LIST Then Return Reply(service, STATUS_SERVICE_NOT_SUPPORTED)
            Return ListSymbols(target.Controller, path, request)
        End If

        Dim template = _data.Templates.FirstOrDefault(Function(t) t.Id = path.InstanceId)
        If template Is Nothing Then Return Reply(service, STATUS_PATH_UNKNOWN)
        Select Case service
            Case SVC_GET_ATTRIBUTES_ALL
                Return TemplateAttributes(template)
            Case SVC_READ_TEMPLATE
                Return ReadTemplate(template, request, path)
            Case Else
                Return Reply(service, STATUS_SERVICE_NOT_SUPPORTED)
        End Select
    End Function

    ''' <summary>
    ''' Records of the scope's symbols from the start instance on: instance id, then the requested
    ''' attributes in order (1 name, 2 type, 8 dimensions); status 0x06 while more remain.
    ''' </summary>
    Private Function ListSymbols(controller As SimController, path As RequestPath, request As Byte()) As Byte()
        Dim entries As List(Of SimTag)
        Dim first = If(path.ProgramName Is Nothing, controller.FirstInstance, 1)
        If path.ProgramName Is Nothing Then
            ' Each program is listed at controller scope as "Program:<name>".
            entries = controller.Tags.Concat(controller.Programs.Select(Function(p) New SimTag With {.Name = "Program:" & p.Name, .Type = "0x1068"})).ToList()
        Else
            Dim program = controller.Programs.FirstOrDefault(Function(p) String.Equals("Program:" & p.Name, path.ProgramName, StringComparison.OrdinalIgnoreCase))
            If program Is Nothing Then Return Reply(request(0), STATUS_PATH_UNKNOWN)
            entries = program.Tags
        End If

        Dim attributes As New List(Of UShort)
        For n = 1 To BitConverter.ToUInt16(request, path.DataStart)
            attributes.Add(BitConverter.ToUInt16(request, path.DataStart + 2 * n))
        Next

        Dim data As New List(Of Byte)
        For id = Math.Max(path.InstanceId, first) To first + entries.Count - 1
            Dim tag = entries(id - first)
            Dim record As New List(Of Byte)(BitConverter.GetBytes(CUInt(id)))
            For Each attribute In attributes
                Select Case attribute
                    Case 1
                        record.AddRange(BitConverter.GetBytes(CUShort(tag.Name.Length)))
                        record.AddRange(Encoding.ASCII.GetBytes(tag.Name))
                    Case 2
                        ' Bits 13-14 hold the number of dimensions.
                        record.AddRange(BitConverter.GetBytes(CUShort(TypeCode(tag.Type) Or (tag.Dims.Count << 13))))
                    Case 8
                        For d = 0 To 2
                            record.AddRange(BitConverter.GetBytes(If(d < tag.Dims.Count, tag.Dims(d), 0UI)))
                        Next
                End Select
            Next
            If data.Count + record.Count > PAGE_BYTES Then Return Reply(request(0), STATUS_PARTIAL_TRANSFER, Nothing, data)
            data.AddRange(record)
        Next
        Return Reply(request(0), STATUS_SUCCESS, Nothing, data)
    End Function

    Private Function TemplateAttributes(template As SimTemplate) As Byte()
        Dim definition = TemplateDefinitionBytes(template)
        Dim data As New List(Of Byte)
        ' Handle: a checksum of the definition, as a controller's handle identifies the layout.
        data.AddRange(BitConverter.GetBytes(CUShort(definition.Sum(Function(b) CInt(b)) And &HFFFF)))
        data.AddRange(BitConverter.GetBytes(CUShort(template.Members.Count)))
        data.AddRange(BitConverter.GetBytes(template.Size))
        data.AddRange(BitConverter.GetBytes(CUInt(definition.Length \ 4)))  ' In 32-bit words
        Return Reply(SVC_GET_ATTRIBUTES_ALL, STATUS_SUCCESS, Nothing, data)
    End Function

    ''' <summary>The slice of the definition at the request's byte offset and length.</summary>
    Private Function ReadTemplate(template As SimTemplate, request As Byte(), path As RequestPath) As Byte()
        Dim definition = TemplateDefinitionBytes(template)
        Dim offset = CInt(BitConverter.ToUInt32(request, path.DataStart))
        Dim length = BitConverter.ToUInt16(request, path.DataStart + 4)
        ' A predefined type's definition cannot be read, nor anything past the end.
        If template.Predefined OrElse offset >= definition.Length Then Return Reply(SVC_READ_TEMPLATE, STATUS_GENERAL_ERROR, {&H2105US})

        Dim slice = definition.Skip(offset).Take(length).ToArray()
        Dim status = If(offset + slice.Length < definition.Length, STATUS_PARTIAL_TRANSFER, STATUS_SUCCESS)
        Return Reply(SVC_READ_TEMPLATE, status, Nothing, slice)
    End Function

    ''' <summary>
    ''' Eight bytes a member (array size or BOOL bit number; type, with 0x2000 on arrays; offset),
    ''' then the template's name and each member's name, null-terminated, padded to 32-bit words.
    ''' </summary>
    Private Function TemplateDefinitionBytes(template As SimTemplate) As Byte()
        Dim data As New List(Of Byte)
        For Each member In template.Members
            Dim isArray = member.Dims.Count > 0
            data.AddRange(BitConverter.GetBytes(CUShort(If(isArray, member.Dims(0), member.Bit))))
            data.AddRange(BitConverter.GetBytes(CUShort(TypeCode(member.Type) Or If(isArray, &H2000, 0))))
            data.AddRange(BitConverter.GetBytes(member.Offset))
        Next
        For Each name In {template.Name}.Concat(template.Members.Select(Function(m) m.Name))
            data.AddRange(Encoding.ASCII.GetBytes(name))
            data.Add(0)
        Next
        While data.Count Mod 4 <> 0
            data.Add(0)
        End While
        Return data.ToArray()
    End Function

    ''' <summary>A template's structure code, a code written as "0x…", or CIPConstants' TYPE_ code of an atomic type.</summary>
    Private Function TypeCode(typeName As String) As UShort
        Dim template = _data.Templates.FirstOrDefault(Function(t) t.Name = typeName)
        If template IsNot Nothing Then Return CUShort(TYPE_STRUCT Or template.Id)
        If typeName.StartsWith("0x") Then Return Convert.ToUInt16(typeName.Substring(2), 16)
        Return CUShort(GetType(CIPConstants).GetField("TYPE_" & typeName).GetValue(Nothing))
    End Function

    ''' <summary>Reply service, reserved, general status, extended status size and words, then data.</summary>
    Private Shared Function Reply(service As Byte, status As Byte, Optional extendedStatus As UShort() = Nothing, Optional data As IEnumerable(Of Byte) = Nothing) As Byte()
        Dim packet As New List(Of Byte) From {CByte(service Or &H80), 0, status, CByte(If(extendedStatus?.Length, 0))}
        For Each word In If(extendedStatus, {})
            packet.AddRange(BitConverter.GetBytes(word))
        Next
        If data IsNot Nothing Then packet.AddRange(data)
        Return packet.ToArray()
    End Function

    ''' <summary>The request path's class, instance and program segments, and where the request data starts.</summary>
    Private Class RequestPath
        Public ReadOnly ClassId As Integer
        Public ReadOnly InstanceId As Integer
        Public ReadOnly ProgramName As String
        Public ReadOnly DataStart As Integer

        Public Sub New(request As Byte())
            DataStart = 2 + request(1) * 2
            Dim i = 2
            While i < DataStart
                Select Case request(i)
                    Case &H91
                        ' ANSI extended symbol segment: length, name, padded to a word.
                        ProgramName = Encoding.ASCII.GetString(request, i + 2, request(i + 1))
                        i += 2 + request(i + 1) + (request(i + 1) Mod 2)
                    Case &H20
                        ClassId = request(i + 1)
                        i += 2
                    Case &H24
                        InstanceId = request(i + 1)
                        i += 2
                    Case &H25
                        InstanceId = BitConverter.ToUInt16(request, i + 2)
                        i += 4
                    Case &H26
                        InstanceId = CInt(BitConverter.ToUInt32(request, i + 2))
                        i += 6
                    Case Else
                        i += 2
                End Select
            End While
        End Sub
    End Class
End Class

Module PlcSimulatorProgram
    ''' <summary>Serves the data file named on the command line, or devices.json beside the program.</summary>
    Sub Main(args As String())
        Dim dataFile = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "devices.json"))
        Using simulator As New PlcSimulator(dataFile)
            simulator.Start()
            For Each device In simulator.Devices
                Console.WriteLine($"{device.Address}:{DEFAULT_PORT}  {device.Name}  ({device.Slots.Count} slot(s) filled)")
            Next
            Console.WriteLine($"ListIdentity on {PlcSimulator.BROADCAST_ADDRESS} is answered by every device. Ctrl+C stops.")
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub
End Module
