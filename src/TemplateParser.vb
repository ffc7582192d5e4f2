Module TemplateParser
    Friend Sub ParseTemplateData(template As TemplateDefinition, data As Byte(), Optional statusCallback As Action(Of String) = Nothing)
        If data Is Nothing OrElse data.Length < 14 Then
            statusCallback?.Invoke($"Template data too short: {If(data IsNot Nothing, data.Length, 0)} bytes")
            Exit Sub
        End If
        
        Try
            Dim offset = 0
            
            ' Extract member definitions
            Dim memberCount = template.MemberCount And &HFFF
            
            If (memberCount * 8) > data.Length Then
                memberCount = data.Length \ 8
            End If
            
            If memberCount <= 0 Then
                memberCount = Math.Max(1, Math.Min(data.Length \ 16, 100))
            End If
            
            If memberCount > 500 Then
                statusCallback?.Invoke($"Member count {memberCount} capped to 500")
                memberCount = 500
            End If
            
            ' Show atomic values for debugging
            statusCallback?.Invoke($"MemberCount={template.MemberCount}, DataLen={data.Length}, Using={memberCount}")
                    
            ' Storage for member metadata
            Dim memberInfoList As New List(Of (ArrayDims As UInt16, Info As UInt16, Offset As UInt32))
            
            ' First, extract member metadata (8 bytes each)
            For i = 0 To memberCount - 1
                If offset + 8 > data.Length Then Exit For
                
                ' Read the 8-byte member structure
                Dim arrayDims = BitConverter.ToUInt16(data, offset)
                offset += 2
                Dim memberInfo = BitConverter.ToUInt16(data, offset)
                offset += 2
                Dim memberOffset = BitConverter.ToUInt32(data, offset)
                offset += 4
                
                memberInfoList.Add((arrayDims, memberInfo, memberOffset))
            Next
            
            ' Now read the string table
            Dim dataOffset = offset
            
            ' Check for string table start
            ' The string table starts with the template name (AnimDwordData; or AB:AnimDwordData;)
            ' For template instances (like _0007:Recipes), the object name "Recipes" comes at the END
            ' For misaligned reads, we might start mid-name (e.g., "imDwordData;")
            Dim hasTemplateNameHeader = False
            Dim vendorPrefixOffset = -1
            
            ' Look for specific AB: vendor prefix pattern (3 bytes: 65 66 58) with safe bounds checking
            For i = 0 To data.Length - 4
                If data(i) = 65 AndAlso data(i + 1) = 66 AndAlso data(i + 2) = 58 Then
                    vendorPrefixOffset = i
                    Exit For
                End If
            Next
            
            If vendorPrefixOffset >= 0 Then
                ' Found AB: vendor prefix at specific offset
                dataOffset = vendorPrefixOffset
                statusCallback?.Invoke($"  Found vendor prefix 'AB:' at offset {vendorPrefixOffset}")
            Else
                ' Could not find a clear vendor prefix. Look forward from the parsed
                ' member metadata for a named template-name or object-name entry.
                Dim minSearchOffset = offset
                If minSearchOffset < 8 Then minSearchOffset = 8  ' Avoid misinterpreting early metadata
                If minSearchOffset >= data.Length Then
                    minSearchOffset = Math.Max(8, data.Length - 50) ' Add reasonable bounds
                End If
                Dim foundTableStart = False
                
                ' Search forward from the parsed metadata looking for a name start.
                For i = minSearchOffset To data.Length - 3
                    Dim ch = data(i)
                    If ch >= 65 AndAlso ch <= 90 OrElse ch = 95 Then  ' A-Z or _
                        ' Check if this looks like a name start rather than a random byte coincidence.
                        Dim isValidName = True
                        Dim endOffset = -1
                        For j = i + 1 To Math.Min(i + 80, data.Length - 1)
                            Dim c = data(j)
                            If c = 0 Then
                                If j - i < 2 Then
                                    ' A single letter before the terminator is no name.
                                    isValidName = False
                                Else
                                    endOffset = j
                                End If
                                Exit For
                            ElseIf c < 65 OrElse c > 90 Then  ' Not A-Z
                                If c < 97 OrElse c > 122 Then  ' Not a-z
                                    If c < 48 OrElse c > 57 Then  ' Not 0-9
                                        If c <> 95 AndAlso c <> 58 AndAlso c <> 59 Then  ' Not _ : ;
                                            isValidName = False
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If isValidName Then
                            If endOffset = -1 Then
                                endOffset = data.Length
                            End If
                            If endOffset > i Then
                                If i >= 2 Then
                                    Dim previousNameOffset = BitConverter.ToUInt16(data, i - 2)
                                    If previousNameOffset = 0 OrElse (i >= 8 AndAlso (i Mod 8 = 0)) Then
                                        dataOffset = i
                                        foundTableStart = True
                                        If endOffset = data.Length Then
                                            hasTemplateNameHeader = True
                                        End If
                                        Exit For
                                    End If
                                    ' A candidate that fails the check is passed over.
                                    Continue For
                                End If

                                dataOffset = i
                                foundTableStart = True
                                If endOffset = data.Length Then
                                    hasTemplateNameHeader = True
                                End If
                                Exit For
                            End If
                        End If
                    End If
                Next
                
                If Not foundTableStart Then
                    statusCallback?.Invoke($"  No string table found, using offset {dataOffset}")
                End If
            End If
                    
            ' Extract template name (may be null/empty for instances)
            Dim templateName = ReadNullTerminatedString(data, dataOffset)
            ' If the data starts with a template name, then dataOffset points to it
            statusCallback?.Invoke($"Template name at offset {dataOffset}: '{templateName}'")
                
            ' Determine if this is an actual template name
            Dim isActualTemplateName = Not String.IsNullOrEmpty(templateName) AndAlso Not hasTemplateNameHeader
            
            ' For non-template cases, check if this should be treated as the StringTable marker
            If isActualTemplateName AndAlso Not templateName.StartsWith("AB:") AndAlso Not templateName.Contains(";") Then
                ' Extract base name for validation
                Dim baseName = templateName
                If baseName.Contains(":") Then
                    baseName = baseName.Substring(baseName.LastIndexOf(":"c) + 1)
                End If
                
                If baseName.Length < 2 Then
                    ' Too short to be a valid template name
                    isActualTemplateName = False
                ElseIf baseName.Length >= 6 Then
                    ' For names 6+ chars, check if starts with lowercase (typical prefix)
                    If Char.IsLower(baseName(0)) Then
                        ' Count uppercase letters in pairs (e.g., DwordData has "DD")
                        Dim upperPairs = 0
                        For k = 1 To baseName.Length - 2 Step 2
                            If Char.IsUpper(baseName(k)) AndAlso Char.IsUpper(baseName(k + 1)) Then
                                upperPairs += 1
                            End If
                        Next
                        ' If has 2+ pairs and they make up 60%+ of the name, likely string table marker
                        If upperPairs >= 2 AndAlso upperPairs * 2 >= (baseName.Length - 1) * 0.6 Then
                            isActualTemplateName = False
                        End If
                    End If
                    
                    ' If still considered a template name, check for corruption patterns
                    If isActualTemplateName AndAlso baseName.Length >= 8 Then
                        If baseName.Contains("CACA") OrElse baseName.Contains("EBEB") OrElse 
                           baseName.Contains("EAEA") OrElse baseName.Contains("DEDE") Then
                            isActualTemplateName = False
                        End If
                    End If
                End If
            End If
            
            Dim templateNameBytes = System.Text.Encoding.ASCII.GetByteCount(templateName)
            
            If isActualTemplateName Then
                ' Templates have the full name: AB:Program:Cell1:MotionPlanner;
                ' Extract just the base name
                If templateName.Contains(";") Then
                    Dim semiPos = templateName.IndexOf(";"c)
                    Dim colonPos = templateName.IndexOf(":"c)
                    If colonPos >= 0 AndAlso colonPos < semiPos Then
                        ' Has colon before semicolon, extract between them
                        templateName = templateName.Substring(colonPos + 1, semiPos - colonPos - 1)
                    Else
                        ' No colon or colon after semicolon, just remove semicolon: AB; -> AB
                        templateName = templateName.Substring(0, semiPos)
                    End If
                ElseIf templateName.StartsWith("AB:") Then
                    ' Just the vendor prefix with no semicolon
                    templateName = templateName.Substring(3)  ' Remove AB:
                ElseIf templateName.Contains(":") Then
                    ' Full path without semicolon? Extract last part
                    templateName = templateName.Substring(templateName.LastIndexOf(":"c) + 1)
                End If
                template.TemplateName = templateName
            End If
                    
            ' Skip past the string at dataOffset (including null terminator)
            dataOffset += templateNameBytes + 1  ' +1 for null terminator
            
            ' Skip any empty slots (nulls) to find actual object names
            While dataOffset < data.Length AndAlso data(dataOffset) = 0
                dataOffset += 1
            End While
                    
            ' Now read object names (these correspond to members)
            Dim objectNames As New List(Of String)
            Dim truncatedCount = 0 ' Track how many names were truncated
            
            For m = 0 To memberInfoList.Count - 1
                If dataOffset >= data.Length Then Exit For
                
                ' Skip any nulls between strings
                While dataOffset < data.Length AndAlso data(dataOffset) = 0
                    dataOffset += 1
                End While
                
                If dataOffset >= data.Length Then Exit For
                
                ' Read null-terminated string with truncation tracking
                Dim wasTruncated = False
                Dim memberName = ReadNullTerminatedString(data, dataOffset, wasTruncated)
                
                If String.IsNullOrEmpty(memberName) Then
                    Exit For
                End If
                
                ' Security/bounds check: Stop at truncated strings
                ' A truncated string means we've read beyond the valid string table
                If wasTruncated Then
                    truncatedCount += 1
                    Exit For
                End If
                
                objectNames.Add(memberName)
                dataOffset += System.Text.Encoding.ASCII.GetByteCount(memberName) + 1
            Next
            
            ' Log truncation warnings if any strings were incomplete
            If truncatedCount > 0 Then
                statusCallback?.Invoke($"  Warning: {truncatedCount} member name(s) truncated due to incomplete data transfer")
            End If
            
            ' Combine metadata and names to create members
            For m = 0 To Math.Min(memberInfoList.Count, objectNames.Count) - 1
                Dim member As New TemplateMember()
                member.MemberName = objectNames(m)
                member.MemberType = memberInfoList(m).Info
                member.Offset = memberInfoList(m).Offset
                
                ' Parse array dimensions from ArrayDims field
                ' Only set dimension if bit 13 (0x2000 = structure/array flag) is set
                Dim arrayDimValue = memberInfoList(m).ArrayDims
                If (memberInfoList(m).Info And &H2000) <> 0 AndAlso arrayDimValue > 0 Then
                    ' This is ArrayDims value, possibly with flags in high bits
                    member.ArrayDimension1 = arrayDimValue
                End If
                
                template.Members.Add(member)
            Next
            
            statusCallback?.Invoke($"Template '{template.TemplateName}' parsed with {template.Members.Count} members")
            
        Catch ex As Exception
            statusCallback?.Invoke($"Error parsing template: {ex.Message}")
        End Try
    End Sub
    
    Private Function ReadNullTerminatedString(data As Byte(), startOffset As Integer, Optional ByRef wasTruncated As Boolean = False) As String
        wasTruncated = False
        If startOffset >= data.Length Then Return ""
        
        Dim endOffset = startOffset
        While endOffset < data.Length AndAlso data(endOffset) <> 0
            endOffset += 1
        End While
        
        ' Track if we hit end of buffer without finding null terminator
        ' This indicates a truncated/incomplete string
        If endOffset >= data.Length Then
            ' Only mark as truncated if we've used all available data (no null terminator)
            If endOffset = data.Length OrElse data(endOffset) <> 0 Then
                wasTruncated = True
            End If
        End If
        
        If endOffset > startOffset Then
            Return System.Text.Encoding.ASCII.GetString(data, startOffset, endOffset - startOffset)
        End If
        
        Return ""
    End Function
    
End Module
