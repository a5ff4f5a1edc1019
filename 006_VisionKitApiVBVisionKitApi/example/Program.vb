Imports System.Runtime.InteropServices
Imports VisionKitApiVB.VisionKitApi

''' <summary>
''' Uses the VB library as a host program would: finds a camera, connects, reads and writes
''' features, grabs a few frames through a callback, saves and loads a config, disconnects.
''' </summary>
Module Program
    ' The VB library has no enumeration, so the host declares the entry points it needs for it.
    Private Declare Function VkEnumCameraByType Lib "VisionKitApi.dll" (deviceType As Integer) As Integer
    ''' <summary>
    ''' The host passes its own byte buffer and that buffer's length, and the camera name is written
    ''' into the buffer.
    ''' </summary>
    Private Declare Function VkGetCameraNameByIndex Lib "VisionKitApi.dll" (index As Integer, name As Byte(), length As Integer) As Integer
    Private Declare Function VkGetCameraByName Lib "VisionKitApi.dll" (ByVal name As String) As IntPtr

    ''' <summary>
    ''' Both delegates live in module-level ReadOnly fields, so they stay reachable for as long as
    ''' native code may call them.
    ''' </summary>
    Private ReadOnly m_onDisconnect As DisConnCallBack = AddressOf OnDisconnect
    Private ReadOnly m_onImage As ImageCallBack = AddressOf OnImage
    ''' <summary>
    ''' The image callback thread increments this counter through Interlocked, and Main's polling
    ''' loop reads it.
    ''' </summary>
    Private m_frames As Integer = 0

    Private Sub OnDisconnect(eventId As UInteger, context As IntPtr)
        Console.WriteLine("connection lost, event {0}", eventId)
    End Sub

    ''' <summary>
    ''' The image is released before the frame is counted, so Main stops polling only after the
    ''' third frame has been handed back.
    ''' </summary>
    Private Sub OnImage(image As Image, context As IntPtr)
        Dim info As New IMAGEINFO
        image.VkCpGetImageInfo(info)
        Console.WriteLine("frame {0}: {1} x {2}, format 0x{3:X}, {4} bytes", info.blockId, info.width, info.height, info.format, image.VkCpGetBuffNeed())
        image.VkCpImageRelease()
        Threading.Interlocked.Increment(m_frames)
    End Sub

    Sub Main()
        ' The return value is the number of GigE cameras found, and a result of zero ends the
        ' program before any lookup.
        Dim count As Integer = VkEnumCameraByType(DeviceType.DeviceTypeGigE)
        If count = 0 Then
            Console.WriteLine("no camera found")
            Return
        End If
        Dim nameBuffer(127) As Byte
        VkGetCameraNameByIndex(0, nameBuffer, nameBuffer.Length)
        ' Decoding the whole 128-byte buffer leaves NUL characters after the name, so a
        ' 13-character name would carry 115 trailing zeros; TrimEnd removes them before the lookup
        ' by name.
        Dim name As String = Text.Encoding.ASCII.GetString(nameBuffer).TrimEnd(Chr(0))
        Console.WriteLine("{0} camera(s), using {1}", count, name)

        Dim cam As New Camera(VkGetCameraByName(name))
        ' The disconnect delegate is registered with a zero context, and the printed value is the
        ' native status code.
        Console.WriteLine("connect: {0}", cam.VkCpConnect(m_onDisconnect, IntPtr.Zero))

        Dim exposure As ULong = 0
        cam.VkCpSetFeatureInt("ExposureTime", 8000)
        ' Reading into exposure, passed by reference, shows the value the camera holds after the
        ' write of 8000.
        cam.VkCpGetFeatureInt("ExposureTime", exposure)
        Dim pixelFormat As String = ""
        cam.VkCpGetFeatureEnum("PixelFormat", pixelFormat)
        Console.WriteLine("ExposureTime = {0}, PixelFormat = {1}", exposure, pixelFormat)

        Dim children As New ArrayList
        Dim childCount As UInteger = 0
        ' The root node's children fill the ArrayList with Node objects, and childCount receives
        ' how many there are.
        cam.VkCpGetRootNode().VkCpGetNodeChildren(children, childCount)
        For Each node As Node In children
            Dim nodeName As String = ""
            node.VkCpGetNodeName(nodeName)
            If nodeName = "Gain" Then
                node.VkCpSetNodeIntValue(20)
                Dim gain As Long = 0
                node.VkCpGetNodeIntValue(gain)
                Console.WriteLine("node Gain = {0}", gain)
            End If
        Next
        Console.WriteLine("{0} feature nodes", childCount)

        ' Callback mode is chosen before StartGrab so that frames go to m_onImage rather than
        ' waiting to be pulled.
        cam.VkCpSetGrabMode(GRABMODE.GRAB_MODE_CALLBACK)
        cam.VkCpStartGrab(0, 1000, m_onImage, IntPtr.Zero)
        ' Main polls every 50 ms until the callback has counted three frames.
        While m_frames < 3
            Threading.Thread.Sleep(50)
        End While
        cam.VkCpStopGrab(0)

        Dim stats As New STATISTICS
        cam.VkCpGetStatistics(stats)
        Console.WriteLine("statistics: {0} frames, {1} lost", stats.imagesCount, stats.imagesLostCount)

        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "vb-example.cfg")
        ' VB evaluates arguments left to right, so the save runs first and the load then reads the
        ' file just written.
        Console.WriteLine("config save: {0}, load: {1}", cam.VkCpCameraConfigSave(file), cam.VkCpCameraConfigLoad(file))
        Console.WriteLine("disconnect: {0}", cam.VkCpDisConnect())
    End Sub
End Module
