<Collection("Simulator")>
Public Class TagBrowserTests
    Implements IDisposable

    ''' <summary>
    ''' These are template instance ids from devices.json; TIMER_TEMPLATE is a predefined type
    ''' rather than a user structure.
    ''' </summary>
    Private Const MOTOR_TEMPLATE As UShort = 1201
    Private Const DRIVE_TEMPLATE As UShort = 1202
    Private Const TIMER_TEMPLATE As UShort = 3971

    Private ReadOnly _browser As New CIPTagBrowser("127.0.0.1")

    Public Sub New()
        Assert.True(_browser.Connect())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _browser.Dispose()
    End Sub

    Private Shared Function Names(tags As IEnumerable(Of SymbolInstance)) As IEnumerable(Of String)
        Return tags.Select(Function(t) t.SymbolName)
    End Function

    <Fact>
    Public Sub ProgramsAreFoundAtControllerScope()
        ' Program names come back in controller order, either in full with "Program:" or short
        ' without it.
        Assert.Equal({"Program:MainProgram", "Program:Conveyor"}, _browser.GetProgramNames())
        Assert.Equal({"MainProgram", "Conveyor"}, _browser.GetProgramNamesShort())
    End Sub

    <Fact>
    Public Sub ControllerTagsComeAcrossPagesInNaturalOrder()
        ' Their instance ids start at 65530 (devices.json), so later pages start past 65535.
        Assert.Equal({"Axis1", "BigCounter", "ConveyorTimer", "Count", "Flags", "Levels", "Map:Local", "Matrix", "Message", "Motor", "Motors",
                      "Program:Conveyor", "Program:MainProgram", "Running", "Speed", "Tag1", "Tag2", "Tag10", "Task:MainTask"},
                     Names(_browser.GetTags("Controller")))
        ' Unsorted, they keep the controller's order; "__" names are left out.
        Assert.Equal({"Tag1", "Tag10", "Tag2", "Speed", "Running", "Count"}, Names(_browser.GetTags("", sorted:=False)).Take(6))
    End Sub

    <Fact>
    Public Sub ProgramTagsAreListedByShortOrFullName()
        Dim mainProgram = _browser.GetTags("MainProgram")

        Assert.Equal({"Alarm", "Buffer", "LocalMotor", "Step"}, Names(mainProgram))
        ' Both the short and the "Program:" form select the same scope; an unknown program gives
        ' an empty list, not an exception.
        Assert.Equal({"BeltSpeed", "Jam"}, Names(_browser.GetTags("Program:Conveyor")))
        Assert.Empty(_browser.GetTags("NoSuchProgram"))
    End Sub

    <Fact>
    Public Sub AllProgramTagsAreKeyedByScope()
        Dim all = _browser.GetAllProgramTags()

        ' Keys are the controller scope first, then each full program name. The counts 19, 4 and 2
        ' match the GetTags lists above, with system entries included.
        Assert.Equal({"Controller", "Program:MainProgram", "Program:Conveyor"}, all.Keys)
        Assert.Equal({19, 4, 2}, all.Values.Select(Function(tags) tags.Count))
    End Sub

    <Fact>
    Public Sub ConnectToAnAddressWithNothingListeningFails()
        Using nowhere As New CIPTagBrowser("127.0.0.9")
            ' Connect reports failure by returning False rather than throwing.
            Assert.False(nowhere.Connect())
            Assert.False(nowhere.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub TemplatesOfTheTagsAndTheirNestedStructuresAreRead()
        ' Starting from the tag list, this gives a dictionary keyed by template id that also
        ' follows nested structure members.
        Dim templates = _browser.GetAllTemplates(_browser.GetTags("Controller"))

        Dim motor = templates(MOTOR_TEMPLATE)
        Assert.Equal("MOTOR_DATA", motor.TemplateName)
        ' The raw template keeps the hidden ZZZZ member; TagExpander is what skips it.
        Assert.Equal({"ZZZZZZZZZZMOTOR_DATA0", "Running", "Speed", "History", "Drive"}, motor.Members.Select(Function(m) m.MemberName))
        Assert.Equal({"SINT", "BOOL", "REAL", "DINT", "UDT_1202"}, motor.Members.Select(Function(m) m.DataTypeName))
        ' History is a three-element DINT array, and Drive refers to template 1202 as its nested
        ' type.
        Assert.Equal(3UI, motor.Members(3).ArrayDimension1)
        Assert.Equal(DRIVE_TEMPLATE, motor.Members(4).NestedTemplateId)
        ' DRIVE_INFO is used by no tag: it is found through MOTOR_DATA.
        Assert.Equal({"Amps", "Volts"}, templates(DRIVE_TEMPLATE).Members.Select(Function(m) m.MemberName))
        ' The axis tag's structure is also read, under its own id.
        Assert.Equal("AXIS_CIP_DRIVE", templates(3382).TemplateName)
    End Sub

    <Fact>
    Public Sub PredefinedTimerComesFromTheBuiltInLayouts()
        ' The name comes back as upper-case TIMER with the built-in member layout.
        Dim timer = _browser.GetTemplateDefinition(TIMER_TEMPLATE)

        Assert.Equal("TIMER", timer.TemplateName)
        Assert.True(timer.IsPredefined)
        Assert.Equal({"CTL", "PRE", "ACC", "EN", "TT", "DN"}, timer.Members.Select(Function(m) m.MemberName))
        ' The result is stored in TemplateCache, and the same object is returned, so later lookups
        ' reuse it.
        Assert.Same(timer, _browser.TemplateCache(TIMER_TEMPLATE))
    End Sub

    <Fact>
    Public Sub UnknownTemplateGivesNothing()
        Assert.Null(_browser.GetTemplateDefinition(999))
        ' A lookup that finds nothing is not cached.
        Assert.False(_browser.TemplateCache.ContainsKey(999))
    End Sub
End Class
