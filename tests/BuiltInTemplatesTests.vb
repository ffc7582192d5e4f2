''' <summary>
''' Tests GetBuiltInTemplate, which returns a predefined template layout for a template instance id,
''' found either by a recognised name or, when the name is empty or Nothing, by size and member
''' count. It returns Nothing when neither matches. Each test calls it directly and checks the
''' returned name, members and flags.
''' </summary>
Public Class BuiltInTemplatesTests
    <Fact>
    Public Sub NamedTimerGetsTheTimerLayout()
        Dim template = GetBuiltInTemplate(7, "Timer")

        Assert.Equal("Timer", template.TemplateName)
        Assert.Equal(7US, template.TemplateInstanceId)
        Assert.True(template.IsPredefined)
        Assert.Equal({"CTL", "PRE", "ACC", "EN", "TT", "DN"}, template.Members.Select(Function(m) m.MemberName))
        Assert.Equal({"DWORD", "DINT", "DINT", "BOOL", "BOOL", "BOOL"}, template.Members.Select(Function(m) m.DataTypeName))
    End Sub

    <Theory>
    <InlineData("FBD_TIMER", "TimerEnable")>
    <InlineData("fbd_counter", "CuEnable")>
    Public Sub FbdNamesGetTheirOwnLayouts(name As String, member As String)
        Dim template = GetBuiltInTemplate(7, name)

        ' The expected name is the input upper-cased, so "fbd_counter" is stored as "FBD_COUNTER"
        ' and the name lookup ignores case.
        Assert.Equal(name.ToUpper(), template.TemplateName)
        Assert.Contains(member, template.Members.Select(Function(m) m.MemberName))
    End Sub

    <Theory>
    <InlineData(12, 6, "TIMER", 6)>
    <InlineData(12, 8, "COUNTER", 8)>
    <InlineData(88, 2, "STRING", 2)>
    Public Sub UnnamedTemplateIsRecognisedBySize(size As Integer, memberCount As Integer, name As String, members As Integer)
        ' An empty name makes the size and member count decide the layout, e.g. 12 bytes with 8
        ' members gives COUNTER.
        Dim template = GetBuiltInTemplate(9, "", size, memberCount)

        Assert.Equal(name, template.TemplateName)
        Assert.Equal(members, template.Members.Count)
    End Sub

    <Fact>
    Public Sub UnknownOrUnmatchedTemplateGivesNothing()
        ' An unlisted name gives Nothing, even though 12 bytes with 6 members would match TIMER by
        ' size.
        Assert.Null(GetBuiltInTemplate(9, "MyUdt", 12, 6))
        ' With no name, 12 bytes with 5 members matches no layout either.
        Assert.Null(GetBuiltInTemplate(9, Nothing, 12, 5))
    End Sub
End Class
