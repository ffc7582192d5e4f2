Imports System.Net.Sockets
Imports System.Threading

Public Class CIPTagBrowser
    Implements IDisposable

    ' Network connection
    Private _client As TcpClient
    Private _stream As NetworkStream
    Private _sessionHandle As UInt32

    ' Connection parameters
    Private ReadOnly _ipAddress As String
    Private ReadOnly _port As Integer
    Private ReadOnly _isStandalone As Boolean
    Private ReadOnly _slot As Byte
    Private ReadOnly _sendTimeout As Integer
    Private ReadOnly _receiveTimeout As Integer

    ' State
    Private _disposed As Boolean

    ' Template cache for UDT definitions
    Private ReadOnly _templateCache As New Dictionary(Of UInt16, TemplateDefinition)

    ' Event for status updates
    Public Event StatusUpdate As EventHandler(Of StatusUpdateEventArgs)

    Protected Overridable Sub OnStatusUpdate(message As String)
        ' Handlers run synchronously on the calling thread, inside the network loops, so a slow
        ' handler slows the transfer.
        RaiseEvent StatusUpdate(Me, New StatusUpdateEventArgs(message))
    End Sub

    ' Public properties
    Public ReadOnly Property IPAddress As String
        Get
            Return _ipAddress
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            Return _port
        End Get
    End Property

    Public ReadOnly Property IsStandalone As Boolean
        Get
            Return _isStandalone
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' A TCP connection alone is not enough. No request is valid without a nonzero session
            ' handle.
            Return _client IsNot Nothing AndAlso _client.Connected AndAlso _sessionHandle <> 0
        End Get
    End Property

    Public ReadOnly Property SessionHandle As UInt32
        Get
            Return _sessionHandle
        End Get
    End Property

    ''' <summary>
    ''' Gets the cache of discovered templates (UDT definitions)
    ''' </summary>
    Public ReadOnly Property TemplateCache As Dictionary(Of UInt16, TemplateDefinition)
        Get
            Return _templateCache
        End Get
    End Property

    ''' <summary>
    ''' Create a new CIP Tag Browser instance
    ''' </summary>
    Public Sub New(ipAddress As String, Optional port As Integer = DEFAULT_PORT, Optional isStandalone As Boolean = False, Optional slot As Byte = 0, Optional sendTimeout As Integer = DEFAULT_SEND_TIMEOUT, Optional receiveTimeout As Integer = DEFAULT_RECEIVE_TIMEOUT)
        _ipAddress = ipAddress
        _port = port
        _isStandalone = isStandalone
        _slot = slot
        _sendTimeout = sendTimeout
        _receiveTimeout = receiveTimeout
    End Sub

    ''' <summary>
    ''' Connect to the Rockwell controller and register session
    ''' </summary>
    Public Function Connect() As Boolean
        ' A connection made before is closed, not left open behind the new one.
        Disconnect()
        Try
            _client = New TcpClient()
            _client.ReceiveTimeout = _receiveTimeout
            _client.SendTimeout = _sendTimeout
            _client.Connect(_ipAddress, _port)
            _stream = _client.GetStream()

            ' Registration must precede every other request, because each SendRRData header
            ' carries this handle.
            _sessionHandle = RegisterSession()

            If _sessionHandle = 0 Then
                OnStatusUpdate("Failed to register session")
                Disconnect()
                Return False
            End If

            OnStatusUpdate($"Connected. Session: 0x{_sessionHandle:X8}")
            Return True

        Catch ex As Exception
            OnStatusUpdate($"Connection error: {ex.Message}")
            Disconnect()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disconnect from the controller
    ''' </summary>
    Public Sub Disconnect()
        Try
            ' UnregisterSession needs both a live handle and an open stream.
            If _sessionHandle <> 0 AndAlso _stream IsNot Nothing Then
                UnregisterSession()
            End If
        Catch
            ' Ignore disconnect errors
        Finally
            ' The socket is closed even when the peer has dropped the connection.
            _stream?.Close()
            _client?.Close()
            _sessionHandle = 0
        End Try
    End Sub

    ''' <summary>
    ''' Register CIP session
    ''' </summary>
    Private Function RegisterSession() As UInt32
        ' The encapsulation header is 24 bytes: command, length, session handle, status, 8-byte
        ' sender context and options. Registration adds 4 data bytes (protocol version 1, option
        ' flags 0), hence length 4.
        Dim request = New List(Of Byte)

        request.AddRange(BitConverter.GetBytes(CMD_REGISTER_SESSION))  ' Command
        request.AddRange(BitConverter.GetBytes(CType(4, UInt16)))    ' Length
        request.AddRange(BitConverter.GetBytes(CType(0, UInt32)))    ' Session handle (0 for registration)
        request.AddRange(BitConverter.GetBytes(CType(0, UInt32)))    ' Status
        request.AddRange(New Byte(7) {})                             ' Sender context
        request.AddRange(BitConverter.GetBytes(CType(0, UInt32)))    ' Options
        request.AddRange(BitConverter.GetBytes(CType(1, UInt16)))    ' Protocol version
        request.AddRange(BitConverter.GetBytes(CType(0, UInt16)))    ' Options flags

        _stream.Write(request.ToArray(), 0, request.Count)

        ' The reply is the 24-byte header plus the same 4 data bytes, 28 in all.
        Dim response = New Byte(27) {}
        Dim bytesRead = _stream.Read(response, 0, response.Length)

        ' The handle sits at header offset 4. A single Read may return fewer bytes, and anything
        ' under 8 yields 0, which Connect treats as failure.
        If bytesRead >= 8 Then
            Return BitConverter.ToUInt32(response, 4)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Unregister CIP session
    ''' </summary>
    Private Sub UnregisterSession()
        Dim request = New List(Of Byte)

        request.AddRange(BitConverter.GetBytes(CMD_UNREGISTER_SESSION))  ' Command
        request.AddRange(BitConverter.GetBytes(CType(0, UInt16)))    ' Length
        request.AddRange(BitConverter.GetBytes(_sessionHandle))      ' Session handle
        ' These 16 bytes fill status, sender context and options to complete the 24-byte header.
        ' No reply is read.
        request.AddRange(New Byte(15) {})                            ' Rest

        _stream.Write(request.ToArray(), 0, request.Count)
    End Sub

    ''' <summary>
    ''' Get list of program names from controller
    ''' </summary>
    Public Function GetProgramNames() As List(Of String)
        OnStatusUpdate("Retrieving program names...")

        Dim programs = New List(Of String)

        ' The silent listing is used, so only program finds are reported.
        Dim symbols = GetSymbolInstancesSilent(Nothing)  ' Nothing = controller scope

        ' Look for program symbols - they typically have names starting with "Program:"
        For Each symbol In symbols
            ' Only controller-scope names beginning with "Program:" (case-sensitive) count as
            ' programs. The prefixed name is kept so it can be used directly as a scope segment.
            If symbol.SymbolName.StartsWith("Program:") Then
                Dim progName = symbol.SymbolName
                If Not programs.Contains(progName) Then
                    programs.Add(progName)
                    OnStatusUpdate($"Found program: {progName}")
                End If
            End If
        Next

        OnStatusUpdate($"Found {programs.Count} program(s)")
        Return programs
    End Function

    ''' <summary>
    ''' Get list of program names without the "Program:" prefix
    ''' </summary>
    Public Function GetProgramNamesShort() As List(Of String)
        Dim longNames = GetProgramNames()
        Dim shortNames = New List(Of String)

        For Each name In longNames
            If name.StartsWith("Program:") Then
                ' "Program:" is 8 characters, so "Program:MainProgram" becomes "MainProgram".
                shortNames.Add(name.Substring(8))  ' Remove "Program:" prefix
            Else
                shortNames.Add(name)
            End If
        Next

        Return shortNames
    End Function

    ''' <summary>
    ''' Get tags for all scopes (controller and all programs)
    ''' Returns a dictionary with scope name as key and list of tags as value
    ''' </summary>
    Public Function GetAllProgramTags() As Dictionary(Of String, List(Of SymbolInstance))
        Dim allTags = New Dictionary(Of String, List(Of SymbolInstance))

        ' Get controller tags
        OnStatusUpdate("Retrieving controller tags...")
        Dim controllerTags = GetControllerTags()
        allTags("Controller") = controllerTags

        ' Get program names and retrieve tags for each
        Dim programNames = GetProgramNames()
        For Each progName In programNames
            OnStatusUpdate($"Retrieving tags from {progName}...")
            Dim progTags = GetProgramTags(progName)
            ' Program names keep their "Program:" prefix, so they work with GetProgramTags and
            ' become keys alongside "Controller".
            allTags(progName) = progTags
        Next

        Return allTags
    End Function

    ''' <summary>
    ''' Get all tag symbols from the controller (silent, no events)
    ''' </summary>
    Public Function GetSymbolInstancesSilentPublic(programName As String) As List(Of SymbolInstance)
        Return GetSymbolInstancesSilent(programName)
    End Function

    ''' <summary>
    ''' Get tags for a specific scope. This is the primary method for retrieving tags.
    ''' </summary>
    ''' <param name="scope">The scope to retrieve tags from. Use "Controller" (or empty) for controller-scoped tags, 
    ''' or the program name (e.g., "MainProgram") for program-scoped tags.</param>
    ''' <param name="sorted">If True, returns tags sorted in natural order. Default is True.</param>
    ''' <returns>List of tags with their metadata.</returns>
    Public Function GetTags(scope As String, Optional sorted As Boolean = True) As List(Of SymbolInstance)
        Dim programName As String = Nothing

        If String.IsNullOrEmpty(scope) OrElse
           scope.Equals("Controller", StringComparison.OrdinalIgnoreCase) OrElse
           scope.Equals("Controller Tags", StringComparison.OrdinalIgnoreCase) Then
            ' Controller-scoped tags
            programName = Nothing
        ElseIf scope.StartsWith("Program:", StringComparison.OrdinalIgnoreCase) Then
            ' Already has prefix
            programName = scope
        Else
            ' Program name - add prefix
            programName = "Program:" & scope
        End If

        ' Nothing selects controller scope. A scope already starting with "program:" in any letter
        ' case is passed on unchanged.
        Dim tags = GetSymbolInstancesSilent(programName)

        If sorted Then
            ' The new list is sorted in place. With sorted False, the tags stay in the order the
            ' controller returned them.
            tags.Sort(SymbolInstanceNaturalSortComparer.Instance)
        End If

        Return tags
    End Function

    ''' <summary>
    ''' Get all tag symbols from the controller (silent, no events)
    ''' </summary>
    Private Function GetSymbolInstancesSilent(programName As String) As List(Of SymbolInstance)
        ' This follows the same paging and parsing as GetSymbolInstances but raises no
        ' StatusUpdate events. Any failure just ends the listing with what was parsed so far.
        Dim symbols = New List(Of SymbolInstance)
        Dim nextInstance As UInt32 = 0
        Dim maxIterations = 100
        Dim iteration = 0

        Do
            iteration += 1
            If iteration > maxIterations Then
                Exit Do
            End If

            Dim response = SendGetInstanceAttributeList(programName, nextInstance)
            If response Is Nothing OrElse response.Length < 46 Then
                Exit Do
            End If

            ' This uses the same fixed reply layout as GetSymbolInstances: general status at byte
            ' 42 and extended status size at 43.
            Dim status = response(42)
            Dim extStatusSize = response(43)
            Dim dataStart = 44 + (extStatusSize * 2)

            If status <> STATUS_SUCCESS AndAlso status <> STATUS_PARTIAL_TRANSFER Then
                Exit Do
            End If

            Dim offset = dataStart
            Dim parsedCount = 0
            Dim lastId = nextInstance
            Dim parseErrors = 0

            Do While offset < response.Length - 6
                Try
                    Dim instanceId = BitConverter.ToUInt32(response, offset)
                    offset += 4

                    Dim nameLength = BitConverter.ToUInt16(response, offset)
                    offset += 2

                    If nameLength = 0 OrElse nameLength > 200 Then
                        Exit Do
                    End If

                    If offset + nameLength > response.Length Then
                        Exit Do
                    End If

                    Dim symbolName = Text.Encoding.ASCII.GetString(response, offset, nameLength).TrimEnd(Chr(0))
                    offset += nameLength

                    If offset + 2 > response.Length Then Exit Do
                    Dim symbolType = BitConverter.ToUInt16(response, offset)
                    offset += 2

                    If offset + 12 > response.Length Then Exit Do
                    Dim dim1 = BitConverter.ToUInt32(response, offset)
                    offset += 4
                    Dim dim2 = BitConverter.ToUInt32(response, offset)
                    offset += 4
                    Dim dim3 = BitConverter.ToUInt32(response, offset)
                    offset += 4

                    Dim symbol = New SymbolInstance()
                    symbol.InstanceId = instanceId
                    symbol.SymbolName = symbolName
                    symbol.SymbolType = symbolType
                    symbol.ArrayDimension1 = dim1
                    symbol.ArrayDimension2 = dim2
                    symbol.ArrayDimension3 = dim3

                    If Not symbolName.StartsWith("__") AndAlso Not String.IsNullOrEmpty(symbolName) Then
                        symbols.Add(symbol)
                        parsedCount += 1
                    End If

                    lastId = instanceId

                Catch ex As Exception
                    parseErrors += 1
                    If parseErrors > 3 Then Exit Do
                End Try
            Loop

            ' Paging resumes after the last record read, filtered names included, so those are not
            ' requested again.
            nextInstance = CUInt(lastId + 1)

            ' The listing stops on any final status, or on a partial page that kept no tags.
            If status <> STATUS_PARTIAL_TRANSFER OrElse parsedCount = 0 Then
                Exit Do
            End If

        Loop

        Return symbols
    End Function

    ''' <summary>
    ''' Get all tags from the controller scope
    ''' </summary>
    Public Function GetControllerTags() As List(Of SymbolInstance)
        OnStatusUpdate("Retrieving controller tags...")
        Return GetSymbolInstances(Nothing)
    End Function

    ''' <summary>
    ''' Get all tags from a specific program
    ''' </summary>
    Public Function GetProgramTags(programName As String) As List(Of SymbolInstance)
        OnStatusUpdate($"Retrieving tags from {programName}...")
        Return GetSymbolInstances(programName)
    End Function

    ''' <summary>
    ''' Internal method to get all symbol instances
    ''' Handles partial transfers for large controllers
    ''' </summary>
    Private Function GetSymbolInstances(programName As String) As List(Of SymbolInstance)
        Dim symbols = New List(Of SymbolInstance)
        Dim nextInstance As UInt32 = 0  ' Start from beginning
        Dim maxIterations = 100  ' Safety limit (high for large controllers)
        Dim iteration = 0

        OnStatusUpdate($"Starting tag retrieval for: {If(String.IsNullOrEmpty(programName), "Controller", programName)}")

        Do
            iteration += 1
            ' At most 100 pages are read per scope. Hitting the cap returns the tags gathered so
            ' far with no error.
            If iteration > maxIterations Then
                OnStatusUpdate("Max iterations reached - stopping")
                Exit Do
            End If

            OnStatusUpdate($"Iteration {iteration}: Requesting tags starting at instance {nextInstance}...")

            ' Send Get_Instance_Attribute_List request
            Dim response = SendGetInstanceAttributeList(programName, nextInstance)
            If response Is Nothing Then
                OnStatusUpdate("ERROR: No response received")
                Exit Do
            End If

            OnStatusUpdate($"Got response: {response.Length} bytes")

            ' The first 44 bytes end with the extended status size. Requiring 46 guarantees at
            ' least one more word before any parsing starts.
            If response.Length < 46 Then
                OnStatusUpdate($"ERROR: Response too short: {response.Length} bytes")
                Exit Do
            End If

            ' Byte 40 should be 0xD5
            ' Byte 41 is reserved (may be 0x00)
            ' Byte 42 = CIP status (0x00 = success, 0x06 = partial transfer)
            ' Byte 43 = Extended status size
            ' Data starts after extended status

            Dim replyService = response(40)
            ' The reply is read at fixed offsets. The 24 header bytes, plus the interface handle
            ' (4), timeout (2), item count (2), null address item (4) and data item type and
            ' length (4), make 40. So byte 40 is the reply service, 42 the general status and 43
            ' the extended status size.
            Dim status = response(42)
            Dim extStatusSize = response(43)
            ' The extended status size counts 16-bit words, so one extended word moves the data
            ' from byte 44 to byte 46.
            Dim dataStart = 44 + (extStatusSize * 2)

            OnStatusUpdate($"Reply: 0x{replyService:X2}, Status: 0x{status:X2}, ExtSize: {extStatusSize}, DataStart: {dataStart}")

            If status <> STATUS_SUCCESS AndAlso status <> STATUS_PARTIAL_TRANSFER Then
                OnStatusUpdate($"ERROR: CIP status 0x{status:X2}")
                Exit Do
            End If

            ' Parse instances from the data
            Dim offset = dataStart
            Dim parsedCount = 0
            Dim lastId = nextInstance
            Dim parseErrors = 0

            ' Each record needs 4 bytes of instance ID and 2 of name length before the bounded
            ' reads below. A tail of 6 bytes or fewer ends the page.
            Do While offset < response.Length - 6
                Try
                    ' Instance ID (4 bytes)
                    Dim instanceId = BitConverter.ToUInt32(response, offset)
                    offset += 4

                    ' Name Length (2 bytes)
                    Dim nameLength = BitConverter.ToUInt16(response, offset)
                    offset += 2

                    ' A zero or over-200 name length is treated as the end of usable data for this
                    ' page, not as an error. The tags already gathered are kept.
                    If nameLength = 0 OrElse nameLength > 200 Then
                        OnStatusUpdate($"Parse stop: Invalid name length {nameLength} at offset {offset - 2}")
                        Exit Do
                    End If

                    If offset + nameLength > response.Length Then
                        OnStatusUpdate("Parse stop: Name extends past response end")
                        Exit Do
                    End If

                    ' Name (N bytes)
                    Dim symbolName = Text.Encoding.ASCII.GetString(response, offset, nameLength).TrimEnd(Chr(0))
                    offset += nameLength

                    ' Symbol Type (2 bytes)
                    If offset + 2 > response.Length Then
                        OnStatusUpdate("Parse stop: No room for type")
                        Exit Do
                    End If
                    Dim symbolType = BitConverter.ToUInt16(response, offset)
                    offset += 2

                    ' Array Dimensions (12 bytes: 3 x 4 bytes)
                    If offset + 12 > response.Length Then
                        OnStatusUpdate("Parse stop: No room for dimensions")
                        Exit Do
                    End If

                    Dim dim1 = BitConverter.ToUInt32(response, offset)
                    offset += 4
                    Dim dim2 = BitConverter.ToUInt32(response, offset)
                    offset += 4
                    Dim dim3 = BitConverter.ToUInt32(response, offset)
                    offset += 4

                    ' Create symbol instance
                    Dim symbol = New SymbolInstance()
                    symbol.InstanceId = instanceId
                    symbol.SymbolName = symbolName
                    symbol.SymbolType = symbolType
                    symbol.ArrayDimension1 = dim1
                    symbol.ArrayDimension2 = dim2
                    symbol.ArrayDimension3 = dim3

                    ' Add to list (filter out system/internal tags for cleaner output)
                    If Not symbolName.StartsWith("__") AndAlso Not String.IsNullOrEmpty(symbolName) Then
                        symbols.Add(symbol)
                        parsedCount += 1

                        ' Only the first three kept tags of each page are reported.
                        If parsedCount <= 3 Then
                            Dim dimInfo = ""
                            If dim1 > 0 Then dimInfo = $", Dim=[{dim1}"
                            If dim2 > 0 Then dimInfo &= $",{dim2}"
                            If dim3 > 0 Then dimInfo &= $",{dim3}"
                            If dimInfo.Length > 0 Then dimInfo &= "]"
                            OnStatusUpdate($"  Tag: {symbolName} (ID:{instanceId}, Type:0x{symbolType:X4}{dimInfo})")
                        End If
                    End If

                    lastId = instanceId

                Catch ex As Exception
                    parseErrors += 1
                    If parseErrors > 3 Then
                        OnStatusUpdate("Too many parse errors - stopping")
                        Exit Do
                    End If
                End Try
            Loop

            OnStatusUpdate($"Parsed {parsedCount} tags this response (total: {symbols.Count}), last ID: {lastId}")

            ' Prepare for next iteration (if CIP status is 0x06)
            nextInstance = CUInt(lastId + 1)

            ' The next page starts at lastId + 1, and lastId counts filtered "__" names too. Any
            ' status other than 0x06 means no further instances.
            If status <> STATUS_PARTIAL_TRANSFER Then
                ' Transfer complete
                OnStatusUpdate($"Transfer complete (status 0x{status:X2})")
                Exit Do
            End If

            ' If we got a partial transfer but didn't parse any tags, 
            ' something is wrong - stop to avoid infinite loop
            If parsedCount = 0 Then
                ' parsedCount counts only kept tags, so a partial page holding nothing but "__"
                ' names also ends the listing here.
                OnStatusUpdate("WARNING: No symbols parsed but got partial transfer - stopping to avoid infinite loop")
                Exit Do
            End If

            OnStatusUpdate($"Partial transfer - continuing with instance {nextInstance}...")

        Loop

        OnStatusUpdate($"=== Finished: {symbols.Count} total tags retrieved ===")

        Return symbols
    End Function

    ''' <summary>
    ''' Send Get_Instance_Attribute_List request (service 0x55)
    ''' </summary>
    Private Function SendGetInstanceAttributeList(programName As String, startInstance As UInt32) As Byte()
        ' Build the request manually
        Dim request = New List(Of Byte)

        ' Service code: 0x55 = Get_Instance_Attribute_List
        request.Add(SVC_GET_INSTANCE_ATTR_LIST)

        ' Build the path to Symbol Object class (0x6B)
        Dim path = New List(Of Byte)

        ' If program name specified, add program scope
        If Not String.IsNullOrEmpty(programName) Then
            ' ANSI Extended Symbol Segment for program name: 0x91, length, name bytes
            Dim nameBytes = System.Text.Encoding.ASCII.GetBytes(programName)
            path.Add(&H91)
            ' CByte throws OverflowException for names longer than 255 ASCII bytes. The length
            ' byte counts name bytes only, not the pad.
            path.Add(CByte(nameBytes.Length))
            path.AddRange(nameBytes)
            ' Pad to word boundary if needed
            If nameBytes.Length Mod 2 <> 0 Then
                ' The pad keeps the path a whole number of 16-bit words, because the path size is
                ' sent as path.Count \ 2. "Program:Main" is 12 bytes, giving a 14-byte segment.
                ' "Program:Mains" is 13 bytes plus the pad, giving 16.
                path.Add(&H0)
            End If
        End If

        ' Class segment for Symbol Object: 0x20 0x6B
        path.Add(&H20)
        ' Without a program segment the path is 20 6B 25 00 lo hi: six bytes, or three words;
        ' an instance above 65535 takes 20 6B 26 00 and four bytes: four words.
        path.Add(CLASS_SYMBOL)

        ' Instance segment
        If startInstance <= 65535 Then
            ' 16-bit instance: 0x25 0x00 instance_lo instance_hi
            path.Add(&H25)
            path.Add(&H0)
            path.AddRange(BitConverter.GetBytes(CType(startInstance And 65535, UInt16)))
        Else
            ' Larger instance: 32-bit segment: 0x26 0x00 and four instance bytes
            path.Add(&H26)
            path.Add(&H0)
            path.AddRange(BitConverter.GetBytes(startInstance))
        End If

        ' Request path size in words
        request.Add(CByte(path.Count \ 2))

        ' Append the path
        request.AddRange(path)

        ' Number of attributes: 3
        request.AddRange(BitConverter.GetBytes(CType(3, UInt16)))

        ' Attribute 1: Symbol Name (0x0001)
        request.AddRange(BitConverter.GetBytes(CType(1, UInt16)))

        ' Attribute 2: Symbol Type (0x0002)
        request.AddRange(BitConverter.GetBytes(CType(2, UInt16)))

        ' Attribute 8 (0x0008)
        request.AddRange(BitConverter.GetBytes(CType(8, UInt16)))

        ' Records come back in request order: instance ID, name (attribute 1: UInt16 length plus
        ' ASCII), type (attribute 2) and three UInt32 dimensions (attribute 8). Changing the
        ' attribute list means changing both listing parsers.
        Return SendUnconnectedSend(request.ToArray())
    End Function

    ''' <summary>
    ''' Get template definition for a UDT by its template instance ID
    ''' </summary>
    ''' <param name="templateInstanceId">The template instance ID from the symbol's type attribute</param>
    ''' <param name="tagNameHint">Optional hint for built-in template lookup</param>
    ''' <returns>Template definition or Nothing if not found</returns>
    Public Function GetTemplateDefinition(templateInstanceId As UInt16, Optional tagNameHint As String = "") As TemplateDefinition
        ' Check cache first
        If _templateCache.ContainsKey(templateInstanceId) Then
            ' Cached entries are returned without any network traffic. This includes built-in
            ' definitions and templates that read no members.
            Return _templateCache(templateInstanceId)
        End If

        OnStatusUpdate($"Reading template {templateInstanceId}...")

        ' Get template attributes (size, member count)
        Dim template As TemplateDefinition = GetTemplateAttributes(templateInstanceId)
        If template Is Nothing Then
            ' A failed attribute read is not cached, so the next call queries the controller
            ' again.
            Return Nothing
        End If

        ' Read template definition (member list)
        ReadTemplateMembers(template)

        ' Check if we got predefined data (just a handle, no real members)
        ' This happens for built-in Rockwell structures like TIMER, COUNTER, etc.
        If template.IsPredefined OrElse template.Members.Count = 0 Then
            ' Try to get member definitions from our built-in library
            Dim templateName = If(Not String.IsNullOrEmpty(template.TemplateName), template.TemplateName, tagNameHint)
            ' The hint is used only when the template has no name. GetAllTemplates passes a tag
            ' name here, not a type name.
            Dim builtIn = BuiltInTemplates.GetBuiltInTemplate(templateInstanceId, templateName, template.StructureSize, template.MemberCount, template.TemplateHandle)

            If builtIn IsNot Nothing Then
                OnStatusUpdate($"Using built-in definition for {builtIn.TemplateName}")
                _templateCache(templateInstanceId) = builtIn
                Return builtIn
            End If
        End If

        ' Cache the result
        _templateCache(templateInstanceId) = template

        ' If no built-in definition matches, the template read from the controller is cached even
        ' with no members.
        Return template
    End Function

    ''' <summary>
    ''' Get all templates needed for the given tags, reading only unique ones
    ''' </summary>
    ''' <param name="tags">List of tags to get template definitions for</param>
    ''' <returns>Dictionary of template ID -> definition</returns>
    Public Function GetAllTemplates(tags As List(Of SymbolInstance)) As Dictionary(Of UInt16, TemplateDefinition)
        ' Collect unique template IDs (initially from tag types)
        Dim templateIds As New Dictionary(Of UInt16, String) ' ID -> Name hint
        Dim uniqueIds As New HashSet(Of UInt16)
        Dim processedIds As New HashSet(Of UInt16)

        For Each tag In tags
            If tag.IsStructure AndAlso tag.TemplateInstanceId > 0 Then
                uniqueIds.Add(tag.TemplateInstanceId)
                If Not templateIds.ContainsKey(tag.TemplateInstanceId) Then
                    ' The first tag seen for each template ID supplies its name hint.
                    templateIds(tag.TemplateInstanceId) = tag.SymbolName
                End If
            End If
        Next

        OnStatusUpdate($"Found {uniqueIds.Count} unique UDT types to retrieve...")

        ' Read each template (and discover nested templates)
        For Each templateId In uniqueIds
            Dim nameHint = If(templateIds.ContainsKey(templateId), templateIds(templateId), "")
            GetTemplateDefinition(templateId, nameHint)
        Next

        ' Now recursively find nested templates that aren't cached yet
        Dim maxDepth = 20 ' Safety limit for deeply nested structures
        ' Each pass reads templates nested one level deeper. At most 20 levels are followed, and
        ' anything deeper stays unread.
        For depth As Integer = 0 To maxDepth - 1
            Dim newTemplates As New HashSet(Of UInt16)

            ' Find nested templates in all cached templates that we haven't processed yet
            For Each kvp In _templateCache.ToList()
                If processedIds.Contains(kvp.Key) Then Continue For
                ' processedIds keeps a template's members from being scanned again on later
                ' passes.
                processedIds.Add(kvp.Key)

                For Each member In kvp.Value.Members
                    If member.IsStructure AndAlso member.NestedTemplateId > 0 Then
                        If Not _templateCache.ContainsKey(member.NestedTemplateId) Then
                            newTemplates.Add(member.NestedTemplateId)
                        End If
                    End If
                Next
            Next

            ' If no new templates found, we're done
            If newTemplates.Count = 0 Then Exit For

            ' Get the new nested templates
            For Each nestedId In newTemplates
                GetTemplateDefinition(nestedId, "")
            Next
        Next

        ' The whole live cache is returned, shared with TemplateCache. It includes templates from
        ' earlier calls, not only those for these tags.
        Return _templateCache
    End Function

    ''' <summary>
    ''' Get template attributes (structure size, member count)
    ''' </summary>
    Private Function GetTemplateAttributes(templateInstanceId As UInt16) As TemplateDefinition
        ' Build Get_Attribute_All request for template instance
        ' Class: 0x6C (Template), Instance: templateInstanceId
        Dim request = New List(Of Byte)

        ' Service: Get_Attribute_All (0x01)
        request.Add(SVC_GET_ATTRIBUTES_ALL)

        ' Path size: 3 words (0x03)
        request.Add(&H3)

        ' Class segment: 0x20 0x6C (Template object)
        request.Add(&H20)
        request.Add(CLASS_TEMPLATE)

        ' Instance segment: 0x25 0x00 xx xx (16-bit instance ID)
        request.Add(&H25)
        request.Add(&H0)
        ' The template ID is sent as a 16-bit instance, giving the three-word path 20 6C 25 00 lo
        ' hi.
        request.AddRange(BitConverter.GetBytes(templateInstanceId))

        Dim response = SendUnconnectedSend(request.ToArray())
        If response Is Nothing OrElse response.Length < 46 Then
            OnStatusUpdate($"GetTemplateAttributes: No/short response for template {templateInstanceId}")
            Return Nothing
        End If

        Dim status = response(42)
        If status <> STATUS_SUCCESS Then
            OnStatusUpdate($"GetTemplateAttributes: Error status 0x{status:X2} for template {templateInstanceId}")
            Return Nothing
        End If

        ' The Get_Attribute_All response for a template:
        ' Bytes 40-41: Reply service + reserved
        ' Byte 42: Status
        ' Byte 43: Extended status size
        ' Then attribute data

        Dim extStatusSize = response(43)
        Dim dataStart = 44 + (extStatusSize * 2)

        Dim template As New TemplateDefinition()
        template.TemplateInstanceId = templateInstanceId

        ' Parse template attributes
        ' Note: For built-in/predefined templates, the response may be truncated
        Dim offset = dataStart

        ' Attribute 4: Template Handle (2 bytes)
        If offset + 2 <= response.Length Then
            ' Fields are read in the order handle, member count, structure size, definition size.
            ' A truncated reply leaves the remaining fields at their defaults.
            template.TemplateHandle = BitConverter.ToUInt16(response, offset)
            offset += 2
        End If

        ' Attribute 1: Member Count (2 bytes)
        If offset + 2 <= response.Length Then
            template.MemberCount = BitConverter.ToUInt16(response, offset)
            offset += 2
        End If

        ' Attribute 2: Structure Size (2 bytes)
        If offset + 2 <= response.Length Then
            template.StructureSize = BitConverter.ToUInt16(response, offset)
            offset += 2
        End If

        ' Attribute 5: Definition Size (4 bytes) - in 32-bit words, convert to bytes
        If offset + 4 <= response.Length Then
            ' The controller reports the definition size in 32-bit words, so 48 words become 192
            ' bytes.
            template.DefinitionSize = CUInt(BitConverter.ToUInt32(response, offset) * 4)
            offset += 4
        End If

        OnStatusUpdate($"Template {templateInstanceId}: Handle=0x{template.TemplateHandle:X4}, Members={template.MemberCount}, StructSize={template.StructureSize}, DefSize={template.DefinitionSize} bytes")

        Return template
    End Function

    ''' <summary>
    ''' Read template member list
    ''' Template member list is accessed via Read_Tag on the template object with @ (instance) addressing
    ''' </summary>
    Private Sub ReadTemplateMembers(template As TemplateDefinition)
        Dim memberData = New List(Of Byte)
        Dim byteOffset As UInt32 = 0
        Dim maxIterations = 100  ' Safety limit (need enough for large templates)
        Dim iteration = 0
        Dim maxChunkSize As UInt16 = 250
        ' The first request asks for at most 250 bytes. A DefinitionSize of 600 is read as 250,
        ' 250, then 100.
        Dim chunkSize As UInt16 = CUShort(Math.Min(CInt(template.DefinitionSize), CInt(maxChunkSize)))

        OnStatusUpdate($"ReadTemplateMembers: Starting for template {template.TemplateInstanceId}, DefSize={template.DefinitionSize}")

        Do
            iteration += 1
            ' At most 100 requests are made per template, which is up to 25,000 bytes at 250 per
            ' chunk.
            If iteration > maxIterations Then
                OnStatusUpdate($"ReadTemplateMembers: Max iterations reached")
                Exit Do
            End If

            ' Build Read_Tag request for template object with byte offset
            ' Service: 0x4C (Read Tag)
            Dim request = New List(Of Byte)
            request.Add(SVC_READ_TEMPLATE)  ' Read Tag service
            request.Add(&H3)   ' Path size: 3 words
            request.Add(&H20)  ' Class segment
            request.Add(CLASS_TEMPLATE)  ' Template object (0x6C)
            request.Add(&H25)  ' Instance segment
            request.Add(&H0)
            request.AddRange(BitConverter.GetBytes(template.TemplateInstanceId))  ' Instance ID
            ' After the path, each Read_Tag on the template carries a 4-byte byte offset and a
            ' 2-byte length.
            request.AddRange(BitConverter.GetBytes(byteOffset))  ' Byte offset (4 bytes)
            request.AddRange(BitConverter.GetBytes(chunkSize))   ' Chunk size (2 bytes)

            Dim response = SendUnconnectedSend(request.ToArray())
            If response Is Nothing Then
                OnStatusUpdate($"ReadTemplateMembers: No response")
                Exit Do
            End If

            If response.Length < 46 Then
                OnStatusUpdate($"ReadTemplateMembers: Response too short ({response.Length} bytes)")
                Exit Do
            End If

            Dim status = response(42)
            Dim extStatusSize = response(43)
            Dim dataStart = 44 + (extStatusSize * 2)

            If status <> STATUS_SUCCESS AndAlso status <> STATUS_PARTIAL_TRANSFER Then
                ' Extended status follows the general status
                Dim extendedStatus As UInt16 = 0
                ' Only the first extended status word is read, at byte 44.
                If extStatusSize > 0 AndAlso response.Length >= 46 Then
                    extendedStatus = BitConverter.ToUInt16(response, 44)
                End If

                If extendedStatus = &H2105 Then
                    ' Requested range is too large - reduce the chunk and retry
                    Dim remainingBytes = CInt(template.DefinitionSize) - memberData.Count

                    ' At offset 0 the chunk is halved down to 4 bytes: 250, 125, 62, 31, 15, 7, 4.
                    ' If even 4 bytes is refused, the template is marked predefined and read no
                    ' further.
                    If byteOffset = 0 AndAlso memberData.Count = 0 Then
                        If chunkSize > 4 Then
                            chunkSize = CUShort(Math.Max(4, chunkSize \ 2))
                            Continue Do
                        End If
                        OnStatusUpdate($"ReadTemplateMembers: Predefined template {template.TemplateInstanceId} - skipping")
                        template.IsPredefined = True
                        Exit Do
                    End If

                    If remainingBytes <= 0 Then
                        OnStatusUpdate($"ReadTemplateMembers: Complete - {memberData.Count} bytes")
                        Exit Do
                    End If

                    ' Past offset 0 the request is first trimmed to the bytes still expected, then
                    ' halved.
                    If chunkSize > remainingBytes Then
                        chunkSize = CUShort(remainingBytes)
                        Continue Do
                    End If

                    If chunkSize > 4 Then
                        chunkSize = CUShort(Math.Max(4, chunkSize \ 2))
                        Continue Do
                    End If

                    OnStatusUpdate($"ReadTemplateMembers: Complete - {memberData.Count} bytes")
                    Exit Do
                End If
                OnStatusUpdate($"ReadTemplateMembers: Error status 0x{status:X2}, ExtStatus=0x{extendedStatus:X4}")
                Exit Do
            End If

            ' Skip extended status words, get actual data
            Dim responseDataSize = response.Length - dataStart

            ' lastChunkSize keeps the size requested for this reply, because chunkSize is
            ' recomputed below before the completion checks.
            Dim lastChunkSize As Integer = chunkSize  ' Save before we start consuming

            If responseDataSize > 0 Then
                Dim chunk = New Byte(responseDataSize - 1) {}
                Array.Copy(response, dataStart, chunk, 0, responseDataSize)
                memberData.AddRange(chunk)
                ' The offset advances by the bytes actually received, not by chunkSize, so a short
                ' reply is continued from where it ended.
                byteOffset += CUInt(responseDataSize)

                ' Calculate remaining and adjust chunk size for next request
                Dim remaining = CInt(template.DefinitionSize) - memberData.Count
                If remaining > 0 Then
                    chunkSize = CUShort(Math.Min(remaining, CInt(maxChunkSize)))
                Else
                    chunkSize = maxChunkSize
                End If
            Else
                OnStatusUpdate($"ReadTemplateMembers: No data in response")
                Exit Do
            End If

            ' Check if transfer is complete
            Dim totalSize = template.DefinitionSize
            Dim currentSize = memberData.Count

            ' Status 6 = partial transfer
            If status = STATUS_PARTIAL_TRANSFER Then
                ' Status 0x06 always asks for the next chunk, even when DefinitionSize has already
                ' been reached.
                Continue Do
            End If

            If totalSize > 0 AndAlso currentSize >= totalSize Then
                OnStatusUpdate($"ReadTemplateMembers: Transfer complete - {currentSize} bytes")
                Exit Do
            End If

            ' A full chunk with data still missing - keep reading
            If responseDataSize >= lastChunkSize - 4 AndAlso currentSize < totalSize Then
                ' A reply within 4 bytes of the requested size, with data still expected, counts
                ' as a full chunk. Reading then continues even without status 0x06.
                Continue Do
            End If

            OnStatusUpdate($"ReadTemplateMembers: Transfer complete - {currentSize} bytes")
            Exit Do
        Loop

        ' Process template data
        Dim rawData = memberData.ToArray()
        ' The collected bytes are parsed even when empty, as for a predefined template.
        ' ParseTemplateData gets the status callback for its own reports.
        OnStatusUpdate($"ReadTemplateMembers: Total data collected: {rawData.Length} bytes (DefSize={template.DefinitionSize})")

        ' Parse template member list
        TemplateParser.ParseTemplateData(template, rawData, AddressOf OnStatusUpdate)
    End Sub

    ''' <summary>
    ''' Send Unconnected Send to wrap a CIP request
    ''' Returns raw response data for parsing
    ''' </summary>
    Private Function SendUnconnectedSend(embeddedRequest As Byte()) As Byte()
        Dim packet = New List(Of Byte)

        ' CPF data section
        Dim cpfData = New List(Of Byte)
        cpfData.AddRange(BitConverter.GetBytes(CType(0, UInt32)))    ' Interface handle
        cpfData.AddRange(BitConverter.GetBytes(CType(10, UInt16)))   ' Timeout as UInt16 (spec compliant)
        cpfData.AddRange(BitConverter.GetBytes(CType(2, UInt16)))    ' Item count
        cpfData.AddRange(BitConverter.GetBytes(CType(0, UInt16)))    ' Null address item
        cpfData.AddRange(BitConverter.GetBytes(CType(0, UInt16)))    ' Length 0

        ' Standalone mode puts the CIP request straight into the unconnected data item. Otherwise
        ' it is wrapped in an Unconnected Send to the Connection Manager (class 6, instance 1) and
        ' routed. Callers read the target's reply from byte 40 in both modes.
        If _isStandalone Then
            ' Direct Unconnected Data Item
            cpfData.AddRange(BitConverter.GetBytes(CType(178, UInt16)))
            cpfData.AddRange(BitConverter.GetBytes(CType(embeddedRequest.Length, UInt16)))
            cpfData.AddRange(embeddedRequest)
        Else
            ' Wrapped in Unconnected Send
            Dim wrapper = New List(Of Byte)

            wrapper.Add(SVC_UNCONNECTED_SEND)   ' Unconnected Send service
            wrapper.Add(&H2)                    ' Path size
            wrapper.Add(&H20)                   ' Class segment
            wrapper.Add(CLASS_CONN_MANAGER)     ' Connection Manager
            wrapper.Add(&H24)                   ' Instance segment
            wrapper.Add(&H1)
            ' The unconnected timeout is 2^tick ms times the tick count: 2^7 = 128 ms times 0xE9
            ' (233) is about 29.8 seconds.
            wrapper.Add(&H7)                    ' Priority/Time
            wrapper.Add(&HE9)                   ' Connection timeout
            wrapper.AddRange(BitConverter.GetBytes(CType(embeddedRequest.Length, UInt16)))
            wrapper.AddRange(embeddedRequest)

            ' The pad follows the embedded request only. The length field above still holds the
            ' unpadded length.
            If embeddedRequest.Length Mod 2 <> 0 Then
                wrapper.Add(&H0)    ' Pad to even
            End If

            ' The route path is one word: port 1 (backplane), link address = the controller's slot.
            wrapper.Add(&H1)                    ' Path size (route)
            wrapper.Add(&H0)                    ' Reserved
            wrapper.Add(&H1)                    ' Port
            wrapper.Add(_slot)

            ' Unconnected Data Item
            cpfData.AddRange(BitConverter.GetBytes(CType(178, UInt16)))
            cpfData.AddRange(BitConverter.GetBytes(CType(wrapper.Count, UInt16)))
            cpfData.AddRange(wrapper)
        End If

        ' Encapsulation header
        packet.AddRange(BitConverter.GetBytes(CMD_SEND_RR_DATA))            ' Command 0x6F = Send RR Data
        ' Length counts only the CPF bytes after the 24-byte header. ReadResponse reads this same
        ' field back at offset 2.
        packet.AddRange(BitConverter.GetBytes(CType(cpfData.Count, UInt16))) ' Length
        packet.AddRange(BitConverter.GetBytes(_sessionHandle))               ' Session handle
        packet.AddRange(BitConverter.GetBytes(CType(0, UInt32)))             ' Status
        packet.AddRange(New Byte(7) {})                                      ' Sender context
        packet.AddRange(BitConverter.GetBytes(CType(0, UInt32)))             ' Options
        packet.AddRange(cpfData)

        Dim requestPacket = packet.ToArray()
        _stream.Write(requestPacket, 0, requestPacket.Length)

        ' Read response using a more robust approach
        Return ReadResponse()
    End Function

    ''' <summary>
    ''' Read a complete CIP response from the stream
    ''' </summary>
    Private Function ReadResponse() As Byte()
        Try
            ' This is set on every call. A blocking Read that waits longer than 5 seconds throws
            ' an IOException, which the Catch turns into Nothing.
            _stream.ReadTimeout = 5000

            ' First, read the 24-byte encapsulation header
            Dim header = New Byte(23) {}
            Dim totalRead = 0
            Dim startTime = DateTime.Now

            While totalRead < 24
                If (DateTime.Now - startTime).TotalSeconds > 5 Then
                    OnStatusUpdate("Timeout reading header")
                    Return Nothing
                End If

                ' The first Read is made even with nothing buffered, so it blocks for the reply.
                ' Later Reads wait for DataAvailable so a split header does not block.
                If _stream.DataAvailable OrElse totalRead = 0 Then
                    Dim r = _stream.Read(header, totalRead, 24 - totalRead)
                    ' Zero bytes means the peer closed. The loop then sleeps until the 5-second
                    ' wall-clock limit passes.
                    If r = 0 Then
                        Threading.Thread.Sleep(10)
                    Else
                        totalRead += r
                    End If
                Else
                    Threading.Thread.Sleep(10)
                End If
            End While

            ' Extract data length from offset 2-3
            Dim dataLen = BitConverter.ToUInt16(header, 2)

            ' A reply with no data returns only the 24-byte header, which every caller rejects as
            ' shorter than 46 bytes.
            If dataLen = 0 Then
                Return header
            End If

            ' Now read the data portion
            Dim fullResponse = New Byte(23 + dataLen) {}
            ' New Byte(23 + dataLen) holds 24 + dataLen bytes, so a dataLen of 30 gives a 54-byte
            ' reply.
            Array.Copy(header, fullResponse, 24)

            totalRead = 0
            startTime = DateTime.Now
            While totalRead < dataLen
                If (DateTime.Now - startTime).TotalSeconds > 5 Then
                    OnStatusUpdate("Timeout reading data")
                    ' On timeout the buffer is still returned at full length, with its unread tail
                    ' left as zero.
                    Exit While
                End If

                Dim r = _stream.Read(fullResponse, 24 + totalRead, dataLen - totalRead)
                If r = 0 Then
                    Threading.Thread.Sleep(10)
                Else
                    totalRead += r
                End If
            End While

            Return fullResponse

        Catch ex As Exception
            OnStatusUpdate($"Read error: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Dispose resources
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                ' Disconnect runs only for explicit disposal. Calling Dispose a second time does
                ' nothing.
                Disconnect()
            End If
            _disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
