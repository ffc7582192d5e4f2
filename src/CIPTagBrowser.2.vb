Imports System.Collections.ObjectModel

''' <summary>
''' Event class for status update messages
''' </summary>
Public Class StatusUpdateEventArgs
    Inherits EventArgs
    Public ReadOnly Property Message As String

    Public Sub New(ByVal message As String)
        Me.Message = message
    End Sub
End Class

''' <summary>
''' High-level wrapper for browsing Logix programs and tags.
''' </summary>
''' <remarks>
''' LogixDevice provides a simplified interface for discovering and browsing
''' tags on Allen-Bradley Logix PLCs (ControlLogix, CompactLogix, Micro800).
''' 
''' Usage:
'''   Using device As New LogixDevice("203.0.113.10")
'''       device.DownloadDatabase()
'''       For Each prog In device.Programs
'''           Dim tags = prog.GetTagsList()
'''       Next
'''   End Using
''' </remarks>
Public Class LogixDevice
    Implements IDisposable

    ' Private fields
    Private ReadOnly _browser As CIPTagBrowser
    Private ReadOnly _programs As New List(Of LogixProgram)
    Private _controllerTags As List(Of SymbolInstance)
    Private _isConnected As Boolean = False
    Private _disposed As Boolean = False
    Private _templatesLoaded As Boolean = False
    Private _lastError As String = ""
    Private _isStandalone As Boolean = False

    ' Public read-only properties
    ''' <summary>Programs discovered on the device.</summary>
    ''' <remarks>Populated by calling DownloadDatabase()</remarks>
    Public ReadOnly Property Programs As IEnumerable(Of LogixProgram)
        Get
            ' The read-only wrapper is over the live list, so a held reference shows the new
            ' programs after the next DownloadDatabase call.
            Return _programs.AsReadOnly()
        End Get
    End Property

    ''' <summary>Controller-scoped tags (raw SymbolInstance data for advanced use).</summary>
    Public ReadOnly Property ControllerTags As List(Of SymbolInstance)
        Get
            ' Returns the stored list itself; it is Nothing until DownloadDatabase has run.
            Return _controllerTags
        End Get
    End Property

    ''' <summary>True after successful DownloadDatabase() call.</summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    ''' <summary>True if connected in standalone mode (Micro800/MicroLogix).</summary>
    Public ReadOnly Property IsStandalone As Boolean
        Get
            Return _isStandalone
        End Get
    End Property

    ''' <summary>Template cache for UDT expansion (internal use).</summary>
    Public ReadOnly Property TemplateCache As Dictionary(Of UShort, TemplateDefinition)
        Get
            Return _browser.TemplateCache
        End Get
    End Property

    ''' <summary>Underlying browser for advanced scenarios (internal use).</summary>
    Friend ReadOnly Property Browser As CIPTagBrowser
        Get
            Return _browser
        End Get
    End Property

    ''' <summary>Last error message from connection or download operations.</summary>
    Public ReadOnly Property LastError As String
        Get
            Return _lastError
        End Get
    End Property

    ''' <summary>
    ''' Creates a new LogixDevice.
    ''' </summary>
    ''' <param name="connectionString">IP address or "IP,Slot" format (e.g., "203.0.113.10" or "203.0.113.10,0").</param>
    ''' <param name="sendTimeout">TCP send timeout in milliseconds (default 5000).</param>
    ''' <param name="receiveTimeout">TCP receive timeout in milliseconds (default 10000).</param>
    ''' <param name="isStandalone">True for Micro800/MicroLogix (no program scoping). Defaults to False if not specified.</param>
    Public Sub New(connectionString As String, Optional sendTimeout As Integer = DEFAULT_SEND_TIMEOUT, Optional receiveTimeout As Integer = DEFAULT_RECEIVE_TIMEOUT, Optional isStandalone As Boolean? = Nothing)
        ' Parse "IP,Slot" format
        Dim ipAddress As String = connectionString
        Dim slot As Integer = 0
        ' Only the first two comma-separated parts are used; without a comma the whole string
        ' is passed on as the address, untrimmed.
        If connectionString.Contains(",") Then
            Dim parts = connectionString.Split(","c)
            ipAddress = parts(0).Trim()
            If parts.Length > 1 Then
                ' A slot that is not a number leaves slot at 0, because TryParse writes 0 when
                ' it fails.
                Integer.TryParse(parts(1).Trim(), slot)
            End If
        End If

        ' Default to ControlLogix mode (programs)
        ' Explicitly set isStandalone = True for "Controller Tags as local" mode
        _isStandalone = If(isStandalone.HasValue, isStandalone.Value, False)
        ' 44818 is the standard EtherNet/IP TCP port.
        _browser = New CIPTagBrowser(ipAddress, DEFAULT_PORT, _isStandalone, CByte(slot), sendTimeout, receiveTimeout) ' Pass mode, slot and timeouts to browser
        ' Every StatusUpdate message is stored as the last error, so LastError holds the
        ' newest status text from the browser, whether or not it reports a failure.
        AddHandler _browser.StatusUpdate, Sub(sender, e) _lastError = e.Message
    End Sub

    ''' <summary>
    ''' Connects to the PLC and downloads program and controller tag information.
    ''' </summary>
    ''' <remarks>Call this before accessing Programs or ControllerTags.</remarks>
    ''' <exception cref="Exception">Throws if connection fails.</exception>
    Public Sub DownloadDatabase()
        ' Cleared first so that a failure message thrown below comes only from status updates
        ' raised during this call, not from an earlier one.
        _lastError = ""
        ' Cleared so that calling DownloadDatabase again does not add a second copy of each
        ' program.
        _programs.Clear()
        If Not _browser.Connect() Then
            ' In standalone mode the exception is thrown without calling Disconnect first.
            If Not _isStandalone Then
                _browser.Disconnect() ' Disconnect before throwing exception (ControlLogix)
                Throw New Exception(If(String.IsNullOrEmpty(_lastError), "Failed to connect to PLC - connection refused or timeout. For Micro800/MicroLogix, ensure standalone mode is enabled.", _lastError))
            End If
            Throw New Exception(If(String.IsNullOrEmpty(_lastError), "Failed to connect to PLC - connection refused or timeout", _lastError))
        End If
        ' Set before the Try so that the Catch can put it back to False when listing tags
        ' fails after the connection succeeded.
        _isConnected = True ' Connection verified successful

        Try
            ' STEP 1: Retrieve controller-level tags
            _controllerTags = _browser.GetSymbolInstancesSilentPublic(Nothing)

            ' A missing or empty tag list counts as a failed download; the Catch below
            ' disconnects and wraps this message.
            If _controllerTags Is Nothing OrElse _controllerTags.Count = 0 Then
                Throw New Exception("Failed to retrieve controller tags - no tags returned")
            End If

            ' Nothing as the full name marks controller scope, and the literal "Controller
            ' Tags" is the name that LogixProgram and LogixTag compare against to pick
            ' controller scope, so it must stay spelled the same in all places.
            Dim controllerProgram As New LogixProgram("Controller Tags", _browser, Nothing, Me)
            _programs.Add(controllerProgram)

            ' STEP 2: Retrieve program-level tags (ControlLogix/CompactLogix only)
            ' Scan controller tags for Program:xxx objects
            If Not _isStandalone Then
                ' Track which programs we've already added (avoid duplicates)
                Dim processedPrograms As New List(Of String)

                ' Scan controller tags for Program:xxx objects
                For Each tag In _controllerTags
                    ' Program names are found only in the controller tag list, as entries
                    ' named "Program:<name>".
                    If tag.SymbolName.StartsWith("Program:") Then
                        Dim programFullName = tag.SymbolName ' "Program:MainProgram"

                        ' Avoid duplicate programs
                        If Not processedPrograms.Contains(programFullName) Then
                            processedPrograms.Add(programFullName)

                            ' Extract program name without "Program:" prefix
                            Dim programName = programFullName.Substring(8) ' Remove "Program:" (8 chars)

                            ' Create LogixProgram with full name for tag retrieval
                            Dim program As New LogixProgram(programName, _browser, programFullName, Me)
                            _programs.Add(program)
                        End If
                    End If
                Next
            End If

            ' Connection stays open for tag retrieval
        Catch ex As Exception
            ' Ensure cleanup on any error during download
            _browser.Disconnect()
            _isConnected = False
            ' Programs added before the failure remain in _programs until the next
            ' DownloadDatabase call clears them; the original exception is kept as the inner
            ' exception.
            Throw New Exception($"DownloadDatabase failed: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads templates for UDT expansion (lazy loading).
    ''' </summary>
    ''' <remarks>Called automatically by GetExpandedTags() on first use. Can be called explicitly for performance.</remarks>
    Public Sub LoadTemplates()
        ' Does nothing before a successful download or when no controller tags were found. The
        ' flag is set only after GetAllTemplates returns, so an exception lets a later call
        ' try again; DownloadDatabase never resets it, so templates load at most once per
        ' device.
        If Not _templatesLoaded AndAlso _controllerTags IsNot Nothing AndAlso _controllerTags.Count > 0 Then
            _browser.GetAllTemplates(_controllerTags)
            _templatesLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Disconnects from the PLC.
    ''' </summary>
    Public Sub Disconnect()
        ' Does nothing if no download succeeded or if the device is already disconnected.
        If _isConnected Then
            _browser.Disconnect()
            _isConnected = False
        End If
    End Sub

#Region "IDisposable"
    ''' <summary>
    ''' Disposes resources and disconnects from PLC.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Later calls do nothing, so Dispose can be called more than once.
        If Not _disposed Then
            If disposing Then
                Disconnect()
                _browser?.Dispose()
            End If
            _disposed = True
        End If
    End Sub

    ''' <summary>
    ''' Disposes the LogixDevice and releases all resources.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

''' <summary>
''' Represents a program in a Logix controller (ControlLogix/CompactLogix).
''' </summary>
''' <remarks>
''' Programs provide program-scoped tag access.
'''   - "Controller Tags": Controller-level tags (controller scope)
'''   - Other programs: Program-level tags (program scope, ControlLogix/CompactLogix only)
''' </remarks>
Public Class LogixProgram
    Private ReadOnly _name As String
    Private ReadOnly _browser As CIPTagBrowser
    Private ReadOnly _fullProgramName As String
    Private ReadOnly _device As LogixDevice
    Private _tags As List(Of LogixTag)
    Private _tagsLoaded As Boolean = False

    ''' <summary>
    ''' Creates a LogixProgram instance.
    ''' </summary>
    ''' <param name="name">Program name (e.g., "MainProgram").</param>
    ''' <param name="browser">Internal browser instance.</param>
    ''' <param name="fullProgramName">Full program path (e.g., "Program:MainProgram").</param>
    Friend Sub New(name As String, browser As CIPTagBrowser, fullProgramName As String)
        _name = name
        _browser = browser
        _fullProgramName = fullProgramName
        ' Without a device, GetExpandedTags does not load templates before expanding.
        _device = Nothing
    End Sub

    ''' <summary>
    ''' Creates a LogixProgram instance with device reference (for template loading).
    ''' </summary>
    ''' <param name="name">Program name (e.g., "MainProgram").</param>
    ''' <param name="browser">Internal browser instance.</param>
    ''' <param name="fullProgramName">Full program path (e.g., "Program:MainProgram").</param>
    ''' <param name="device">Reference to parent LogixDevice for GetAllTemplates() cache access.</param>
    Friend Sub New(name As String, browser As CIPTagBrowser, fullProgramName As String, device As LogixDevice)
        _name = name
        _browser = browser
        _fullProgramName = fullProgramName
        _device = device
    End Sub

    ''' <summary>Program name (e.g., "MainProgram" or "Controller Tags").</summary>
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>Full program name (e.g., "Program:MainProgram"), or the program name if none.</summary>
    Public ReadOnly Property FullName As String
        Get
            ' Only the controller program is created with Nothing as its full name, so its
            ' FullName is "Controller Tags".
            Return If(_fullProgramName, _name)
        End Get
    End Property

    ''' <summary>Number of tags in this program (loads tags on first access).</summary>
    Public ReadOnly Property TagCount As Integer
        Get
            ' The first access fetches tags from the PLC; after that the count never changes,
            ' even after a new download.
            If Not _tagsLoaded Then LoadTags()
            Return _tags.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets tags with optional filtering (returns immediate children only, not recursively expanded).
    ''' </summary>
    ''' <param name="filter">Name filter (substring match). Empty for no filter.</param>
    ''' <param name="typeFilter">Type filter. Empty for no filter.</param>
    ''' <param name="includeAtomicOnly">If True, returns only atomic and string types. Default True.</param>
    ''' <param name="includeArrays">If True, includes array tags. Default False.</param>
    ''' <returns>Natural-sorted list of filtered tags.</returns>
    Public Function GetTagsList(Optional filter As String = "", Optional typeFilter As String = "", Optional includeAtomicOnly As Boolean = True, Optional includeArrays As Boolean = False) As ReadOnlyCollection(Of LogixTag)
        If Not _tagsLoaded Then LoadTags()
        Dim result As New List(Of LogixTag)
        ' Filters are combined, and both text filters are case-insensitive substring matches,
        ' so a type filter of "int" keeps INT, DINT, SINT, LINT, UINT, UDINT and ULINT.
        For Each tag In _tags
            ' Check atomic filter
            If includeAtomicOnly AndAlso Not (tag.IsAtomic OrElse tag.IsStringFamily) Then Continue For
            ' Check array filter
            If Not includeArrays AndAlso tag.IsArray Then Continue For
            ' Check name filter
            If Not String.IsNullOrEmpty(filter) AndAlso Not tag.Name.ToUpper().Contains(filter.ToUpper()) Then Continue For
            ' Check type filter (compares against LogixType string)
            If Not String.IsNullOrEmpty(typeFilter) AndAlso Not tag.LogixType.ToUpper().Contains(typeFilter.ToUpper()) Then Continue For
            result.Add(tag)
        Next
        result.Sort(LogixTagNaturalSortComparer.Instance)
        ' result is a new list, so sorting and filtering never change the cached _tags.
        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' Gets all tags in the program (all types, returns immediate children only).
    ''' </summary>
    ''' <returns>Natural-sorted collection of all tags including structures and arrays.</returns>
    Public Function GetAllTags() As ReadOnlyCollection(Of LogixTag)
        If Not _tagsLoaded Then LoadTags()
        ' Sorted into a copy, so the returned collection does not wrap _tags.
        Dim result As List(Of LogixTag) = _tags.ToList()
        result.Sort(LogixTagNaturalSortComparer.Instance)
        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' Gets only atomic tags (BOOL, SINT, INT, DINT, REAL, STRING) in the program (returns immediate children only, not recursively expanded).
    ''' </summary>
    ''' <returns>Natural-sorted collection of atomic tags (no structures, arrays included).</returns>
    Public Function GetAtomicTags() As ReadOnlyCollection(Of LogixTag)
        ' Passes includeArrays True, so arrays of atomic and string types are returned along
        ' with scalars.
        Return GetTagsList("", "", True, True)
    End Function

    ''' <summary>
    ''' Gets a fully expanded list of TagInfo objects with ALL UDT members recursively expanded.
    ''' Returns natural-sorted results.
    ''' </summary>
    ''' <param name="includeAtomicOnly">If True, filters to only atomic types. Default True.</param>
    ''' <returns>Natural-sorted list of TagInfo objects with full nested member expansion.</returns>
    Public Function GetExpandedTags(Optional includeAtomicOnly As Boolean = True) As List(Of TagInfo)
        ' Ensure templates are loaded before expansion
        If _device IsNot Nothing Then
            ' Templates must be in the cache before the expander reads it below; without a
            ' device reference this step is skipped and the browser's cache is used as it
            ' stands.
            _device.LoadTemplates()
        End If

        Dim allTags As List(Of SymbolInstance)

        ' Controller Tags program shows controller-level tags for all PLC types
        If _name = "Controller Tags" Then
            ' Reads the symbol list from the PLC on every call rather than reusing the tags
            ' cached by LoadTags.
            allTags = _browser.GetSymbolInstancesSilentPublic(Nothing)
        Else
            ' For ControlLogix/CompactLogix programs: retrieve program-scoped tags
            allTags = _browser.GetSymbolInstancesSilentPublic(_fullProgramName)
        End If

        ' Filter out hidden/internal tags and program/task definitions
        Dim filteredTags = allTags.Where(Function(s) Not s.SymbolName.StartsWith("__") AndAlso
                                                  Not s.SymbolName.StartsWith("Program:") AndAlso
                                                  Not s.SymbolName.StartsWith("Task:") AndAlso
                                                  Not s.SymbolName.StartsWith("Map:") AndAlso
                                                  Not s.SymbolName.StartsWith("Routine:")).ToList()

        ' Get template cache from device if available (shared cache), otherwise from browser
        Dim templateCache As Dictionary(Of UShort, TemplateDefinition)
        If _device IsNot Nothing Then
            ' Programs created by LogixDevice get the device's own browser, so both branches
            ' read the cache through the same browser instance.
            templateCache = _device.TemplateCache
        Else
            templateCache = _browser.TemplateCache
        End If

        ' Create TagExpander with template cache
        Dim expander As New TagExpander(templateCache)
        ' The expander gets "Controller" instead of "Controller Tags" as the scope name for
        ' controller-level tags.
        Dim expandedTags = expander.ExpandTags(filteredTags, If(_name = "Controller Tags", "Controller", _name))

        ' Apply atomic filter if requested
        If includeAtomicOnly Then
            ' This list leaves out DWORD, unlike LogixTag.IsAtomic for symbol-based tags, so
            ' DWORD members are dropped here. Any type whose name contains "STRING" is kept.
            expandedTags = expandedTags.Where(Function(tag)
                                                  Dim typeUpper = tag.DataType.ToUpper()
                                                  Return typeUpper = "BOOL" OrElse typeUpper = "SINT" OrElse typeUpper = "INT" OrElse
                                                         typeUpper = "DINT" OrElse typeUpper = "LINT" OrElse typeUpper = "USINT" OrElse
                                                         typeUpper = "UINT" OrElse typeUpper = "UDINT" OrElse typeUpper = "ULINT" OrElse
                                                         typeUpper = "REAL" OrElse typeUpper = "LREAL" OrElse typeUpper = "STRING" OrElse
                                                         typeUpper.Contains("STRING")
                                              End Function).ToList()
        End If

        ' Sort naturally before returning
        expandedTags.Sort(TagInfoNaturalSortComparer.Instance)
        Return expandedTags
    End Function

    ''' <summary>
    ''' Gets a fully expanded list of LogixTag objects with ALL UDT members recursively expanded.
    ''' Similar to GetExpandedTags() but returns LogixTag objects instead of TagInfo objects.
    ''' </summary>
    ''' <param name="includeAtomicOnly">If True, filters to only atomic types. Default True.</param>
    ''' <returns>Natural-sorted collection of LogixTag objects with full nested member expansion.</returns>
    Public Function GetExpandedTagsAsLogixTags(Optional includeAtomicOnly As Boolean = True) As ReadOnlyCollection(Of LogixTag)
        ' Call GetExpandedTags() to get fully expanded TagInfo objects
        Dim expandedTagInfos = GetExpandedTags(includeAtomicOnly)

        ' Convert TagInfo to LogixTag
        Dim expandedLogixTags As New List(Of LogixTag)
        For Each tagInfo In expandedTagInfos
            ' Each member is wrapped with this program's name, so FullPath adds the same
            ' program prefix as for unexpanded tags.
            Dim logixTag As New LogixTag(tagInfo, _name)
            expandedLogixTags.Add(logixTag)
        Next

        ' Sort naturally before returning
        expandedLogixTags.Sort(LogixTagNaturalSortComparer.Instance)
        Return expandedLogixTags.AsReadOnly()
    End Function

    ''' <summary>Loads immediate children tags only for this program (deferred loading on first access).</summary>
    ''' <remarks>Only retrieves immediate children, not recursively expanded.</remarks>
    Private Sub LoadTags()
        ' A fresh list is assigned before fetching, so a failed load leaves an empty list and
        ' _tagsLoaded still False.
        _tags = New List(Of LogixTag)

        Dim allTags As List(Of SymbolInstance)

        ' Controller Tags program shows controller-level tags for all PLC types
        If _name = "Controller Tags" Then
            allTags = _browser.GetSymbolInstancesSilentPublic(Nothing)

        Else
            ' For ControlLogix/CompactLogix programs: retrieve program-scoped tags
            allTags = _browser.GetSymbolInstancesSilentPublic(_fullProgramName)
        End If

        ' Filter out hidden/internal tags and program/task definitions
        For Each sym In allTags
            ' The excluded prefixes must match the list in GetExpandedTags so that both views
            ' show the same top-level tags. Program entries are left out because
            ' DownloadDatabase turns them into separate LogixProgram objects.
            If Not sym.SymbolName.StartsWith("__") AndAlso
               Not sym.SymbolName.StartsWith("Program:") AndAlso
               Not sym.SymbolName.StartsWith("Task:") AndAlso
               Not sym.SymbolName.StartsWith("Map:") AndAlso
               Not sym.SymbolName.StartsWith("Routine:") Then

                Dim tag = New LogixTag(sym, _name)
                _tags.Add(tag)
            End If
        Next

        ' Sort naturally after loading
        _tags.Sort(LogixTagNaturalSortComparer.Instance)

        ' Set only after the list is filled, so an exception while fetching leaves the flag
        ' False and the next access fetches again.
        _tagsLoaded = True
    End Sub
End Class

''' <summary>
''' Represents an individual tag from a Logix program.
''' Wraps either SymbolInstance (for template enumeration) or TagInfo (for direct tag retrieval).
''' </summary>
Public Class LogixTag
    Private ReadOnly _symbol As SymbolInstance
    Private ReadOnly _programName As String
    Private ReadOnly _tagInfo As TagInfo
    ''' <summary>
    ''' Exactly one of _symbol and _tagInfo is set, and this flag chooses which one every
    ''' property reads.
    ''' </summary>
    Private ReadOnly _isFromTagInfo As Boolean

    ''' <summary>Internal constructor for SymbolInstance-based tags (from template enumeration)</summary>
    Friend Sub New(symbol As SymbolInstance, programName As String)
        _symbol = symbol
        _programName = programName
        _isFromTagInfo = False
    End Sub

    ''' <summary>Internal constructor for TagInfo-based tags (from expanded UDT members)</summary>
    Friend Sub New(tagInfo As TagInfo, programName As String)
        _tagInfo = tagInfo
        _programName = programName
        _isFromTagInfo = True
    End Sub

    ''' <summary>Tag name (e.g., "Motor1", "Temperature").</summary>
    Public ReadOnly Property Name As String
        Get
            Return If(_isFromTagInfo, _tagInfo.TagName, _symbol.SymbolName)
        End Get
    End Property

    ''' <summary>
    ''' Logix data type name (e.g., "BOOL", "INT", "DINT", "REAL", "UDT_1234").
    ''' </summary>
    Public ReadOnly Property LogixType As String
        Get
            Return If(_isFromTagInfo, _tagInfo.DataType, GetLogixTypeName())
        End Get
    End Property

    ''' <summary>True for atomic types (BOOL, SINT, INT, DINT, ...).</summary>
    Public ReadOnly Property IsAtomic As Boolean
        Get
            ' The two sources disagree. For a symbol, anything that is not a structure counts
            ' as atomic, including STRING, DWORD and codes shown as "Unknown". For a TagInfo,
            ' only the listed numeric types count, so DWORD and strings are not atomic.
            If _isFromTagInfo Then
                Dim typeUpper = _tagInfo.DataType.ToUpper()
                Return typeUpper = "BOOL" OrElse typeUpper = "SINT" OrElse typeUpper = "INT" OrElse
                       typeUpper = "DINT" OrElse typeUpper = "LINT" OrElse typeUpper = "USINT" OrElse
                       typeUpper = "UINT" OrElse typeUpper = "UDINT" OrElse typeUpper = "ULINT" OrElse
                       typeUpper = "REAL" OrElse typeUpper = "LREAL"
            Else
                Return Not _symbol.IsStructure
            End If
        End Get
    End Property

    ''' <summary>
    ''' True for string family types (STRING, and ControlLogix string variants).
    ''' Checks for type code 0xDA or "STRING" in the type name.
    ''' </summary>
    Public ReadOnly Property IsStringFamily As Boolean
        Get
            If _isFromTagInfo Then
                Return _tagInfo.DataType.ToUpper().Contains("STRING")
            Else
                ' The mask keeps only the low byte, so higher bits of SymbolType do not affect
                ' the match. For a structure LogixType is "UDT_<id>", so on that path only the
                ' type-code test can match.
                Return (_symbol.SymbolType And &HFF) = TYPE_STRING OrElse LogixType.ToUpper().Contains("STRING")
            End If
        End Get
    End Property

    ''' <summary>True if tag is an array.</summary>
    Public ReadOnly Property IsArray As Boolean
        Get
            ' Any bracket in the name counts, so an expanded member such as "Arr[2].Speed" is
            ' reported as an array.
            If _isFromTagInfo Then
                ' TagInfo arrays have expanded names like "Tag[0]", "Tag[1]"
                ' Check if name contains array indices
                Return _tagInfo.TagName.Contains("[")
            Else
                Return _symbol.IsArray
            End If
        End Get
    End Property

    ''' <summary>True if tag is a structure/UDT.</summary>
    Public ReadOnly Property IsStructure As Boolean
        Get
            If _isFromTagInfo Then
                ' TagInfo doesn't really have structure info - infer from data type
                ' If it's not a standard atomic type, assume it's a structure
                Dim typeUpper = _tagInfo.DataType.ToUpper()
                ' For a TagInfo, any type outside the atomic list and not containing "STRING"
                ' is reported as a structure, so DWORD and unrecognised type names count as
                ' structures here.
                Return typeUpper <> "BOOL" AndAlso typeUpper <> "SINT" AndAlso typeUpper <> "INT" AndAlso
                       typeUpper <> "DINT" AndAlso typeUpper <> "LINT" AndAlso typeUpper <> "USINT" AndAlso
                       typeUpper <> "UINT" AndAlso typeUpper <> "UDINT" AndAlso typeUpper <> "ULINT" AndAlso
                       typeUpper <> "REAL" AndAlso typeUpper <> "LREAL" AndAlso Not typeUpper.Contains("STRING")
            Else
                Return _symbol.IsStructure
            End If
        End Get
    End Property

    ''' <summary>Array dimensions as string (e.g., "10" for 1D, "3,4" for 2D).</summary>
    Public ReadOnly Property Dimensions As String
        Get
            Return If(_isFromTagInfo, _tagInfo.Dimensions, _symbol.DimensionsString)
        End Get
    End Property

    ''' <summary>Array dimension 1 size (0 if not array).</summary>
    Public ReadOnly Property ArrayDimension1 As UInteger
        Get
            ' Tags built from TagInfo always report 0 for every dimension, even when IsArray
            ' is True.
            Return If(_isFromTagInfo, 0UI, _symbol.ArrayDimension1)
        End Get
    End Property

    ''' <summary>Array dimension 2 size (0 if 1D or not array).</summary>
    Public ReadOnly Property ArrayDimension2 As UInteger
        Get
            Return If(_isFromTagInfo, 0UI, _symbol.ArrayDimension2)
        End Get
    End Property

    ''' <summary>Array dimension 3 size (0 if 1D/2D or not array).</summary>
    Public ReadOnly Property ArrayDimension3 As UInteger
        Get
            Return If(_isFromTagInfo, 0UI, _symbol.ArrayDimension3)
        End Get
    End Property

    ''' <summary>Template instance ID for UDT tags (0 if not structure).</summary>
    Public ReadOnly Property TemplateInstanceId As UShort
        Get
            Return If(_isFromTagInfo, 0US, _symbol.TemplateInstanceId)
        End Get
    End Property

    ''' <summary>Program name this tag belongs to.</summary>
    Public ReadOnly Property ProgramName As String
        Get
            Return _programName
        End Get
    End Property

    ''' <summary>Full tag path (e.g., "MainProgram.Motor1").</summary>
    Public ReadOnly Property FullPath As String
        Get
            ' The program name is used without the "Program:" prefix, so program "MainProgram"
            ' and tag "Motor1" give "MainProgram.Motor1"; controller tags get no prefix.
            Return If(_programName = "Controller Tags", Name, $"{_programName}.{Name}")
        End Get
    End Property

    Private Function GetLogixTypeName() As String
        Return _symbol.DataTypeName
    End Function

    Public Overrides Function ToString() As String
        Return $"{Name} ({LogixType})"
    End Function
End Class
