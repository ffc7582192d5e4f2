''' <summary>
''' Tests TagExpander, which turns symbol instances into flat TagInfo entries using a dictionary of
''' template definitions keyed by id. A structured symbol's type is TYPE_STRUCT Or its template id.
''' Expansion follows members recursively and lists array elements one by one, and each entry
''' carries a name, a data type and the scope given to ExpandTags. The shared Templates dictionary
''' holds three small templates, with one hidden member and one AXIS_ name, so each rule can be
''' checked.
''' </summary>
Public Class TagExpanderTests
    Private Const MOTOR As UShort = 100
    Private Const DRIVE As UShort = 101
    Private Const AXIS As UShort = 102

    ''' <summary>
    ''' MOTOR nests DRIVE through its Drive member, giving a two-level structure; AXIS shows that
    ''' structures named AXIS_ are skipped.
    ''' </summary>
    Private Shared ReadOnly Templates As New Dictionary(Of UShort, TemplateDefinition) From {
        {MOTOR, New TemplateDefinition With {.TemplateInstanceId = MOTOR, .TemplateName = "MOTOR_DATA", .Members = New List(Of TemplateMember) From {
            New TemplateMember With {.MemberName = "ZZZZZZZZZZMOTOR_DATA0", .MemberType = TYPE_SINT},
            New TemplateMember With {.MemberName = "Running", .MemberType = TYPE_BOOL},
            New TemplateMember With {.MemberName = "History", .MemberType = &H2000 Or TYPE_DINT, .ArrayDimension1 = 3},
            New TemplateMember With {.MemberName = "Drive", .MemberType = TYPE_STRUCT Or DRIVE}}}},
        {DRIVE, New TemplateDefinition With {.TemplateInstanceId = DRIVE, .TemplateName = "DRIVE_INFO", .Members = New List(Of TemplateMember) From {
            New TemplateMember With {.MemberName = "Amps", .MemberType = TYPE_REAL}}}},
        {AXIS, New TemplateDefinition With {.TemplateInstanceId = AXIS, .TemplateName = "AXIS_CIP_DRIVE", .Members = New List(Of TemplateMember) From {
            New TemplateMember With {.MemberName = "ActualPosition", .MemberType = TYPE_REAL}}}}}

    ''' <summary>
    ''' Dimensions left at 0 make a scalar symbol, which gives one entry.
    ''' </summary>
    Private Shared Function Symbol(name As String, type As UShort, Optional dim1 As UInteger = 0, Optional dim2 As UInteger = 0) As SymbolInstance
        Return New SymbolInstance With {.SymbolName = name, .SymbolType = type, .ArrayDimension1 = dim1, .ArrayDimension2 = dim2}
    End Function

    Private Shared Function Expand(ParamArray symbols As SymbolInstance()) As List(Of TagInfo)
        ' Every call passes the scope "Controller", which each TagInfo then carries.
        Return New TagExpander(Templates).ExpandTags(symbols, "Controller")
    End Function

    <Fact>
    Public Sub ExpandsStructureMembersRecursivelyAndSkipsHiddenOnes()
        Dim tags = Expand(Symbol("Count", TYPE_DINT), Symbol("Motor", TYPE_STRUCT Or MOTOR))

        ' The hidden SINT member is dropped, History gives three indexed entries from
        ' ArrayDimension1 = 3, and Drive expands into its Amps member.
        Assert.Equal({"Count", "Motor.Running", "Motor.History[0]", "Motor.History[1]", "Motor.History[2]", "Motor.Drive.Amps"},
                     tags.Select(Function(t) t.TagName))
        Assert.Equal({"DINT", "BOOL", "DINT", "DINT", "DINT", "REAL"}, tags.Select(Function(t) t.DataType))
        Assert.All(tags, Sub(t) Assert.Equal("Controller", t.Scope))
    End Sub

    <Fact>
    Public Sub ExpandsArraysElementByElement()
        ' Levels with dimensions 2 and 3 gives six elements with the last index changing fastest;
        ' each of the two Motors elements expands to five leaves.
        Dim tags = Expand(Symbol("Levels", TYPE_REAL, 2, 3), Symbol("Motors", TYPE_STRUCT Or MOTOR, 2))

        Assert.Equal({"Levels[0,0]", "Levels[0,1]", "Levels[0,2]", "Levels[1,0]", "Levels[1,1]", "Levels[1,2]"},
                     tags.Take(6).Select(Function(t) t.TagName))
        Assert.Equal("Motors[1].Drive.Amps", tags.Last().TagName)
        ' This is 6 Levels elements plus 2 Motors elements times 5 leaves each (Running, three
        ' History entries and Drive.Amps), 16 in all.
        Assert.Equal(6 + 2 * 5, tags.Count)
    End Sub

    <Fact>
    Public Sub BoolArrayDimensionCountsWordsOf32Bits()
        Dim tags = Expand(Symbol("Flags", TYPE_BOOL, 2))

        ' A BOOL array of dimension 2 expands to 2 × 32 = 64 single bits, indexed 0 to 63.
        Assert.Equal(64, tags.Count)
        Assert.Equal("Flags[63]", tags.Last().TagName)
        Assert.Equal("BOOL", tags.Last().DataType)
    End Sub

    <Fact>
    Public Sub SkipsSystemEntriesAndAxisStructures()
        ' The Map:, Program: and Task: entries and the AXIS_CIP_DRIVE structure Axis1 give no
        ' tags, leaving only Pump.
        Dim tags = Expand(Symbol("Map:Local", &H1069), Symbol("Program:MainProgram", &H1068), Symbol("Task:MainTask", &H1070),
                          Symbol("Axis1", TYPE_STRUCT Or AXIS), Symbol("Pump", TYPE_STRUCT Or 300))

        ' A structure whose template is not in the cache is listed whole, by its template id.
        Dim pump = Assert.Single(tags)
        Assert.Equal("Pump", pump.TagName)
        ' Template 300 is not in the dictionary, so Pump is not expanded and gets the type name
        ' UDT_300.
        Assert.Equal("UDT_300", pump.DataType)
    End Sub
End Class
