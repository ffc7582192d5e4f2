''' <summary>
''' Built-in Template Definitions
''' </summary>
Public Module BuiltInTemplates
    ''' <summary>
    ''' Get built-in template definition
    ''' </summary>
    Public Function GetBuiltInTemplate(templateId As UShort, knownName As String, Optional structSize As Integer = 0, Optional memberCount As Integer = 0, Optional handle As UShort = 0) As TemplateDefinition
        ' A fresh TemplateDefinition is built on every call, so the caller owns the result and no
        ' state is shared between calls. TemplateInstanceId is copied from templateId unchanged,
        ' and IsPredefined is set to True before any branch runs. As a result, every non-Nothing
        ' result carries both values, whichever layout is chosen below.
        Dim template As New TemplateDefinition With {.TemplateInstanceId = templateId, .IsPredefined = True}
        ' Upper-casing makes every name test below case-insensitive, so "my_timer" becomes
        ' "MY_TIMER" and takes the TIMER branch. A null name and an empty name both become "", and
        ' "" is the only value the size-based branches near the end accept. Any other name that
        ' matches no branch falls through to Return Nothing, even when structSize and memberCount
        ' would fit a known shape.
        Dim upperName As String = If(Not String.IsNullOrEmpty(knownName), knownName.ToUpper(), "")

        ' Identify the template by its known name or by its structure size
        ' === FBD Instructions (Standard) ===
        ' TIMER: any other name containing "TIMER"; FBD_TIMER: "FBD_TIMER"
        ' COUNTER: any other name containing "COUNTER"; FBD_COUNTER: "FBD_COUNTER"
        ' FBD_BOOLEAN_NOT: "FBD_BOOLEAN_NOT"
        ' FBD_BOOLEAN_AND: "FBD_BOOLEAN_AND"
        ' FBD_BOOLEAN_OR: "FBD_BOOLEAN_OR"
        ' FBD_BOOLEAN_XOR: "FBD_BOOLEAN_XOR"
        ' FBD_ONESHOT: "FBD_ONESHOT"
        ' CONNECTION_STATUS: "CONNECTION_STATUS"

        ' === FBD Instructions (Extended) ===
        ' HL_LIMIT (High Low Limit): "HL_LIMIT", "HIGHLOWLIMIT", "HIGH_LOW_LIMIT"
        ' CAM_PROFILE: "CAM_PROFILE"
        ' SCALE: "SCALE"
        ' SELECT: "SELECT"
        ' MULTIPLEXER: "MULTIPLEXER"
        ' FUNCTION_GENERATOR: "FUNCTION_GENERATOR"

        ' === FBD/LD Safety Instructions ===
        ' REDUNDANT_INPUT: "REDUNDANT_INPUT"
        ' REDUNDANT_OUTPUT: "REDUNDANT_OUTPUT"
        ' EMERGENCY_STOP: "EMERGENCY_STOP"
        ' ENABLE_PENDANT: "ENABLE_PENDANT"
        ' DIVERSE_INPUT: "DIVERSE_INPUT"
        ' TWO_HAND_RUN_STATION: "TWO_HAND_RUN_STATION"

        ' === FBD Specialty Instructions ===
        ' FIVE_POSITION_MODE_SELECTOR: "FIVE_POSITION_MODE_SELECTOR", "FIVEPOSITIONMODESELECTOR"

        ' === FBD Motion Instructions ===
        ' MOTION_INSTRUCTION: "MOTION_INSTRUCTION"

        ' === Special Types ===
        ' STRING: "STRING"
        ' CONTROL: "CONTROL"

        If upperName.Contains("TIMER") AndAlso upperName <> "FBD_TIMER" Then
            ' TIMER - 12 bytes
            template.TemplateName = If(String.IsNullOrEmpty(knownName), "TIMER", knownName)
            ' Contains means any name with TIMER in it, such as "MY_TIMER", takes this branch;
            ' only FBD_TIMER goes on to its own layout below.
            ' TemplateName keeps the caller's original spelling. PRE (offset 0), ACC (4) and
            ' the control DWORD CTL (8) give 4 + 4 + 4 = 12 bytes. EN, TT and DN all point at
            ' offset 8 because they live in that same DWORD, and no bit position is set for
            ' them here. List order is not offset order: CTL is added first although it is
            ' last in memory.
            template.Members.Add(New TemplateMember With {.MemberName = "CTL", .MemberType = TYPE_DWORD, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "PRE", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ACC", .MemberType = TYPE_DINT, .Offset = 4})
            template.Members.Add(New TemplateMember With {.MemberName = "EN", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "TT", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "DN", .MemberType = TYPE_BOOL, .Offset = 8})

        ElseIf upperName.Contains("COUNTER") AndAlso upperName <> "FBD_COUNTER" Then
            ' COUNTER - 12 bytes
            template.TemplateName = If(String.IsNullOrEmpty(knownName), "COUNTER", knownName)
            ' Any name containing COUNTER but FBD_COUNTER is matched. The shape is the same 12 bytes
            ' as TIMER: PRE at 0, ACC at 4, and CU, CD, DN, OV and UN as flags in the DWORD at 8.
            template.Members.Add(New TemplateMember With {.MemberName = "CTL", .MemberType = TYPE_DWORD, .Offset = 8})
            ' The TIMER test runs first, so a name that holds both words, such as "TIMER_COUNTER",
            ' never reaches this branch and gets the TIMER layout instead.
            template.Members.Add(New TemplateMember With {.MemberName = "PRE", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ACC", .MemberType = TYPE_DINT, .Offset = 4})
            ' CU, CD, DN, OV and UN are listed after CTL and share its offset 8. No bit number is
            ' stored, so Offset alone cannot tell CU from UN; they differ only by MemberName.
            template.Members.Add(New TemplateMember With {.MemberName = "CU", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "CD", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "DN", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "OV", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "UN", .MemberType = TYPE_BOOL, .Offset = 8})

        ElseIf upperName = "CONTROL" Then
            ' CONTROL structure - Standard 12 bytes
            template.TemplateName = "CONTROL"
            ' CONTROL is matched only by its exact name, unlike TIMER and COUNTER, and
            ' TemplateName is always the literal "CONTROL" whatever casing the caller used. As in
            ' TIMER, LEN at 0 and POS at 4 are DINTs and the DWORD at 8 holds the flags, which
            ' gives 4 + 4 + 4 = 12 bytes.
            template.Members.Add(New TemplateMember With {.MemberName = "CTL", .MemberType = TYPE_DWORD, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "LEN", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "POS", .MemberType = TYPE_DINT, .Offset = 4})
            ' The eight BOOL flags, EN through FD, all point at the CTL DWORD at offset 8. They
            ' are separated only by name, and their list order is the only ordering kept among
            ' them.
            template.Members.Add(New TemplateMember With {.MemberName = "EN", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "EU", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "DN", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "EM", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "ER", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "UL", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "IN", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "FD", .MemberType = TYPE_BOOL, .Offset = 8})


        ElseIf upperName = "FBD_TIMER" Then
            ' FBD_TIMER structure - Standard 12 bytes
            template.TemplateName = "FBD_TIMER"
            ' Only the exact name FBD_TIMER reaches this branch, because the first branch excludes
            ' it from the TIMER Contains test. Members are listed inputs first, then outputs and
            ' data. The seven BOOLs and PRE carry offset 0, ACC carries 4 and Status carries 8, so
            ' the three numeric words span 12 bytes.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "TimerEnable", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Reset", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            ' EN, TT and DN reuse the TIMER flag names, but here they sit at offset 0 beside the
            ' input BOOLs instead of at offset 8.
            template.Members.Add(New TemplateMember With {.MemberName = "EN", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "TT", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "DN", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "PRE", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ACC", .MemberType = TYPE_DINT, .Offset = 4})
            ' Status is typed DINT here, whereas the TIMER layout types its offset-8 word as a
            ' DWORD.
            template.Members.Add(New TemplateMember With {.MemberName = "Status", .MemberType = TYPE_DINT, .Offset = 8})
            ' Status flags
            template.Members.Add(New TemplateMember With {.MemberName = "InstructFault", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "PresetInv", .MemberType = TYPE_BOOL, .Offset = 0})


        ElseIf upperName = "FBD_COUNTER" Then
            ' FBD_COUNTER structure - Standard 12 bytes
            template.TemplateName = "FBD_COUNTER"
            ' Only the exact name reaches this branch, since the COUNTER branch excludes
            ' FBD_COUNTER. Unlike FBD_TIMER, this layout has no Status member, and its CU to UN
            ' flags sit at offset 8, as in the plain COUNTER layout.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "CuEnable", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "CdEnable", .MemberType = TYPE_BOOL, .Offset = 0})
            ' PRE sits between CdEnable and Reset, so list position does not follow offset here;
            ' code that walks Members in order meets PRE fourth.
            template.Members.Add(New TemplateMember With {.MemberName = "PRE", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Reset", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ACC", .MemberType = TYPE_DINT, .Offset = 4})
            ' These five output flags share offset 8 like COUNTER's CTL flags, but no CTL DWORD
            ' member is added here, so nothing but the flags is recorded at offset 8.
            template.Members.Add(New TemplateMember With {.MemberName = "CU", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "CD", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "DN", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "OV", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "UN", .MemberType = TYPE_BOOL, .Offset = 8})


        ElseIf upperName = "FBD_BOOLEAN_NOT" Then
            ' FBD_BOOLEAN_NOT structure - 4 bytes (1 DWORD)
            ' NOT is UnarySystem: only In -> Out
            template.TemplateName = "FBD_BOOLEAN_NOT"
            ' NOT has one input, so its list is the shortest of the Boolean blocks: EnableIn, In,
            ' EnableOut and Out, four BOOLs all at offset 0.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Out", .MemberType = TYPE_BOOL, .Offset = 0})


        ElseIf upperName = "FBD_BOOLEAN_AND" OrElse upperName = "FBD_BOOLEAN_OR" OrElse upperName = "FBD_BOOLEAN_XOR" Then
            ' FBD_BOOLEAN_AND/OR/XOR structures with In1-In8
            template.TemplateName = knownName
            ' AND, OR and XOR share one layout and differ only in TemplateName, which takes
            ' knownName unchanged. For example, "fbd_boolean_or" keeps its lower-case spelling,
            ' while the NOT branch and the other fixed-name branches normalise the name to upper
            ' case.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            ' In1 through In8 give eight inputs, so the list holds 11 members: EnableIn, the eight
            ' inputs, EnableOut and Out, all BOOLs at offset 0.
            template.Members.Add(New TemplateMember With {.MemberName = "In1", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In2", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In3", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In4", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In5", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In6", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In7", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In8", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            ' Out comes last, after EnableOut, in the same order the NOT and ONESHOT layouts use.
            template.Members.Add(New TemplateMember With {.MemberName = "Out", .MemberType = TYPE_BOOL, .Offset = 0})


        ElseIf upperName = "FBD_ONESHOT" Then
            ' FBD_ONESHOT structure - Standard 12 bytes
            template.TemplateName = "FBD_ONESHOT"
            ' ONESHOT keeps four BOOLs at offset 0 in the same EnableIn, input, EnableOut, output
            ' pattern as NOT; only the output name, OutputPulse, differs.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "OutputPulse", .MemberType = TYPE_BOOL, .Offset = 0})

        ElseIf upperName = "CONNECTION_STATUS" Then
            ' CONNECTION_STATUS structure - Standard 8 bytes
            template.TemplateName = "CONNECTION_STATUS"
            ' Only two BOOL members are defined, both at offset 0, and TemplateName is fixed to
            ' the upper-case literal.
            template.Members.Add(New TemplateMember With {.MemberName = "RunMode", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ConnectionFaulted", .MemberType = TYPE_BOOL, .Offset = 0})

        ElseIf upperName = "HL_LIMIT" OrElse upperName = "HIGHLOWLIMIT" OrElse upperName = "HIGH_LOW_LIMIT" Then
            ' HL_LIMIT (High Low Limit) structure
            ' The structure layout: EnableIn, In, HighLimit, LowLimit, SelectLimit, EnableOut, Out, flags
            ' For REAL: In/HighLimit/LowLimit/Out are REAL (4 bytes)
            template.TemplateName = knownName
            ' Three spellings lead here, and TemplateName keeps the caller's text, so
            ' "HighLowLimit" stays "HighLowLimit" rather than being normalised to HL_LIMIT. Every
            ' member is recorded at offset 0. The input and output values are REAL, and
            ' SelectLimit is a DINT.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "HighLimit", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "LowLimit", .MemberType = TYPE_REAL, .Offset = 0})
            ' SelectLimit is the only DINT among the inputs. It, the REAL limits beside it and the
            ' REAL Out are told apart by name and type, since all their offsets are 0.
            template.Members.Add(New TemplateMember With {.MemberName = "SelectLimit", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Out", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "HighAlarm", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "LowAlarm", .MemberType = TYPE_BOOL, .Offset = 0})
            ' Status and its three BOOL flags close the list, in the same Status-then-flags
            ' pattern used by SCALE, MULTIPLEXER and FUNCTION_GENERATOR below.
            template.Members.Add(New TemplateMember With {.MemberName = "Status", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InstructFault", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "LimitsInv", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "SelectLimitInv", .MemberType = TYPE_BOOL, .Offset = 0})

        ElseIf upperName = "CAM_PROFILE" Then
            ' CAM_PROFILE structure - Standard 4 bytes
            template.TemplateName = "CAM_PROFILE"
            ' CAM_PROFILE defines a single member, a DINT named Status at offset 0, and no enable
            ' or data members.
            template.Members.Add(New TemplateMember With {.MemberName = "Status", .MemberType = TYPE_DINT, .Offset = 0})


        ElseIf upperName = "SCALE" Then
            ' SCALE structure
            template.TemplateName = "SCALE"
            ' SCALE takes a REAL In, four REAL range bounds (raw max and min, then
            ' engineering-unit max and min) and a Limiting BOOL. All of its members are at offset
            ' 0.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InRawMax", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InRawMin", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InEUMax", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InEUMin", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Limiting", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Out", .MemberType = TYPE_REAL, .Offset = 0})
            ' Two alarm BOOLs follow Out, then come Status, InstructFault and InRawRangeInv, for
            ' 14 members in all.
            template.Members.Add(New TemplateMember With {.MemberName = "MaxAlarm", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "MinAlarm", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Status", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InstructFault", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InRawRangeInv", .MemberType = TYPE_BOOL, .Offset = 0})

        ElseIf upperName = "SELECT" Then
            ' SELECT structure
            template.TemplateName = "SELECT"
            ' SELECT has two REAL inputs and a BOOL SelectorIn, and it carries no Status block.
            ' Its six members are all at offset 0.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In1", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In2", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "SelectorIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Out", .MemberType = TYPE_REAL, .Offset = 0})

        ElseIf upperName = "MULTIPLEXER" Then
            ' MULTIPLEXER structure - Standard
            template.TemplateName = "MULTIPLEXER"
            ' MULTIPLEXER has eight REAL inputs, In1 to In8, a DINT Selector instead of SELECT's
            ' BOOL SelectorIn, and a Status block that ends with SelectorInv. That makes 15
            ' members, all at offset 0.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In1", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In2", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In3", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In4", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In5", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In6", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In7", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In8", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Selector", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Out", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Status", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InstructFault", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "SelectorInv", .MemberType = TYPE_BOOL, .Offset = 0})

        ElseIf upperName = "FUNCTION_GENERATOR" Then
            ' FUNCTION_GENERATOR - for FBD_FUNCTIONGEN instruction
            template.TemplateName = "FUNCTION_GENERATOR"
            ' In is REAL and the two sizes, XY1Size and XY2Size, are DINTs. A BOOL Select follows
            ' them and comes before EnableOut.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "In", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "XY1Size", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "XY2Size", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Select", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Out", .MemberType = TYPE_REAL, .Offset = 0})
            ' Status is followed by four BOOL flags: InstructFault, one Inv flag for each of the
            ' two sizes, and XisOutofOrder, which is the last member in this layout.
            template.Members.Add(New TemplateMember With {.MemberName = "Status", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InstructFault", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "XY1SizeInv", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "XY2SizeInv", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "XisOutofOrder", .MemberType = TYPE_BOOL, .Offset = 0})

        ElseIf upperName = "REDUNDANT_INPUT" OrElse upperName = "REDUNDANT_OUTPUT" OrElse upperName = "EMERGENCY_STOP" OrElse upperName = "ENABLE_PENDANT" OrElse upperName = "DIVERSE_INPUT" OrElse upperName = "TWO_HAND_RUN_STATION" Then
            ' Safety instructions: packed flags
            template.TemplateName = knownName
            ' Six safety names share this one layout. Each gets the same 12 BOOLs at offset 0 and
            ' differs only in TemplateName, which is knownName as passed. A change here therefore
            ' affects REDUNDANT_INPUT, REDUNDANT_OUTPUT, EMERGENCY_STOP, ENABLE_PENDANT,
            ' DIVERSE_INPUT and TWO_HAND_RUN_STATION alike.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ResetType", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ChannelA", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ChannelB", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "CircuitReset", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "FaultReset", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            ' The output-side members begin after EnableOut: O1, then CI, CRHO, II and FP as
            ' further BOOL flags.
            template.Members.Add(New TemplateMember With {.MemberName = "O1", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "CI", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "CRHO", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "II", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "FP", .MemberType = TYPE_BOOL, .Offset = 0})

        ElseIf upperName = "FIVE_POSITION_MODE_SELECTOR" OrElse upperName = "FIVEPOSITIONMODESELECTOR" Then
            ' 5 position mode selector structure - 2 bytes
            template.TemplateName = knownName
            ' Two spellings, with and without underscores, lead here, and TemplateName keeps the
            ' caller's spelling. All 16 members are BOOLs at offset 0.
            template.Members.Add(New TemplateMember With {.MemberName = "EnableIn", .MemberType = TYPE_BOOL, .Offset = 0})
            ' Input1 to Input5 come first. InputStatus, Lock and Reset sit between them and
            ' EnableOut, and five outputs, O1 to O5, follow, with FP closing the list.
            template.Members.Add(New TemplateMember With {.MemberName = "Input1", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Input2", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Input3", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Input4", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Input5", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "InputStatus", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Lock", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Reset", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EnableOut", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "O1", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "O2", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "O3", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "O4", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "O5", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "FP", .MemberType = TYPE_BOOL, .Offset = 0})

        ElseIf upperName = "MOTION_INSTRUCTION" Then
            ' MOTION_INSTRUCTION structure
            template.TemplateName = "MOTION_INSTRUCTION"
            ' MOTION_INSTRUCTION lists a DINT Flags word first, then six BOOLs. All of them, Flags
            ' included, are recorded at offset 0, so the BOOLs are linked to Flags only by
            ' following it in the list.
            template.Members.Add(New TemplateMember With {.MemberName = "Flags", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "EN", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "DN", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ER", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "IP", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "AC", .MemberType = TYPE_BOOL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "PC", .MemberType = TYPE_BOOL, .Offset = 0})
            ' Three DINT diagnostic words, three REAL speed and position values and a final DINT
            ' Segment complete the 14 members.
            template.Members.Add(New TemplateMember With {.MemberName = "Status", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ExtendedError", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ServoFault", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "StartSpeed", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "TargetPosition", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ActualPosition", .MemberType = TYPE_REAL, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "Segment", .MemberType = TYPE_DINT, .Offset = 0})


        ElseIf upperName = "STRING" Then
            ' STRING structure
            ' Member: LEN (DINT, size 4), DATA (SINT[82], size 82)
            template.TemplateName = "STRING"
            ' LEN at offset 0 takes bytes 0 to 3, so DATA at offset 4, with 82 one-byte SINT
            ' elements, covers offsets 4 to 85. The nameless size branch near the end adds the
            ' same two members, so both branches must be kept in step.
            template.Members.Add(New TemplateMember With {.MemberName = "LEN", .MemberType = TYPE_DINT, .Offset = 0})
            ' DATA is a SINT array of 82 elements starting at offset 4
            template.Members.Add(New TemplateMember With {.MemberName = "DATA", .MemberType = TYPE_SINT, .Offset = 4, .ArrayDimension1 = 82})

        ElseIf structSize = 12 AndAlso (memberCount = 6) AndAlso upperName = "" Then
            ' No name, but dimensions suggest TIMER. Clone TIMER layout
            template.TemplateName = "TIMER"
            ' This branch is reached only when knownName is null or empty, structSize is 12 and
            ' memberCount is 6. For example, (12, 6) gives TIMER, while (12, 7) goes on to
            ' COUNTER. The count of 6 equals the six members added here, which copy the named
            ' TIMER branch, so a change to one should be made in both.
            template.Members.Add(New TemplateMember With {.MemberName = "CTL", .MemberType = TYPE_DWORD, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "PRE", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ACC", .MemberType = TYPE_DINT, .Offset = 4})
            template.Members.Add(New TemplateMember With {.MemberName = "EN", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "TT", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "DN", .MemberType = TYPE_BOOL, .Offset = 8})

        ElseIf structSize = 12 AndAlso (memberCount = 7 OrElse memberCount = 8) AndAlso upperName = "" Then
            ' No name, but dimensions suggest COUNTER. Clone COUNTER layout
            template.TemplateName = "COUNTER"
            ' With no name and a structSize of 12, a memberCount of 7 or 8 selects COUNTER, and
            ' the eight members added match the named COUNTER branch. Any other count with no
            ' name, such as (12, 5) or (12, 9), reaches Return Nothing.
            template.Members.Add(New TemplateMember With {.MemberName = "CTL", .MemberType = TYPE_DWORD, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "PRE", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "ACC", .MemberType = TYPE_DINT, .Offset = 4})
            template.Members.Add(New TemplateMember With {.MemberName = "CU", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "CD", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "DN", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "OV", .MemberType = TYPE_BOOL, .Offset = 8})
            template.Members.Add(New TemplateMember With {.MemberName = "UN", .MemberType = TYPE_BOOL, .Offset = 8})

        ElseIf (structSize = 84 OrElse structSize = 88) AndAlso upperName = "" Then
            ' No name, but size matches STRING. Clone STRING layout
            template.TemplateName = "STRING"
            ' A nameless definition of 84 or 88 bytes becomes STRING. memberCount is not checked
            ' here, so (84, 0), with the count left at its default, also matches. The two members
            ' mirror the named STRING branch.
            template.Members.Add(New TemplateMember With {.MemberName = "LEN", .MemberType = TYPE_DINT, .Offset = 0})
            template.Members.Add(New TemplateMember With {.MemberName = "DATA", .MemberType = TYPE_SINT, .Offset = 4, .ArrayDimension1 = 82})

        Else
            ' Unknown template or raw atomic type without named definition
            ' Leave blank for dynamic resolution via TemplateParser
            Return Nothing
        End If

        ' Only a matched branch reaches this line; the Else returns Nothing, so callers must test
        ' for Nothing. Nothing is also the result when the call gives no name and leaves
        ' structSize at its default of 0.
        Return template
    End Function

End Module
