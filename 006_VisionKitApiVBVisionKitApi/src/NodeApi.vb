' Node wraps a native node handle from VisionKitApi.dll, and each public VkCp method passes that
' handle to a matching Declare'd export and returns its integer error code. Strings come back
' through fixed 257-byte buffers, which are decoded with the system default ANSI code page and
' stripped of trailing nulls. Lists of children and enum entries take two native calls: the first
' passes a null buffer to learn the count, and the second fills an unmanaged buffer of fixed-size
' structs, which is read back element by element and then freed.
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Mirrors one pointer-sized element of the native child list; its Marshal.SizeOf (8 bytes in a
''' 64-bit process) is the stride used to walk that buffer.
''' </summary>
Public Structure NODEARRAY
    Public node_ As IntPtr
End Structure
''' <summary>
''' Mirrors one fixed 256-byte entry-name slot; SizeConst makes Marshal.SizeOf return 256, so enum
''' entries are read 256 bytes apart.
''' </summary>
Public Structure ENUMARRAY
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)> _
    Public entry() As Byte
End Structure
Public Class Node
    ''' <summary>
    ''' Native handle passed as the first argument to every export; it is not checked here, so a
    ''' zero handle reaches the native side unchanged.
    ''' </summary>
    Dim m_node As IntPtr

    Public Sub New(ByVal node As IntPtr)
        m_node = node
    End Sub

