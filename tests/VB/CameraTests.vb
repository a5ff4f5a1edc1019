Imports System.Runtime.InteropServices
Imports VisionKitApiVB.VisionKitApi
Imports Xunit

''' <summary>
''' The tests build cameras through Devices.Open and disconnect them at the end, and Devices.vb
''' disables test parallelization, so only one test touches the devices at a time.
''' </summary>
Public Class CameraTests
    ' A callback that records the context of each frame and releases it.
    Private Shared Function Recorder(contexts As List(Of Integer)) As ImageCallBack
        ' Frames arrive in a callback while the test thread waits, so the shared list is locked
        ' before each add.
        Return Sub(image, context)
                   SyncLock contexts
                       ' ToInt32 turns the context pointer back into the small tag given to
                       ' StartGrab, such as 1 or 2 below.
                       contexts.Add(context.ToInt32())
                   End SyncLock
                   ' Each frame is released after it is recorded, so none stays held once the
                   ' callback returns.
                   image.VkCpImageRelease()
               End Sub
    End Function

    <Fact>
    Public Sub ConnectAndDisconnectMapOnlyZeroToTrue()
        Dim cam As Camera = Open(connect:=False)
        Assert.False(cam.VkCpIsConnected())
        ' Connecting with no disconnect callback and a zero context returns 0, and from then on
        ' the camera reports that it is connected.
        Assert.Equal(0, cam.VkCpConnect(Nothing, IntPtr.Zero))
        Assert.True(cam.VkCpIsConnected())
        Assert.False(cam.VkCpIsGrabbing())
        Assert.Equal(0, cam.VkCpDisConnect())
        Assert.False(cam.VkCpIsConnected())
        ' A second disconnect on a camera that is already disconnected returns a non-zero status.
        Assert.NotEqual(0, cam.VkCpDisConnect())
    End Sub

    <Fact>
    Public Sub GrabRoutesFramesToTheCallbackOfTheirCamera()
        Dim first As Camera = Open("GigE camera 0")
        Dim second As Camera = Open("GigE camera 1")
        Dim firstFrames As New List(Of Integer), secondFrames As New List(Of Integer)
        Dim onFirst As ImageCallBack = Recorder(firstFrames)
        Dim onSecond As ImageCallBack = Recorder(secondFrames)
        ' Each camera gets its own callback and a distinct context, 1 and 2, so any frame routed
        ' to the wrong callback would show up as the wrong tag.
        Assert.Equal(0, first.VkCpStartGrab(0, 1000, onFirst, New IntPtr(1)))
        Assert.Equal(0, second.VkCpStartGrab(0, 1000, onSecond, New IntPtr(2)))
        Assert.True(first.VkCpIsGrabbing())
        ' WaitFor polls every 10 ms for up to its default of 5000 ms until both cameras have
        ' delivered at least two frames.
        Assert.True(WaitFor(Function() firstFrames.Count >= 2 AndAlso secondFrames.Count >= 2))
        first.VkCpStopGrab(0)
        second.VkCpStopGrab(0)
        ' Every frame recorded for the first camera must carry context 1, and every frame for the
        ' second must carry context 2.
        Assert.All(firstFrames, Sub(c) Assert.Equal(1, c))
        Assert.All(secondFrames, Sub(c) Assert.Equal(2, c))

        Dim stats As New STATISTICS
        Assert.Equal(0, first.VkCpGetStatistics(stats))
        ' After StopGrab, imagesCount matches the frames the callback saw, and nextBlockId is one
        ' past it: three frames means blocks 1 to 3, so the next is 4.
        Assert.Equal(CULng(firstFrames.Count), stats.imagesCount)
        Assert.Equal(stats.imagesCount + 1UL, stats.nextBlockId)
        first.VkCpDisConnect()
        second.VkCpDisConnect()
    End Sub

    <Fact>
    Public Sub SnapAndGetOneFrame()
        Dim cam As Camera = Open()
        Dim snap As Image = cam.VkCpSnapImage(0, 1000)
        Dim info As New IMAGEINFO
        Assert.Equal(0, snap.VkCpGetImageInfo(info))
        Assert.Equal(640UI, info.width)
        ' A 640 x 480 frame needs 307200 bytes, which is one byte per pixel.
        Assert.Equal(640 * 480, snap.VkCpGetBuffNeed())
        Assert.Equal(0UI, snap.VkCpUnpack2Image8())
        snap.VkCpImageRelease()

        ' In manual mode, with a queue of 4 and no callback, frames wait in the queue until
        ' GetOneFrame pulls them.
        cam.VkCpSetGrabMode(GRABMODE.GRAB_MODE_MANUAL)
        cam.VkCpSetQueueLength(0, 4)
        cam.VkCpStartGrab(0, 1000, Nothing, IntPtr.Zero)
        Dim frame As Image = Nothing
        Assert.Equal(0, cam.VkCpGetOneFrame(0, 2000, frame))
        Assert.NotNull(frame)
        frame.VkCpImageRelease()
        cam.VkCpStopGrab(0)
        cam.VkCpClearQueue(0)
        ' After stopping and clearing the queue, a 50 ms wait times out with a non-zero status and
        ' sets frame to Nothing.
        Assert.NotEqual(0, cam.VkCpGetOneFrame(0, 50, frame))
        Assert.Null(frame)
        cam.VkCpDisConnect()
        ' Once the camera is disconnected, SnapImage returns Nothing instead of an Image.
        Assert.Null(cam.VkCpSnapImage(0, 100))
    End Sub

    <Fact>
    Public Sub FeaturesOfEachTypeByName()
        Dim cam As Camera = Open()
        Dim intValue As ULong
        Assert.Equal(0, cam.VkCpSetFeatureInt("Gain", 12))
        cam.VkCpGetFeatureInt("Gain", intValue)
        Assert.Equal(12UL, intValue)
        ' The value 1000 is refused with a non-zero status, while 12 was accepted.
        Assert.NotEqual(0, cam.VkCpSetFeatureInt("Gain", 1000))
        Dim featureType As FeatureType
        cam.VkCpGetFeatureType("Gain", featureType)
        Assert.Equal(FeatureType.fIInteger, featureType)

        Dim flag As Boolean = True
        ' The flag starts as True, so reading False proves that the getter wrote it.
        Assert.Equal(0, cam.VkCpGetFeatureBoolean("ROIEnable", flag))
        Assert.False(flag)
        cam.VkCpSetFeatureBoolean("ROIEnable", True)
        cam.VkCpGetFeatureBoolean("ROIEnable", flag)
        Assert.True(flag)
        ' Changed values are set back, so later tests in the serial run start from the same
        ' settings.
        cam.VkCpSetFeatureBoolean("ROIEnable", False)

        Dim text As String = Nothing
        Assert.Equal(0, cam.VkCpSetFeatureString("DeviceUserID", "left"))
        cam.VkCpGetFeatureString("DeviceUserID", text)
        Assert.Equal("left", text)
        Dim mode As EnumFeatureAccessMode
        cam.VkCpGetFeatureAccessMode("DeviceModelName", mode)
        Assert.Equal(EnumFeatureAccessMode.ACCESS_RO, mode)

        Assert.Equal(0, cam.VkCpSetFeatureEnum("TriggerMode", "HardwareTrigger"))
        cam.VkCpGetFeatureEnum("TriggerMode", text)
        Assert.Equal("HardwareTrigger", text)
        cam.VkCpSetFeatureEnum("TriggerMode", "Off")
        ' The array has 10 slots and count starts at 99, so the expected count of 3 proves the
        ' call overwrote it.
        Dim entries(9) As String
        Dim count As Integer = 99
        Assert.Equal(0, cam.VkCpGetFeatureEnumArray("TriggerMode", entries, count))
        Assert.Equal(3, count)
        Assert.Equal("SoftwareTrigger", entries(1))
        Assert.Equal(0, cam.VkCpExecuteFeatureCommand("TriggerSoftware"))
        cam.VkCpDisConnect()

        ' The double feature is read and written on the CameraLink card, which is opened by its
        ' own name.
        Dim card As Camera = Open("CameraLink card 0")
        Dim rate As Double
        Assert.Equal(0, card.VkCpSetFeatureDouble("FrameInternalTriggerRate", 12.5))
        card.VkCpGetFeatureDouble("FrameInternalTriggerRate", rate)
        Assert.Equal(12.5, rate)
        card.VkCpSetFeatureDouble("FrameInternalTriggerRate", 10)
        card.VkCpDisConnect()
    End Sub

    <Fact>
    Public Sub NodeTreeValuesAndEnumEntriesByName()
        Dim cam As Camera = Open()
        Dim nodes As New ArrayList
        Dim count As UInteger
        Assert.Equal(0, cam.VkCpGetRootNode().VkCpGetNodeChildren(nodes, count))
        ' The count reported by the call must equal the number of nodes placed in the list.
        Assert.Equal(CInt(count), nodes.Count)
        Dim byName As New Dictionary(Of String, Node)
        For Each node As Node In nodes
            Dim name As String = Nothing
            node.VkCpGetNodeName(name)
            byName(name) = node
        Next

        Dim pixelFormat As Node = byName("PixelFormat")
        Dim value As String = Nothing
        ' An enum node is set by the name of one of its entries, and the getter returns that same
        ' name.
        Assert.Equal(0, pixelFormat.VkCpSetNodeEnumValue("Mono12"))
        pixelFormat.VkCpGetNodeEnumValue(value)
        Assert.Equal("Mono12", value)
        pixelFormat.VkCpSetNodeEnumValue("Mono8")
        Dim entries(9) As String
        Dim entryCount As Integer
        pixelFormat.VkCpGetNodeEnumArray(entries, entryCount)
        Assert.Equal(3, entryCount)
        Assert.Equal("BayerRG8", entries(2))

        Dim width As Long
        Assert.Equal(0, byName("Width").VkCpSetNodeIntValue(320))
        byName("Width").VkCpGetNodeIntValue(width)
        Assert.Equal(320L, width)
        byName("Width").VkCpSetNodeIntValue(640)
        Dim flag As Boolean = True
        byName("ROIEnable").VkCpGetNodeBooleanValue(flag)
        Assert.False(flag)
        cam.VkCpDisConnect()
    End Sub

    <Fact>
    Public Sub ConfigSaveThenLoadRestoresValues()
        Dim cam As Camera = Open()
        Dim file As String = IO.Path.GetTempFileName()
        cam.VkCpSetFeatureInt("ExposureTime", 4321)
        ' The config is saved with ExposureTime at 4321 and the value changed to 5000; loading the
        ' file must then bring back 4321.
        Assert.Equal(0, cam.VkCpCameraConfigSave(file))
        cam.VkCpSetFeatureInt("ExposureTime", 5000)
        Assert.Equal(0, cam.VkCpCameraConfigLoad(file))
        Dim value As ULong
        cam.VkCpGetFeatureInt("ExposureTime", value)
        Assert.Equal(4321UL, value)
        cam.VkCpSetFeatureInt("ExposureTime", 5000)
        IO.File.Delete(file)
        ' After the file is deleted, loading it again fails with a non-zero status.
        Assert.NotEqual(0, cam.VkCpCameraConfigLoad(file))
        cam.VkCpDisConnect()
    End Sub

    <Fact>
    Public Sub RegistersKeepWhatIsWritten()
        Dim cam As Camera = Open()
        ' The 4-byte buffer is written to register address 16, zeroed, and then read back, so a
        ' match proves the register kept the value.
        Dim buffer As IntPtr = Marshal.AllocHGlobal(4)
        Marshal.WriteInt32(buffer, &H12345678)
        Assert.Equal(0, cam.VkCpWriteCameraAddrValue(buffer, 16, 4))
        Marshal.WriteInt32(buffer, 0)
        Assert.Equal(0, cam.VkCpReadCameraAddrValue(buffer, 16, 4))
        Assert.Equal(&H12345678, Marshal.ReadInt32(buffer))
        ' A 4-byte read at address 4094 is refused with a non-zero status.
        Assert.NotEqual(0, cam.VkCpReadCameraAddrValue(buffer, 4094, 4))
        Marshal.FreeHGlobal(buffer)
        cam.VkCpDisConnect()
    End Sub

    ' Starts monitoring with a callback that nothing but the library keeps.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Shared Function StartMonitoring(cam As Camera, messages As List(Of String)) As WeakReference
        ' The lambda is referenced only by this local and by the library, so after the method
        ' returns nothing in the test holds it.
        Dim onEvent As EventCallBack = Sub(ByRef item As EVENTITEM, data As String, length As UInteger, context As IntPtr)
                                           SyncLock messages
                                               messages.Add(data)
                                           End SyncLock
                                       End Sub
        Assert.Equal(0, cam.VkCpStartMsgMonitoring(onEvent, IntPtr.Zero))
        ' A WeakReference lets the caller see whether the delegate survives garbage collection
        ' without keeping it alive.
        Return New WeakReference(onEvent)
    End Function

    <Fact>
    Public Sub MessageMonitorReportsEachFrame()
        Dim cam As Camera = Open()
        Dim messages As New List(Of String)
        ' StartMonitoring is marked NoInlining, so its local cannot linger in this frame; IsAlive
        ' staying True after the forced collection shows that the library side holds the delegate.
        Dim onEvent As WeakReference = StartMonitoring(cam, messages)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Assert.True(onEvent.IsAlive)
        Dim onImage As ImageCallBack = Sub(image, context) image.VkCpImageRelease()
        cam.VkCpStartGrab(0, 1000, onImage, IntPtr.Zero)
        Assert.True(WaitFor(Function() messages.Count >= 2))
        cam.VkCpStopGrab(0)
        Assert.Equal(0, cam.VkCpStopMsgMonitoring())
        ' The first monitoring message describes the first frame of the grab.
        Assert.Equal("frame 1 sent", messages(0))
        cam.VkCpDisConnect()
    End Sub

    <Fact>
    Public Sub LostConnectionReachesTheCallersCallbackWithItsContext()
        Dim cam As Camera = Open(connect:=False)
        Dim events As New List(Of IntPtr)
        Dim onLost As DisConnCallBack = Sub(eventId, context)
                                            SyncLock events
                                                events.Add(context)
                                            End SyncLock
                                        End Sub
        ' The variable is set to "2" before connecting and cleared in Finally, so the tests that
        ' follow connect without it.
        Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", "2")
        Try
            ' Context 77 is the key under which StaticCallbacks stores the disconnect callback,
            ' and the event must come back carrying that same value.
            Assert.Equal(0, cam.VkCpConnect(onLost, New IntPtr(77)))
            Dim onImage As ImageCallBack = Sub(image, context) image.VkCpImageRelease()
            cam.VkCpStartGrab(0, 1000, onImage, IntPtr.Zero)
            Assert.True(WaitFor(Function() events.Count = 1))
            Assert.Equal(New IntPtr(77), events(0))
            ' After the lost connection, the camera reports neither connected nor grabbing.
            Assert.False(cam.VkCpIsConnected())
            Assert.False(cam.VkCpIsGrabbing())
        Finally
            Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", Nothing)
        End Try
    End Sub
End Class
