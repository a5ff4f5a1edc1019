' Wraps one native camera handle from VisionKitApi.dll as an object. Each public VkCp method
' passes m_camera to a matching private Declare function and returns its integer status unchanged,
' converting only where managed and native types differ: integer flags to Boolean, byte buffers to
' strings, and raw image and node handles to Image and Node objects. Callbacks go through
' StaticCallbacks, which holds the delegates handed to native code and forwards events to the
' caller's delegates, so connect, disconnect and the first grab start register or unregister
' there. Starting a grab allocates one unmanaged context block per channel. The block is kept in
' m_grabContexts until a successful stop or the next successful start on that channel frees it.
Imports System.Runtime.InteropServices

Public Class Camera
    Private Declare Function VkIsConnected Lib "VisionKitApi.dll" (camera As IntPtr) As Integer

    Private Declare Function VkConnectCamera Lib "VisionKitApi.dll" (camera As IntPtr, callback As DisConnCallBack, context As IntPtr) As Integer

    Private Declare Function VkDisconnectCamera Lib "VisionKitApi.dll" (camera As IntPtr) As Integer

    Private Declare Function VkSetGrabMode Lib "VisionKitApi.dll" (camera As IntPtr, mode As GRABMODE) As Integer

    Private Declare Function VkSetQueueLength Lib "VisionKitApi.dll" (camera As IntPtr, channel As UInteger, length As UInteger) As Integer

    Private Declare Function VkClearQueue Lib "VisionKitApi.dll" (camera As IntPtr, channel As UInteger) As Integer

    Private Declare Function VkGetOneFrame Lib "VisionKitApi.dll" (camera As IntPtr, channel As UInteger, timeout As Integer, ByRef image As UInteger) As Integer

    Private Declare Function VkSnapImage Lib "VisionKitApi.dll" (camera As IntPtr, timeout As Integer, channel As UInteger) As UInteger

    Private Declare Function VkUnfullyFrameIsUse Lib "VisionKitApi.dll" (camera As IntPtr, isUse As UInteger) As Integer

    Private Declare Function VkSupportVariableFrame Lib "VisionKitApi.dll" (camera As IntPtr, isSupport As UInteger) As Integer

    Private Declare Function VkMemoryPoolInit Lib "VisionKitApi.dll" (camera As IntPtr, count As UInteger, poolType As POOLTYPE) As Integer

    Private Declare Function VkRegisterCallBack Lib "VisionKitApi.dll" (camera As IntPtr, channel As UInteger, callback As ImgHandleCallBack) As Integer

    Private Declare Function VkIsGrabbing Lib "VisionKitApi.dll" (camera As IntPtr) As Integer

    Private Declare Function VkStartGrab Lib "VisionKitApi.dll" (camera As IntPtr, timeout As Integer, channel As UInteger, context As IntPtr) As Integer

    Private Declare Function VkStopGrab Lib "VisionKitApi.dll" (camera As IntPtr, channel As UInteger) As Integer

    Private Declare Function VkStartMsgMonitor Lib "VisionKitApi.dll" (camera As IntPtr, callback As EventCallBack, context As IntPtr) As Integer

    Private Declare Function VkStopMsgMonitor Lib "VisionKitApi.dll" (camera As IntPtr) As Integer

    Private Declare Function VkGetCameraStatistics Lib "VisionKitApi.dll" (camera As IntPtr, ByRef statis As STATISTICS) As Integer

    Private Declare Function VkConfigSave Lib "VisionKitApi.dll" (camera As IntPtr, ByVal filename As String) As Integer

    Private Declare Function VkConfigLoad Lib "VisionKitApi.dll" (camera As IntPtr, ByVal filename As String) As Integer

    Private Declare Function VkReadAddressValue Lib "VisionKitApi.dll" (camera As IntPtr, pBuffer As IntPtr, addr As Long, length As Long) As Integer

    Private Declare Function VkWriteAddressValue Lib "VisionKitApi.dll" (camera As IntPtr, pBuffer As IntPtr, addr As Long, length As Long) As Integer

    Private Declare Function VkGetFeatureType Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef featureType As FeatureType) As Integer

    Private Declare Function VkGetFeatureAccessMode Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef accessMode As EnumFeatureAccessMode) As Integer

    Private Declare Function VkGetFeatureIntRange Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef min As ULong, ByRef max As ULong) As Integer

    Private Declare Function VkGetFeatureIntStep Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef steps As ULong) As Integer

    Private Declare Function VkGetFeatureInt Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef featureValue As ULong) As Integer

    Private Declare Function VkSetFeatureInt Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, featureValue As ULong) As Integer

    Private Declare Function VkGetFeatureBoolean Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef featureValue As UInteger) As Integer

    Private Declare Function VkSetFeatureBoolean Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, featureValue As UInteger) As Integer

    Private Declare Function VkGetFeatureDoubleRange Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef min As Double, ByRef max As Double) As Integer

    Private Declare Function VkGetFeatureDoubleStep Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef steps As Double) As Integer

    Private Declare Function VkGetFeatureDouble Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef featureValue As Double) As Integer

    Private Declare Function VkSetFeatureDouble Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, featureValue As Double) As Integer

    Private Declare Function VkGetFeatureMaxLengthString Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByRef length As ULong) As Integer

    Private Declare Function VkGetFeatureString Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, featureValue As Byte()) As Integer

    Private Declare Function VkSetFeatureString Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByVal featureValue As String) As Integer

    Private Declare Function VkGetFeatureEnum Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, featureValue As Byte()) As Integer

    Private Declare Function VkSetFeatureEnum Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, ByVal featureValue As String) As Integer

    Private Declare Function VkGetFeatureEnumArray Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String, enumarray As IntPtr, ByRef enumCount As Integer) As Integer

    Private Declare Function VkExecuteFeatureCommand Lib "VisionKitApi.dll" (camera As IntPtr, ByVal featureName As String) As Integer

    Private Declare Function VkGetRootNode Lib "VisionKitApi.dll" (camera As IntPtr) As IntPtr

    ''' <summary>
    ''' Native camera handle given at construction; this class never creates or closes it, and every
    ''' native call takes it as its first argument.
    ''' </summary>
    Private m_camera As IntPtr

    ''' <summary>
    ''' Whether the shared image callback has been registered natively for this instance; connect
    ''' and disconnect clear it so the next VkCpStartGrab registers again.
    ''' </summary>
    Private m_isCallbackRegistered As Boolean = False

    ''' <summary>
    ''' The message callback passed to VkCpStartMsgMonitoring, kept so it is not collected while
    ''' native code may call it.
    ''' </summary>
    Private m_eventCallback As EventCallBack

    ''' <summary>
    ''' The context block of each channel's grab, freed once that grab has stopped.
    ''' </summary>
    Private m_grabContexts As New Dictionary(Of UInteger, IntPtr)

    ''' <summary>
    ''' Only stores the handle; no native call is made, so the camera need not be connected yet.
    ''' </summary>
    Sub New(camera As IntPtr)
        m_camera = camera
        m_isCallbackRegistered = False
    End Sub

    ''' <summary>
    ''' The native call returns zero for a connected camera; any nonzero value maps to False.
    ''' </summary>
    Public Function VkCpIsConnected() As Boolean
        If VkIsConnected(m_camera) <> 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Drops any image callback StaticCallbacks holds for this handle and resets the flag, so after
    ''' a reconnect the first VkCpStartGrab registers the image callback again.
    ''' </summary>
    Public Function VkCpConnect(callback As DisConnCallBack, context As IntPtr) As Integer
        StaticCallbacks.UnregisterCallback(m_camera)
        m_isCallbackRegistered = False
        ' The native side receives the shared disconnect delegate from StaticCallbacks. That
        ' delegate stays reachable while native code holds it, and hands the event on to callback.
        StaticCallbacks.RegisterDisconnectCallback(context, callback)
        Return VkConnectCamera(m_camera, StaticCallbacks.GetDisconnectCallback(), context)
    End Function

    ''' <summary>
    ''' Unregisters and resets the flag before the native disconnect, whatever status that
    ''' disconnect returns.
    ''' </summary>
    Public Function VkCpDisConnect() As Integer
        StaticCallbacks.UnregisterCallback(m_camera)
        m_isCallbackRegistered = False
        Return VkDisconnectCamera(m_camera)
    End Function

    Public Function VkCpSetGrabMode(mode As GRABMODE) As Integer
        Return VkSetGrabMode(m_camera, mode)
    End Function

    Public Function VkCpSetQueueLength(channel As UInteger, length As UInteger) As Integer
        Return VkSetQueueLength(m_camera, channel, length)
    End Function

    ''' <summary>
    ''' Declared without a return type, so the native status comes back boxed as Object rather than
    ''' Integer.
    ''' </summary>
    Public Function VkCpClearQueue(channel As UInteger)

        Return VkClearQueue(m_camera, channel)
    End Function

    ''' <summary>
    ''' The frame handle is written through ByRef; image is Nothing whenever the handle stays 0,
    ''' independent of ret, so callers should check both.
    ''' </summary>
    Public Function VkCpGetOneFrame(channel As UInteger, timeout As Integer, ByRef image As Image) As Integer
        Dim imageTemp As UInteger = 0
        Dim ret As Integer = VkGetOneFrame(m_camera, channel, timeout, imageTemp)
        If imageTemp = 0 Then
            image = Nothing
            Return ret
        End If

        image = New Image(imageTemp)

        Return ret
    End Function

    ''' <summary>
    ''' The native snap returns the image handle itself rather than a status; 0 means no image and
    ''' gives Nothing. Note the native argument order is timeout before channel.
    ''' </summary>
    Public Function VkCpSnapImage(channel As UInteger, timeout As Integer) As Image
        Dim imageTemp As UInteger = VkSnapImage(m_camera, timeout, channel)
        If imageTemp = 0 Then
            Return Nothing
        End If
        Return New Image(imageTemp)
    End Function

    ''' <summary>
    ''' Same mapping as VkCpIsConnected: a zero native result means grabbing, nonzero gives False.
    ''' </summary>
    Public Function VkCpIsGrabbing() As Boolean
        If VkIsGrabbing(m_camera) <> 0 Then
            Return False
        End If
        Return True
    End Function

    Public Function VkCpUnfullyFrameIsUse(isUse As UInteger) As Integer
        Return VkUnfullyFrameIsUse(m_camera, isUse)
    End Function

    Public Function VkCpSupportVariableFrame(isSupport As UInteger) As Integer
        Return VkSupportVariableFrame(m_camera, isSupport)
    End Function

    Public Function VkCpMemoryPoolInit(count As UInteger, poolType As POOLTYPE) As Integer
        Return VkMemoryPoolInit(m_camera, count, poolType)
    End Function

    ''' <summary>
    ''' Frames reach callback through StaticCallbacks, keyed by m_camera, while context travels
    ''' natively inside the unmanaged block built below.
    ''' </summary>
    Public Function VkCpStartGrab(channel As UInteger, timeout As Integer, callback As ImageCallBack, context As IntPtr) As Integer
        ' Runs on every start, so the latest callback replaces the one StaticCallbacks held for
        ' this handle; the native registration happens only once per connect, using the channel of
        ' that first start.
        StaticCallbacks.RegisterCallback(m_camera, callback)
        If m_isCallbackRegistered = False Then
            VkRegisterCallBack(m_camera, channel, StaticCallbacks.GetImageCallback())
            m_isCallbackRegistered = True
        End If

        ' Packs the handle, channel, caller context and delegate so the native side gets one
        ' pointer carrying everything the shared callback needs.
        Dim ctx As contextP = New contextP
        ctx.camera = m_camera
        ctx.channel = channel
        ctx.context = context
        ctx.callback = callback

        ' The block is allocated in unmanaged memory so its address stays fixed while native
        ' grabbing uses it; it is freed when the grab fails to start or is stopped.
        Dim pcontext As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(ctx))
        Marshal.StructureToPtr(ctx, pcontext, True)

        ' Status 0 keeps the block for the running grab; any other status frees it at once because
        ' no grab will use it.
        Dim ret As Integer = VkStartGrab(m_camera, timeout, channel, pcontext)
        Dim old As IntPtr
        If ret <> 0 Then
            Marshal.FreeHGlobal(pcontext)
        Else
            ' A grab that ended without VkCpStopGrab (a lost connection) left its block here.
            If m_grabContexts.TryGetValue(channel, old) Then Marshal.FreeHGlobal(old)
            m_grabContexts(channel) = pcontext
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The channel's block is freed only when the native stop returns 0. After a failed stop it
    ''' stays in m_grabContexts and is freed by the next successful start or stop on that channel.
    ''' </summary>
    Public Function VkCpStopGrab(channel As UInteger) As Integer
        Dim ret As Integer = VkStopGrab(m_camera, channel)
        Dim pcontext As IntPtr
        If ret = 0 AndAlso m_grabContexts.TryGetValue(channel, pcontext) Then
            Marshal.FreeHGlobal(pcontext)
            m_grabContexts.Remove(channel)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The caller's delegate goes to native code directly, not through StaticCallbacks. The field
    ''' reference keeps it alive, and a second call replaces it, leaving only the newest one held.
    ''' </summary>
    Public Function VkCpStartMsgMonitoring(callback As EventCallBack, context As IntPtr) As Integer
        m_eventCallback = callback
        Return VkStartMsgMonitor(m_camera, callback, context)
    End Function

    Public Function VkCpStopMsgMonitoring() As Integer
        Return VkStopMsgMonitor(m_camera)
    End Function

    Public Function VkCpGetStatistics(ByRef statis As STATISTICS) As Integer
        Return VkGetCameraStatistics(m_camera, statis)
    End Function

    Public Function VkCpCameraConfigSave(filename As String) As Integer
        Return VkConfigSave(m_camera, filename)
    End Function

    Public Function VkCpCameraConfigLoad(filename As String) As Integer
        Return VkConfigLoad(m_camera, filename)
    End Function

    ''' <summary>
    ''' The caller owns pBuffer, which must hold at least length bytes; the write counterpart below
    ''' reads the same number of bytes from it.
    ''' </summary>
    Public Function VkCpReadCameraAddrValue(pBuffer As IntPtr, addr As Long, length As Long) As Integer
        Return VkReadAddressValue(m_camera, pBuffer, addr, length)
    End Function

    Public Function VkCpWriteCameraAddrValue(pBuffer As IntPtr, addr As Long, length As Long) As Integer
        Return VkWriteAddressValue(m_camera, pBuffer, addr, length)
    End Function

    Public Function VkCpGetFeatureType(featureName As String, ByRef featureType As FeatureType) As Integer
        Return VkGetFeatureType(m_camera, featureName, featureType)
    End Function

    Public Function VkCpGetFeatureAccessMode(featureName As String, ByRef accessMode As EnumFeatureAccessMode) As Integer
        Return VkGetFeatureAccessMode(m_camera, featureName, accessMode)
    End Function

    Public Function VkCpGetFeatureIntRange(featureName As String, ByRef min As ULong, ByRef max As ULong) As Integer
        Return VkGetFeatureIntRange(m_camera, featureName, min, max)
    End Function

    Public Function VkCpGetFeatureIntStep(featureName As String, ByRef steps As ULong) As Integer
        Return VkGetFeatureIntStep(m_camera, featureName, steps)
    End Function

    Public Function VkCpGetFeatureInt(featureName As String, ByRef featureValue As ULong) As Integer
        Return VkGetFeatureInt(m_camera, featureName, featureValue)
    End Function

    Public Function VkCpSetFeatureInt(featureName As String, featureValue As ULong) As Integer
        Return VkSetFeatureInt(m_camera, featureName, featureValue)
    End Function

    ''' <summary>
    ''' A nonzero native value gives True. valueTemp starts at 0, so a failing call that leaves it
    ''' unwritten yields False.
    ''' </summary>
    Public Function VkCpGetFeatureBoolean(featureName As String, ByRef featureValue As Boolean) As Integer
        Dim valueTemp As UInteger = 0
        Dim ret As Integer = VkGetFeatureBoolean(m_camera, featureName, valueTemp)
        If valueTemp = 0 Then
            featureValue = False
            Return ret
        Else
            featureValue = True
        End If
        Return ret
    End Function

    Public Function VkCpSetFeatureBoolean(featureName As String, featureValue As Boolean) As Integer
        ' False converts to 0 and True to a nonzero value, matching the getter's zero-or-nonzero
        ' rule.
        Dim valueTemp As UInteger = CUInt(featureValue)
        Return VkSetFeatureBoolean(m_camera, featureName, valueTemp)
    End Function

    Public Function VkCpGetFeatureDoubleRange(featureName As String, ByRef min As Double, ByRef max As Double) As Integer
        Return VkGetFeatureDoubleRange(m_camera, featureName, min, max)
    End Function

    Public Function VkCpGetFeatureDoubleStep(featureName As String, ByRef steps As Double) As Integer
        Return VkGetFeatureDoubleStep(m_camera, featureName, steps)
    End Function

    Public Function VkCpGetFeatureDouble(featureName As String, ByRef featureValue As Double) As Integer
        Return VkGetFeatureDouble(m_camera, featureName, featureValue)
    End Function

    Public Function VkCpSetFeatureDouble(featureName As String, featureValue As Double) As Integer
        Return VkSetFeatureDouble(m_camera, featureName, featureValue)
    End Function

    Public Function VkCpGetFeatureStringMaxLength(featureName As String, ByRef length As ULong) As Integer
        Return VkGetFeatureMaxLengthString(m_camera, featureName, length)
    End Function

    Public Function VkCpGetFeatureString(featureName As String, ByRef featureValue As String) As Integer
        ' New Byte(256) allocates 257 bytes because VB takes the upper bound. The buffer is
        ' decoded with the default code page and trailing NULs are trimmed, so "Mono8" followed by
        ' 252 zero bytes becomes "Mono8".
        Dim strvalue As Byte() = New Byte(256) {}
        Dim ret As Integer = VkGetFeatureString(m_camera, featureName, strvalue)
        featureValue = System.Text.Encoding.Default.GetString(strvalue).TrimEnd(vbNullChar.ToCharArray())
        Return ret
    End Function

    Public Function VkCpSetFeatureString(featureName As String, featureValue As String) As Integer
        Return VkSetFeatureString(m_camera, featureName, featureValue)
    End Function

    ''' <summary>
    ''' Same fixed 257-byte buffer and decoding as VkCpGetFeatureString, applied to the current
    ''' entry name of an enumeration feature.
    ''' </summary>
    Public Function VkCpGetFeatureEnum(featureName As String, ByRef featureValue As String) As Integer
        Dim strvalue As Byte() = New Byte(256) {}
        Dim ret As Integer = VkGetFeatureEnum(m_camera, featureName, strvalue)
        featureValue = System.Text.Encoding.Default.GetString(strvalue).TrimEnd(vbNullChar.ToCharArray())
        Return ret
    End Function

    Public Function VkCpSetFeatureEnum(featureName As String, featureValue As String) As Integer
        Return VkSetFeatureEnum(m_camera, featureName, featureValue)
    End Function

    ''' <summary>
    ''' Calls natively twice: first with a null buffer to learn the entry count, then with a buffer
    ''' of that many structures. enumArr must be allocated by the caller with at least that many
    ''' slots, and the first call's status is discarded.
    ''' </summary>
    Public Function VkCpGetFeatureEnumArray(featureName As String, enumArr As String(), ByRef enumCount As Integer) As Integer
        Dim enumCountTemp As Integer = 0
        Dim ret As Integer = VkGetFeatureEnumArray(m_camera, featureName, IntPtr.Zero, enumCountTemp)
        ' New ENUMARRAY(n) holds n + 1 elements; only indices 0 to n - 1 are filled.
        Dim arrEnum As ENUMARRAY() = New ENUMARRAY(enumCountTemp) {}
        ' Example: with 3 entries and a structure size of S bytes, 3 * S bytes are allocated.
        Dim pIntPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(ENUMARRAY)) * enumCountTemp)

        ret = VkGetFeatureEnumArray(m_camera, featureName, pIntPtr, enumCountTemp)
        For i As Integer = 0 To enumCountTemp - 1 Step 1
            ' Entry i sits at base + i * S, so with S = 64 the third entry (i = 2) starts 128
            ' bytes past pIntPtr.
            Dim piInfo = New IntPtr(pIntPtr.ToInt64() + i * Marshal.SizeOf(GetType(ENUMARRAY)))
            arrEnum(i) = CType(Marshal.PtrToStructure(piInfo, GetType(ENUMARRAY)), ENUMARRAY)
            ' Each entry's fixed byte field is decoded in full and trailing NULs are trimmed, as
            ' in the single-value getters.
            enumArr(i) = System.Text.Encoding.Default.GetString(arrEnum(i).entry, 0, arrEnum(i).entry.Length).TrimEnd(vbNullChar.ToCharArray())
        Next
        Marshal.FreeHGlobal(pIntPtr)
        ' The count is reported even when the second call failed, so callers should check ret
        ' before trusting enumArr.
        enumCount = enumCountTemp
        Return ret
    End Function

    Public Function VkCpExecuteFeatureCommand(featureName As String) As Integer
        Return VkExecuteFeatureCommand(m_camera, featureName)
    End Function

    ''' <summary>
    ''' Gives the root of the feature node tree, or Nothing when the native side returns a zero
    ''' pointer.
    ''' </summary>
    Public Function VkCpGetRootNode() As Node
        Dim nodeTemp As IntPtr = VkGetRootNode(m_camera)
        If IntPtr.Zero = nodeTemp Then
            Return Nothing
        End If
        Return New Node(nodeTemp)
    End Function

End Class