#Region " Node API "
    Private Declare Function VkGetNodeChildren Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByVal nodeList As IntPtr, ByRef nodeListSize As UInteger) As Integer
    ''' <summary>
    ''' Appends new Node wrappers to nodeList without clearing it, so nodeList must already exist;
    ''' nodeListSize receives the child count, and nothing is added when the first call fails or
    ''' reports zero children.
    ''' </summary>
    Public Function VkCpGetNodeChildren(ByRef nodeList As ArrayList, ByRef nodeListSize As UInteger) As Integer
        Dim errCode As Integer
        errCode = VkGetNodeChildren(m_node, Nothing, nodeListSize)
        If errCode = 0 And nodeListSize > 0 Then
            Dim NArray(nodeListSize) As NODEARRAY
            Dim lenOfOneNode As Integer = Marshal.SizeOf(GetType(NODEARRAY))
            Dim sizeOfArray As Integer = CInt(nodeListSize)
            Dim unManageNodeArray As IntPtr
            ' Buffer size is count times stride, e.g. 3 children in a 64-bit process give 3 × 8 =
            ' 24 bytes.
            unManageNodeArray = Marshal.AllocHGlobal(lenOfOneNode * sizeOfArray)
            errCode = VkGetNodeChildren(m_node, unManageNodeArray, nodeListSize)
            For index As Int64 = 0 To nodeListSize - 1
                ' Element address is base plus index times stride, so index 2 in a 64-bit process
                ' is read at base + 16.
                Dim ArrayMember As New IntPtr(unManageNodeArray.ToInt64 + (index * lenOfOneNode))
                NArray(index) = Runtime.InteropServices.Marshal.PtrToStructure(ArrayMember, GetType(NODEARRAY))
                nodeList.Add(New Node(NArray(index).node_))
            Next
            ' Freed only after every handle has been copied into a managed Node; the child handles
            ' themselves remain owned by the native library.
            Marshal.FreeHGlobal(unManageNodeArray)
        End If
        Return errCode
    End Function

    Private Declare Function VkGetNodeDisplayName Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByVal displayName() As Byte) As Integer
    Public Function VkCpGetNodeDisplayName(ByRef displayName As String) As Integer
        Dim errCode As Integer
        ' Dim temp(256) gives 257 bytes because VB bounds are inclusive; e.g. "Width" followed by
        ' 252 zero bytes decodes and trims to "Width". The buffer is decoded whatever errCode is,
        ' so callers should check the return value first.
        Dim temp(256) As Byte
        errCode = VkGetNodeDisplayName(m_node, temp)

        displayName = System.Text.Encoding.Default.GetString(temp)
        displayName = displayName.TrimEnd(Chr(0))
        Return errCode
    End Function

    Private Declare Function VkGetNodeName Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByVal name() As Byte) As Integer
    ''' <summary>
    ''' Same fixed-buffer pattern as VkCpGetNodeDisplayName, but reads the node's name.
    ''' </summary>
    Public Function VkCpGetNodeName(ByRef name As String) As Integer
        Dim errCode As Integer
        Dim temp(256) As Byte
        errCode = VkGetNodeName(m_node, temp)

        name = System.Text.Encoding.Default.GetString(temp)
        name = name.TrimEnd(Chr(0))
        Return errCode
    End Function

    Private Declare Function VkIsFeatureNode Lib "VisionKitApi.dll" (ByVal node As IntPtr) As Integer
    ''' <summary>
    ''' Only a native result of OK (0) yields True; any other code yields False, and that code is
    ''' not passed on to the caller.
    ''' </summary>
    Public Function VkCpIsFeatureNode() As Boolean
        Dim errCode As Integer
        errCode = VkIsFeatureNode(m_node)
        If (errCode = ERRORCODE.OK) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Declare Function VkGetNodeType Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByRef [type] As FeatureType) As Integer
    Public Function VkCpGetNodeType(ByRef [type] As FeatureType) As Integer
        Return VkGetNodeType(m_node, [type])
    End Function

    Private Declare Function VkGetNodeAccessMode Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByRef accessMode As EnumFeatureAccessMode) As Integer
    Public Function VkCpGetNodeAccessMode(ByRef accessMode As EnumFeatureAccessMode) As Integer
        Return VkGetNodeAccessMode(m_node, accessMode)
    End Function

    Private Declare Function VkGetNodeVisibility Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByRef visibility As EnumFeatureVisibility) As Integer
    Public Function VkCpGetNodeVisibility(ByRef visibility As EnumFeatureVisibility) As Integer
        Return VkGetNodeVisibility(m_node, visibility)
    End Function

    '        * INT feature
    Private Declare Function VkGetNodeRangeInt Lib "VisionKitApi.dll" (node As IntPtr, ByRef min As Int64, ByRef max As Int64) As Integer
    Public Function VkCpGetNodeIntRange(ByRef min As Int64, ByRef max As Int64) As Integer
        Return VkGetNodeRangeInt(m_node, min, max)
    End Function

    Private Declare Function VkGetNodeValueInt Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByRef featureValue As Int64) As Integer
    Public Function VkCpGetNodeIntValue(ByRef featureValue As Int64) As Integer
        Return VkGetNodeValueInt(m_node, featureValue)
    End Function

    Private Declare Function VkSetNodeValueInt Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByVal featureValue As Int64) As Integer
    Public Function VkCpSetNodeIntValue(ByVal featureValue As Int64) As Integer
        Return VkSetNodeValueInt(m_node, featureValue)
    End Function

    '        * Boolean feature

    Private Declare Function VkGetNodeValueBoolean Lib "VisionKitApi.dll" (node As IntPtr, ByRef featureValue As UInteger) As Integer
    ''' <summary>
    ''' The native call reports the flag as a UInteger, and any nonzero value maps to True. fValue
    ''' starts at 0, so False results if the native side writes nothing.
    ''' </summary>
    Public Function VkCpGetNodeBooleanValue(ByRef featureValue As Boolean) As Integer
        Dim fValue As UInteger
        fValue = 0
        Dim errCode As Integer
        errCode = (VkGetNodeValueBoolean(m_node, fValue))
        If fValue <> 0 Then
            featureValue = True
            Return errCode
        End If
        featureValue = False
        Return errCode
    End Function

    Private Declare Function VkSetNodeValueBoolean Lib "VisionKitApi.dll" (node As IntPtr, featureValue As UInteger) As Integer
    Public Function VkCpSetNodeBooleanValue(ByVal featureValue As Boolean) As Integer
        Dim fValue As UInteger
        ' In VB, converting True to UInteger gives 4294967295 and False gives 0; the getter above
        ' treats any nonzero value as True, so the value round-trips.
        fValue = featureValue
        Return VkSetNodeValueBoolean(m_node, fValue)
    End Function

    '        * Double feature

    Private Declare Function VkGetNodeRangeDouble Lib "VisionKitApi.dll" (node As IntPtr, ByRef min As Double, ByRef max As Double) As Integer
    ''' <summary>
    ''' Both bounds are written by the native call; they are meaningful only when it returns OK.
    ''' </summary>
    Public Function VkCpGetNodeDoubelRange(ByRef min As Double, ByRef max As Double) As Integer
        Return VkGetNodeRangeDouble(m_node, min, max)
    End Function

    Private Declare Function VkGetNodeValueDouble Lib "VisionKitApi.dll" (node As IntPtr, ByRef featureValue As Double) As Integer
    Public Function VkCpGetNodeDoubleValue(ByRef featureValue As Double) As Integer
        Return VkGetNodeValueDouble(m_node, featureValue)
    End Function

    Private Declare Function VkSetNodeValueDouble Lib "VisionKitApi.dll" (node As IntPtr, featureValue As Double) As Integer
    Public Function VkCpSetNodeDoubleValue(ByVal featureValue As Double) As Integer
        Return VkSetNodeValueDouble(m_node, featureValue)
    End Function

    '        * String feature

    Private Declare Function VkGetNodeMaxLengthString Lib "VisionKitApi.dll" (node As IntPtr, ByRef maxLength As Int64) As Integer
    ''' <summary>
    ''' The string getter below does not consult this length and always reads into its own 257-byte
    ''' buffer.
    ''' </summary>
    Public Function VkCpGetNodeStringMaxLength(ByRef maxLength As Int64) As Integer
        Return VkGetNodeMaxLengthString(m_node, maxLength)
    End Function

    Private Declare Function VkGetNodeValueString Lib "VisionKitApi.dll" (node As IntPtr, featureValue() As Byte) As Integer
    ''' <summary>
    ''' Same 257-byte decode-and-trim pattern as the name getters.
    ''' </summary>
    Public Function VkCpGetNodeStringValue(ByRef featureValue As String) As Integer
        Dim errCode As Integer
        Dim temp(256) As Byte
        errCode = VkGetNodeValueString(m_node, temp)
        featureValue = System.Text.Encoding.Default.GetString(temp)
        featureValue = featureValue.TrimEnd(Chr(0))
        Return errCode
    End Function

    Private Declare Function VkSetNodeValueString Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByVal featureValue As String) As Integer
    ''' <summary>
    ''' A Declare without a charset modifier marshals String as null-terminated ANSI, matching the
    ''' default-encoding decoding used by the getters.
    ''' </summary>
    Public Function VkCpSetNodeStringValue(ByVal featureValue As String) As Integer
        Return VkSetNodeValueString(m_node, featureValue)
    End Function

    '        * Enum feature

    Private Declare Function VkGetNodeValueEnum Lib "VisionKitApi.dll" (node As IntPtr, featureValue() As Byte) As Integer
    ''' <summary>
    ''' Returns the symbolic name of the current entry, decoded with the same 257-byte buffer
    ''' pattern.
    ''' </summary>
    Public Function VkCpGetNodeEnumValue(ByRef featureValue As String) As Integer
        Dim errCode As Integer
        Dim temp(256) As Byte
        errCode = VkGetNodeValueEnum(m_node, temp)
        featureValue = System.Text.Encoding.Default.GetString(temp)
        featureValue = featureValue.TrimEnd(Chr(0))
        Return errCode
    End Function

    Private Declare Function VKSetNodeValueEnum Lib "VisionKitApi.dll" (node As IntPtr, ByVal featureValue As String) As Integer
    ''' <summary>
    ''' Sets the entry by name, which is marshaled as an ANSI string like the string setter.
    ''' </summary>
    Public Function VkCpSetNodeEnumValue(ByVal featureValue As String) As Integer
        Return VKSetNodeValueEnum(m_node, featureValue)
    End Function

    Private Declare Function VkGetNodeEnumEntrys Lib "VisionKitApi.dll" (ByVal node As IntPtr, ByVal enumarray As IntPtr, ByRef enumCount As Integer) As Integer
    ''' <summary>
    ''' Passing Nothing as the buffer makes the native call report only the entry count.
    ''' </summary>
    Public Function VkCpGetNodeEnumArraySize(ByRef enumCount As Integer) As Integer
        Return VkGetNodeEnumEntrys(m_node, Nothing, enumCount)
    End Function

    ''' <summary>
    ''' enumArr is passed ByVal, but it is an array reference, so the caller's array is filled in
    ''' place; it must have at least enumCount elements. E.g. 4 entries need a 4 × 256 = 1024-byte
    ''' unmanaged buffer.
    ''' </summary>
    Public Function VkCpGetNodeEnumArray(ByVal enumArr() As String, ByRef enumCount As Integer) As Integer
        Dim errCode As Integer
        errCode = VkGetNodeEnumEntrys(m_node, Nothing, enumCount)

        Dim enumEntries(enumCount) As ENUMARRAY
        Dim sizeOfArray As Integer = enumCount
        Dim unManagedEnumArray As IntPtr
        unManagedEnumArray = Runtime.InteropServices.Marshal.AllocHGlobal(Runtime.InteropServices.Marshal.SizeOf(GetType(ENUMARRAY)) * sizeOfArray)
        errCode = VkGetNodeEnumEntrys(m_node, unManagedEnumArray, enumCount)

        For index As Integer = 0 To enumCount - 1
            ' Entry i is read at base + i × 256; the full 256-byte slot is decoded, then trailing
            ' nulls are trimmed.
            Dim ArrayMember As New IntPtr(unManagedEnumArray.ToInt64() + (index * Runtime.InteropServices.Marshal.SizeOf(GetType(ENUMARRAY))))
            enumEntries(index) = Runtime.InteropServices.Marshal.PtrToStructure(ArrayMember, GetType(ENUMARRAY))
            enumArr(index) = System.Text.Encoding.Default.GetString(enumEntries(index).entry, 0, enumEntries(index).entry.Length)
            enumArr(index) = enumArr(index).TrimEnd(Chr(0))
        Next
        ' Freed after all entries have been copied into managed strings.
        Runtime.InteropServices.Marshal.FreeHGlobal(unManagedEnumArray)

        Return errCode
    End Function

    '        * Execute node command

    Private Declare Function VkExecuteNodeValueCommand Lib "VisionKitApi.dll" (node As IntPtr) As Integer
    ''' <summary>
    ''' Triggers a command-type node; only the native error code is returned.
    ''' </summary>
    Public Function VkCpExecuteNodeCommand() As Integer
        Return VkExecuteNodeValueCommand(m_node)
    End Function
#End Region
End Class
