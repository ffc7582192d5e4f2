Public Module CIPConstants
    ' EtherNet/IP Commands
    Public Const CMD_REGISTER_SESSION As UInt16 = &H65
    Public Const CMD_UNREGISTER_SESSION As UInt16 = &H66
    Public Const CMD_SEND_RR_DATA As UInt16 = &H6F
    Public Const CMD_LIST_IDENTITY As UInt16 = &H63
    
    ' CIP Service Codes
    Public Const SVC_GET_ATTRIBUTES_ALL As Byte = &H1
    Public Const SVC_GET_INSTANCE_ATTR_LIST As Byte = &H55
    Public Const SVC_READ_TEMPLATE As Byte = &H4C
    Public Const SVC_UNCONNECTED_SEND As Byte = &H52
    
    ' CIP Class Codes
    Public Const CLASS_CONN_MANAGER As Byte = &H6
    Public Const CLASS_SYMBOL As Byte = &H6B
    Public Const CLASS_TEMPLATE As Byte = &H6C
    
    ' CIP General Status Codes
    Public Const STATUS_SUCCESS As Byte = &H0
    Public Const STATUS_PARTIAL_TRANSFER As Byte = &H6
    
    ' CIP Data Types
    Public Const TYPE_BOOL As UInt16 = &HC1
    Public Const TYPE_SINT As UInt16 = &HC2
    Public Const TYPE_INT As UInt16 = &HC3
    Public Const TYPE_DINT As UInt16 = &HC4
    Public Const TYPE_LINT As UInt16 = &HC5
    Public Const TYPE_USINT As UInt16 = &HC6
    Public Const TYPE_UINT As UInt16 = &HC7
    Public Const TYPE_UDINT As UInt16 = &HC8
    Public Const TYPE_ULINT As UInt16 = &HC9
    Public Const TYPE_REAL As UInt16 = &HCA
    Public Const TYPE_LREAL As UInt16 = &HCB
    Public Const TYPE_DWORD As UInt16 = &HD3
    Public Const TYPE_STRING As UInt16 = &HDA
    Public Const TYPE_STRUCT As UInt16 = &H8000
    
    ' Network Constants
    Public Const DEFAULT_PORT As Integer = 44818
    Public Const DEFAULT_RECEIVE_TIMEOUT As Integer = 10000
    Public Const DEFAULT_SEND_TIMEOUT As Integer = 5000

    ''' <summary>
    ''' Logix type name of a symbol or member type code: "DINT", or "UDT_<templateId>" for a structure.
    ''' </summary>
    Friend Function GetDataTypeName(typeCode As UInt16) As String
        ' If this is a UDT structure, return UDT_<templateId>
        ' Otherwise decode atomic type from the type code
        If (typeCode And TYPE_STRUCT) <> 0 Then
            ' UDT - return UDT_<templateId> (e.g., "UDT_1234")
            Return $"UDT_{typeCode And &HFFF}"
        Else
            ' Atomic type - map SymbolType to Logix type name
            Select Case typeCode And &HFF
                Case TYPE_BOOL
                    Return "BOOL"
                Case TYPE_SINT
                    Return "SINT"
                Case TYPE_INT
                    Return "INT"
                Case TYPE_DINT
                    Return "DINT"
                Case TYPE_LINT
                    Return "LINT"
                Case TYPE_USINT
                    Return "USINT"
                Case TYPE_UINT
                    Return "UINT"
                Case TYPE_UDINT
                    Return "UDINT"
                Case TYPE_ULINT
                    Return "ULINT"
                Case TYPE_REAL
                    Return "REAL"
                Case TYPE_LREAL
                    Return "LREAL"
                Case TYPE_DWORD
                    Return "DWORD"
                Case TYPE_STRING
                    Return "STRING"
                ' Codes that are not listed, including those of non-structure types, become
                ' "Unknown", which the name and type filters then see as that text.
                Case Else
                    Return "Unknown"
            End Select
        End If
    End Function
End Module
