''' <summary>
''' Flattens controller symbol instances into a list of TagInfo rows, one per leaf value, each
''' marked "Read/Write". ExpandTags walks the symbols in order, and ExpandSymbol drops filtered
''' names and motion-axis templates, then routes each symbol to array expansion, UDT member
''' expansion or a single row. UDT expansion recurses through template members, looked up in the
''' shared template cache keyed by template id, building dotted member paths and bracketed index
''' paths. The cache is only read here, and recursion stops past depth 10 so self-referencing
''' templates cannot loop forever.
''' </summary>
Public Class TagExpander
    Private ReadOnly _templateCache As Dictionary(Of UInt16, TemplateDefinition)
    
    Public Sub New(templateCache As Dictionary(Of UInt16, TemplateDefinition))
        _templateCache = templateCache
    End Sub
    
    ''' <summary>
    ''' Rows come out in input order, with each symbol expanded depth-first, so a UDT's members
    ''' appear together right after earlier symbols.
    ''' </summary>
    Public Function ExpandTags(symbols As IEnumerable(Of SymbolInstance), scope As String) As List(Of TagInfo)
        Dim tags As New List(Of TagInfo)
        
        For Each symbol In symbols
            ExpandSymbol(symbol, scope, tags)
        Next
        
        Return tags
    End Function
    
    Private Sub ExpandSymbol(symbol As SymbolInstance, scope As String, tags As List(Of TagInfo))
        Dim baseName = symbol.SymbolName

        ' Names with system prefixes such as "Program:" or "Map:" produce no rows at all.
        If ShouldSkipTag(baseName) Then Return

        ' Skip AXIS templates — internal firmware templates, not real user data
        If symbol.IsStructure AndAlso _templateCache.ContainsKey(symbol.TemplateInstanceId) Then
            ' A null template name is treated as empty so ToUpper cannot fail; any name beginning
            ' with "AXIS_" ends expansion for this symbol.
            Dim upperName = If(_templateCache(symbol.TemplateInstanceId).TemplateName, "").ToUpper()
            If upperName.StartsWith("AXIS_") OrElse upperName.StartsWith("AXIS_SERVO") _
                OrElse upperName.StartsWith("AXIS_GENERIC") OrElse upperName.StartsWith("AXIS_CONSUMED") _
                OrElse upperName.StartsWith("AXIS_VIRTUAL") Then
                Return
            End If
        End If

        ' Array status is checked before UDT status, so an array of structures goes through
        ' ExpandArray, which expands each element's members itself.
        Dim isArray = symbol.ArrayDimension1 > 0
        Dim isUDT = symbol.IsStructure AndAlso _templateCache.ContainsKey(symbol.TemplateInstanceId)
        
        If isArray Then
            ExpandArray(symbol, baseName, scope, isUDT, tags)
        ElseIf isUDT Then
            ExpandUDT(symbol, baseName, scope, tags)
        Else
            tags.Add(CreateTagInfo(symbol, scope))
        End If
    End Sub
    
    Private Sub ExpandArray(symbol As SymbolInstance, baseName As String, scope As String, isUDT As Boolean, tags As List(Of TagInfo))
        ' Missing second and third dimensions become 1 so the nested loops below still run exactly
        ' once for them.
        Dim dim1 = CInt(symbol.ArrayDimension1)
        Dim dim2 = If(symbol.ArrayDimension2 > 0, CInt(symbol.ArrayDimension2), 1)
        Dim dim3 = If(symbol.ArrayDimension3 > 0, CInt(symbol.ArrayDimension3), 1)
        
        ' BOOL and DWORD arrays: declared element counts are in 32-bit words,
        ' but actual elements are individual bits / 32-bit words respectively.
        ' Multiply the outermost dimension(s) by 32.
        Dim baseType = CType(symbol.SymbolType And &HFF, UInt16)
        ' For example, a BOOL array declared with ArrayDimension1 = 2 gets dim1 = 64, producing
        ' names Foo[0] through Foo[63].
        If baseType = TYPE_BOOL OrElse baseType = TYPE_DWORD Then
            dim1 = dim1 * 32
            If symbol.ArrayDimension2 > 0 Then dim2 = dim2 * 32
            If symbol.ArrayDimension3 > 0 Then dim3 = dim3 * 32
        End If
        
        ' The row count is dim1 * dim2 * dim3 with i outermost, so a 2x3 array yields [0,0],
        ' [0,1], [0,2], [1,0], [1,1], [1,2].
        For i = 0 To dim1 - 1
            For j = 0 To dim2 - 1
                For k = 0 To dim3 - 1
                    Dim arrayName As String
                    ' The bracket format follows the declared dimensions rather than the loop
                    ' bounds, so a one-dimensional array never shows padded ",0" indices.
                    If symbol.ArrayDimension3 > 0 Then
                        arrayName = $"{baseName}[{i},{j},{k}]"
                    ElseIf symbol.ArrayDimension2 > 0 Then
                        arrayName = $"{baseName}[{i},{j}]"
                    Else
                        arrayName = $"{baseName}[{i}]"
                    End If
                    
                    If isUDT Then
                        ' Each element starts member expansion at depth 0, so the depth limit
                        ' applies per element, not to the array as a whole.
                        AddUDTMembersExpanded(symbol.TemplateInstanceId, arrayName, scope, 0, tags)
                    Else
                        tags.Add(New TagInfo With {
                            .TagName = arrayName,
                            .Scope = scope,
                            .Access = "Read/Write",
                            .DataType = symbol.DataTypeName,
                            .Dimensions = ""
                        })
                    End If
                Next
            Next
        Next
    End Sub
    
    Private Sub ExpandUDT(symbol As SymbolInstance, baseName As String, scope As String, tags As List(Of TagInfo))
        ' Any template whose name contains "STRING", in any case, is reported as one STRING row
        ' instead of exposing its internal members.
        If If(_templateCache(symbol.TemplateInstanceId).TemplateName, "").ToUpper().Contains("STRING") Then
            Dim item As New TagInfo With {
                .TagName = baseName,
                .Scope = scope,
                .Access = "Read/Write",
                .DataType = "STRING",
                .Dimensions = ""
            }

            tags.Add(item)
            Return
        End If
        AddUDTMembersExpanded(symbol.TemplateInstanceId, baseName, scope, 0, tags)
    End Sub
    
    Private Sub AddUDTMembersExpanded(templateId As UInt16, parentPath As String, scope As String, depth As Integer, tags As List(Of TagInfo))
        ' Depths 0 through 10 are expanded; a deeper call returns without adding any row, so
        ' members below that level are silently left out.
        If depth > 10 Then Return ' Prevent infinite recursion
        
        ' The fallback type name uses the numeric id, e.g. template 42 becomes "UDT_42".
        If Not _templateCache.ContainsKey(templateId) Then
            ' Template not in cache - add parent without members
            tags.Add(New TagInfo With {
                .TagName = parentPath,
                .Scope = scope,
                .Access = "Read/Write",
                .DataType = $"UDT_{templateId}",
                .Dimensions = ""
            })
            Return
        End If
        
        Dim template = _templateCache(templateId)
        
        ' An empty template still yields one row for the parent so the tag does not vanish from
        ' the output.
        If template.Members.Count = 0 Then
            ' Template has no members - add the parent itself
            tags.Add(New TagInfo With {
                .TagName = parentPath,
                .Scope = scope,
                .Access = "Read/Write",
                .DataType = If(String.IsNullOrEmpty(template.TemplateName), $"UDT_{templateId}", template.TemplateName),
                .Dimensions = ""
            })
            Return
        End If
        
        For Each member In template.Members
            ' Filtered members produce no row and are not recursed into.
            If ShouldSkipMember(member.MemberName) Then Continue For
            
            Dim memberPath = $"{parentPath}.{member.MemberName}"
            
            Dim isArray = member.ArrayDimension1 > 0
            ' A member flagged as a structure whose template is not cached is treated as a plain
            ' leaf with its own DataTypeName.
            Dim isNestedUDT = member.IsStructure AndAlso _templateCache.ContainsKey(member.NestedTemplateId)
            
            If isArray Then
                ExpandMemberArray(member, memberPath, scope, isNestedUDT, depth, tags)
            ElseIf isNestedUDT Then
                ' Depth increases by one per nesting level, which is what lets the guard at the
                ' top end recursion.
                AddUDTMembersExpanded(member.NestedTemplateId, memberPath, scope, depth + 1, tags)
            Else
                tags.Add(New TagInfo With {
                    .TagName = memberPath,
                    .Scope = scope,
                    .Access = "Read/Write",
                    .DataType = member.DataTypeName,
                    .Dimensions = ""
                })
            End If
        Next
    End Sub
    
    Private Sub ExpandMemberArray(member As TemplateMember, memberBasePath As String, scope As String, isNestedUDT As Boolean, depth As Integer, tags As List(Of TagInfo))
        ' Unlike ExpandArray, member counts are used as declared, with no BOOL/DWORD
        ' multiplication by 32.
        Dim dim1 = CInt(member.ArrayDimension1)
        Dim dim2 = If(member.ArrayDimension2 > 0, CInt(member.ArrayDimension2), 1)
        Dim dim3 = If(member.ArrayDimension3 > 0, CInt(member.ArrayDimension3), 1)
        
        For i = 0 To dim1 - 1
            For j = 0 To dim2 - 1
                For k = 0 To dim3 - 1
                    Dim arrayPath As String
                    If member.ArrayDimension3 > 0 Then
                        arrayPath = $"{memberBasePath}[{i},{j},{k}]"
                    ElseIf member.ArrayDimension2 > 0 Then
                        arrayPath = $"{memberBasePath}[{i},{j}]"
                    Else
                        arrayPath = $"{memberBasePath}[{i}]"
                    End If
                    
                    If isNestedUDT Then
                        ' Each element of a nested UDT array recurses one level deeper than the
                        ' member that holds it.
                        AddUDTMembersExpanded(member.NestedTemplateId, arrayPath, scope, depth + 1, tags)
                    Else
                        tags.Add(New TagInfo With {
                            .TagName = arrayPath,
                            .Scope = scope,
                            .Access = "Read/Write",
                            .DataType = member.DataTypeName,
                            .Dimensions = ""
                        })
                    End If
                Next
            Next
        Next
    End Sub
    
    Private Function ShouldSkipTag(tagName As String) As Boolean
        ' Prefix checks are case-sensitive, so "program:" would not be skipped.
        Return tagName.StartsWith("Cxn:") OrElse _
               tagName.StartsWith("Map:") OrElse _
               tagName.StartsWith("Task:") OrElse _
               tagName.StartsWith("Program:") OrElse _
               tagName.StartsWith("Routine:") OrElse _
               tagName.StartsWith("UDI:")
    End Function
    
    Private Function ShouldSkipMember(memberName As String) As Boolean
        ' Matching names are treated as internal or padding fields; names containing "?" are
        ' dropped as corrupted.
        Return memberName.StartsWith("ZZZZZZZZZZ") OrElse _
               memberName.StartsWith("__") OrElse _
               memberName.StartsWith("pad") OrElse _
               memberName = "CfgIDNum" OrElse _
               memberName = "CfgRevNum" OrElse _
               memberName = "CfgSize" OrElse _
               memberName = "ModuleCfgBits" OrElse _
               memberName.Contains("?")  ' Skip corrupted member names
    End Function
    
    Private Function CreateTagInfo(symbol As SymbolInstance, scope As String) As TagInfo
        ' Non-UDT symbol — use symbol's own name and type directly.
        Dim tag As New TagInfo()
        tag.TagName = symbol.SymbolName
        tag.Scope = scope
        tag.Access = "Read/Write"
        ' This is the only path that keeps the symbol's own dimension string; every expanded row
        ' sets Dimensions to empty.
        tag.Dimensions = symbol.DimensionsString

        ' If the symbol references a template but has no arrays, show the UDT name
        If symbol.IsStructure AndAlso _templateCache.ContainsKey(symbol.TemplateInstanceId) Then
            Dim tmpl = _templateCache(symbol.TemplateInstanceId)
            tag.DataType = If(String.IsNullOrEmpty(tmpl.TemplateName), $"UDT_{symbol.TemplateInstanceId}", tmpl.TemplateName)
        Else
            tag.DataType = symbol.DataTypeName
        End If

        Return tag
    End Function

End Class
