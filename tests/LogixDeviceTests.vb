''' <summary>
''' Tests LogixDevice end to end against the Simulator collection. DownloadDatabase connects, reads
''' the programs and their tags, and the returned program objects are then filtered, listed and
''' expanded. The Download helper builds a device from a connection string, optionally forcing
''' standalone mode, and downloads before returning, so each test works on a filled database. Using
''' blocks dispose each device afterwards. Failure cases check the exception message and the
''' connection state.
''' </summary>
<Collection("Simulator")>
Public Class LogixDeviceTests
    Private Shared Function Names(tags As IEnumerable(Of LogixTag)) As IEnumerable(Of String)
        Return tags.Select(Function(t) t.Name)
    End Function

    Private Shared Function Download(connectionString As String, Optional isStandalone As Boolean? = Nothing) As LogixDevice
        Dim device As New LogixDevice(connectionString, isStandalone:=isStandalone)
        device.DownloadDatabase()
        Return device
    End Function

    <Fact>
    Public Sub DownloadDatabaseFindsControllerTagsAndPrograms()
        Using device = Download("127.0.0.1")
            Assert.True(device.IsConnected)
            ' The controller scope comes first, named "Controller Tags", followed by the programs
            ' in controller order; FullName adds "Program:" only to real programs.
            Assert.Equal({"Controller Tags", "MainProgram", "Conveyor"}, device.Programs.Select(Function(p) p.Name))
            Assert.Equal({"Controller Tags", "Program:MainProgram", "Program:Conveyor"}, device.Programs.Select(Function(p) p.FullName))
        End Using
    End Sub

    <Fact>
    Public Sub TagsListIsFilteredByNameTypeKindAndArrays()
        Using device = Download("127.0.0.1")
            Dim controller = device.Programs.First()

            ' The default filters give atomic, non-array tags sorted by name, with numeric parts
            ' compared as numbers, so Tag10 follows Tag2.
            Assert.Equal({"BigCounter", "Count", "Running", "Speed", "Tag1", "Tag2", "Tag10"}, Names(controller.GetTagsList()))
            ' The name filter matches regardless of case, so "tag" picks Tag1, Tag2 and Tag10.
            Assert.Equal({"Tag1", "Tag2", "Tag10"}, Names(controller.GetTagsList("tag")))
            ' "int" keeps BigCounter, Count and the Tag tags but drops Running and Speed, so the
            ' type filter matches part of the type name regardless of case.
            Assert.Equal({"BigCounter", "Count", "Tag1", "Tag2", "Tag10"}, Names(controller.GetTagsList(typeFilter:="int")))
            ' includeArrays adds REAL arrays such as Levels to the scalar Speed.
            Assert.Equal({"Levels", "Speed"}, Names(controller.GetTagsList(typeFilter:="REAL", includeArrays:=True)))
            ' Motor is a structure, so it only appears once includeAtomicOnly is False.
            Assert.Equal({"Motor"}, Names(controller.GetTagsList("motor", includeAtomicOnly:=False)))
            ' The two dimensions of an array are given as one comma-joined string.
            Assert.Equal("3,4", controller.GetTagsList("Matrix", includeArrays:=True).Single().Dimensions)
        End Using
    End Sub

    <Fact>
    Public Sub AllAndAtomicTagsLeaveOutSystemEntries()
        Using device = Download("127.0.0.1")
            Dim controller = device.Programs.First()

            ' GetAllTags keeps structures, arrays and axis tags but leaves out the Map:, Program:
            ' and Task: entries that CIPTagBrowser.GetTags returns.
            Assert.Equal({"Axis1", "BigCounter", "ConveyorTimer", "Count", "Flags", "Levels", "Matrix", "Message", "Motor", "Motors", "Running", "Speed", "Tag1", "Tag2", "Tag10"},
                         Names(controller.GetAllTags()))
            Assert.Equal(15, controller.TagCount)
            ' GetAtomicTags includes atomic arrays such as Flags, Levels and Matrix but drops
            ' structures such as Motor, ConveyorTimer and Message.
            Assert.Equal({"BigCounter", "Count", "Flags", "Levels", "Matrix", "Running", "Speed", "Tag1", "Tag2", "Tag10"}, Names(controller.GetAtomicTags()))
            ' A user structure's type is written as UDT_ plus its template id, 1201 for Motor.
            Assert.Equal("UDT_1201", controller.GetAllTags().Single(Function(t) t.Name = "Motor").LogixType)
        End Using
    End Sub

    <Fact>
    Public Sub ExpandedTagsReachStructureMembersAndArrayElements()
        Using device = Download("127.0.0.1")
            Dim expanded = device.Programs.First().GetExpandedTags().Select(Function(t) t.TagName).ToList()

            ' Expansion walks array elements and then nested members down to an atomic leaf.
            Assert.Contains("Motors[1].Drive.Amps", expanded)
            Assert.Contains("Message", expanded)
            Assert.Contains("ConveyorTimer.DN", expanded)
            ' Hidden members, AXIS_ structures and (atomic only) the timer's DWORD are left out.
            Assert.DoesNotContain(expanded, Function(name) name.Contains("ZZZZ") OrElse name.StartsWith("Axis1") OrElse name = "ConveyorTimer.CTL")
            ' Passing False keeps members such as the timer's DWORD CTL, which the default
            ' atomic-only expansion drops.
            Assert.Contains("ConveyorTimer.CTL", device.Programs.First().GetExpandedTags(False).Select(Function(t) t.TagName))

            Dim mainProgram = device.Programs.Single(Function(p) p.Name = "MainProgram")
            ' Entries come back sorted by name, not in template member order, with names relative
            ' to the program.
            Dim members = mainProgram.GetExpandedTagsAsLogixTags()
            Assert.Equal({"Alarm", "Buffer[0]", "Buffer[1]", "Buffer[2]", "Buffer[3]", "Buffer[4]", "LocalMotor.Drive.Amps", "LocalMotor.Drive.Volts",
                          "LocalMotor.History[0]", "LocalMotor.History[1]", "LocalMotor.History[2]", "LocalMotor.Running", "LocalMotor.Speed", "Step"}, Names(members))
            ' FullPath prefixes the program name without "Program:", while Name stays relative; in
            ' the sorted list, index 12 is LocalMotor.Speed.
            Assert.Equal("MainProgram.LocalMotor.Speed", members(12).FullPath)
            Assert.Equal("REAL", members(12).LogixType)
        End Using
    End Sub

    <Fact>
    Public Sub SlotOfTheConnectionStringChoosesTheController()
        ' The ",2" suffix routes to slot 2, whose controller has only controller-scope tags and no
        ' programs.
        Using device = Download("127.0.0.1,2")
            Assert.Equal({"Controller Tags"}, device.Programs.Select(Function(p) p.Name))
            Assert.Equal({"LineCount", "LineFault", "LineSpeed"}, Names(device.Programs.First().GetAllTags()))
        End Using
        ' Slot 1 holds an input module, which has no tags.
        Dim ex = Assert.Throws(Of Exception)(Sub() Download("127.0.0.1, 1"))
        ' A space after the comma is still read as slot 1; that module returns no tags, so the
        ' inner reason follows the "DownloadDatabase failed:" prefix.
        Assert.Equal("DownloadDatabase failed: Failed to retrieve controller tags - no tags returned", ex.Message)
    End Sub

    <Fact>
    Public Sub StandaloneControllerIsReadOnlyWithoutRouting()
        Using device = Download("127.0.0.3", True)
            Assert.True(device.IsStandalone)
            Dim tags = device.Programs.Single().GetAllTags()
            Assert.Equal({"Counter", "Label", "Readings", "Setpoint", "Start"}, Names(tags))
            ' tags(1) is Label in the sorted list, and it counts as a string-family type.
            Assert.True(tags(1).IsStringFamily)
        End Using
        ' Routed to a slot, the request finds no backplane behind a Micro800.
        Dim ex = Assert.Throws(Of Exception)(Sub() Download("127.0.0.3"))
        ' Without the standalone override, the routed request fails with the same no-tags message
        ' as the input-module slot.
        Assert.Equal("DownloadDatabase failed: Failed to retrieve controller tags - no tags returned", ex.Message)
    End Sub

    <Fact>
    Public Sub DownloadFromAnAddressWithNothingListeningThrows()
        Using device As New LogixDevice("127.0.0.9")
            ' A failed connection throws a plain Exception starting with "Connection error:", and
            ' the device stays disconnected.
            Dim ex = Assert.Throws(Of Exception)(Sub() device.DownloadDatabase())
            Assert.StartsWith("Connection error:", ex.Message)
            Assert.False(device.IsConnected)
        End Using
    End Sub
End Class
