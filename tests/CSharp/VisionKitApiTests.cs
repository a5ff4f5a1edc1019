/*
 * Exercises the VisionKitApi wrapper directly: card and camera enumeration, enum, integer and
 * string features with their error codes, the node tree, grab modes and frame queues, image
 * conversions, message monitoring, config files, and the lifetime of delegates handed to the
 * library. Most tests use a Device, which connects GigE camera 0 and on Dispose sets PixelFormat
 * back to Mono8 and disconnects. Tests that change Gain, ExposureTime or CameraScanType set them
 * back themselves.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using VisionKitApi;
using Xunit;

namespace VisionKitDemos.Tests
{
    public class VisionKitApiTests
    {
        /// <summary>
        /// The API returns int, and the unchecked cast lets ERRORCODE members above int.MaxValue
        /// compare with it; for example 0xFFFFFFFF becomes -1.
        /// </summary>
        private static int Code(ERRORCODE code) => unchecked((int)code);

        [Fact]
        public void CardsListTheirCamerasAndTakeEnumValuesByNumber()
        {
            CardManager manager = new CardManager();
            Assert.Equal(1, manager.VkCpEnumCard(Device_Type.DeviceTypeAll));
            byte[] name = new byte[128];
            // The name is written into the byte array through a ref to its first element;
            // Device.Text cuts off the trailing NULs.
            manager.VkCpGetCardName(0, ref name[0], name.Length);
            Card card = manager.VkCpGetCard(Device.Text(name));
            Assert.Equal((int)CAMERA_TYPE.IF_TYPE_CAMERALINK, card.VkCpGetCardType());
            Assert.Equal(1, card.VkCpEnumCamera());
            card.VkCpGetCameraName(0, ref name[0], name.Length);
            Assert.Equal("CameraLink camera 0", Device.Text(name));

            uint value = 0;
            // Card enum features are set and read by number, not by symbol.
            Assert.Equal(0, card.VkCpCardSetFeatureEnum("CameraScanType", 1));
            card.VkCpCardGetFeatureEnum("CameraScanType", ref value);
            Assert.Equal(1u, value);
            // 7 lies outside the two entries listed below, so it is refused.
            Assert.Equal(Code(ERRORCODE.ERROR_INVALIED_PARA), card.VkCpCardSetFeatureEnum("CameraScanType", 7));
            string[] entries = new string[4];
            int count = 0;
            card.VkCpGetCardFeatureEnumArray("CameraScanType", entries, ref count);
            Assert.Equal(2, count);
            Assert.Equal("LineScan", entries[1]);
            // Sets the scan type back to entry 0 for later tests.
            card.VkCpCardSetFeatureEnum("CameraScanType", 0);
        }

        [Fact]
        public void EnumArrayCopiesEveryEntryWhateverCountIsPassedIn()
        {
            using (Device device = new Device())
            {
                string[] entries = new string[1000];
                int count = 0;
                // The count passed in is 0 and the array holds 1000 slots, yet all 3 entries are
                // copied and count is set to 3.
                Assert.Equal(0, device.Camera.VkCpGetCameraFeatureEnumArray("PixelFormat", entries, ref count));
                Assert.Equal(3, count);
                Assert.Equal("BayerRG8", entries[2]);
                // Slots past the copied entries stay null.
                Assert.Null(entries[3]);
            }
        }

        [Fact]
        public void ConnectedAndGrabbingMapOnlyZeroToTrue()
        {
            using (Device device = new Device(connect: false))
            {
                Assert.False(device.Camera.VkCpIsConnected());
                Assert.False(device.Camera.VkCpIsGrabbing());
                ulong value = 0;
                // Feature reads before connecting fail with not-connected, and a snap returns
                // null.
                Assert.Equal(Code(ERRORCODE.ERR_CAMERA_NOT_CONNECTED), device.Camera.VkCpGetFeatureInt("Width", ref value));
                Assert.Null(device.Camera.VkCpSnapImage(0, 100));
                device.Camera.VkCpConnectCamera(null, IntPtr.Zero);
                Assert.True(device.Camera.VkCpIsConnected());
                Assert.False(device.Camera.VkCpIsGrabbing());
                device.Camera.VkCpStartGrab(0, 1000, IntPtr.Zero);
                Assert.True(device.Camera.VkCpIsGrabbing());
                // A second start while grabbing and a second stop after stopping each return their
                // own error.
                Assert.Equal(Code(ERRORCODE.ERR_CAMERA_ALREADY_STREAMING), device.Camera.VkCpStartGrab(0, 1000, IntPtr.Zero));
                device.Camera.VkCpStopGrab(0);
                Assert.Equal(Code(ERRORCODE.ERR_CAMERA_NOT_STREAMING), device.Camera.VkCpStopGrab(0));
            }
        }

        [Fact]
        public void FeaturesRefuseBadValuesAndReadOnlyWrites()
        {
            using (Device device = new Device())
            {
                ulong value = 0;
                // 2000 is above the maximum of 1280 read at 591.
                Assert.Equal(Code(ERRORCODE.ERROR_INVALIED_PARA), device.Camera.VkCpSetFeatureInt("Width", 2000));
                Assert.Equal(Code(ERRORCODE.ERROR_INVALIED_PARA), device.Camera.VkCpSetFeatureEnum("PixelFormat", "RGB8"));
                // DeviceModelName is read-only.
                Assert.Equal(Code(ERRORCODE.ERROR_FEATURE_NOT_ACCESS), device.Camera.VkCpSetFeatureString("DeviceModelName", "x"));
                Assert.Equal(Code(ERRORCODE.ERROR_NOT_FEATURE), device.Camera.VkCpGetFeatureInt("NoSuchFeature", ref value));
                device.Camera.VkCpGetFeatureInt("Width", ref value);
                Assert.Equal(640ul, value);
                FEATURETYPEINFO info = new FEATURETYPEINFO();
                device.Camera.VkCpGetFeatureInfo("Width", ref info);
                Assert.Equal(Feature_Type.fIInteger, info.type);
                Assert.Equal(1280, info.imax);
                // Widths must also be multiples of the step of 8 up to 1280.
                Assert.Equal(8, info.istep);
            }
        }

        [Fact]
        public void NodeTreeListsFeaturesWithValuesAndEntries()
        {
            using (Device device = new Device())
            {
                Node root = device.Camera.VkCpGetRootNode();
                Assert.False(root.VkCpIsFeatureNode());
                ArrayList nodes = new ArrayList();
                uint count = 0;
                root.VkCpGetNodeChildren(ref nodes, ref count);
                // A second call appends to the list rather than replacing it, so the list doubles
                // while count stays the number of children.
                root.VkCpGetNodeChildren(ref nodes, ref count);
                Assert.Equal(2 * (int)count, nodes.Count);
                // Take(count) keeps only the first copy of each child; ToDictionary would throw on
                // the repeated names.
                Dictionary<string, Node> byName = nodes.Cast<Node>().Take((int)count).ToDictionary(n => { string s = ""; n.VkCpGetNodeName(ref s); return s; });

                Node gain = byName["Gain"];
                Assert.True(gain.VkCpIsFeatureNode());
                int type = 0;
                gain.VkCpGetNodeType(ref type);
                Assert.Equal(Feature_Type.fIInteger, (Feature_Type)type);
                // Writing through the node changes the camera feature, which reads back as 33.
                Assert.Equal(0, gain.VkCpSetNodeValueInt(33));
                ulong gainValue = 0;
                device.Camera.VkCpGetFeatureInt("Gain", ref gainValue);
                Assert.Equal(33ul, gainValue);
                Assert.Equal(Code(ERRORCODE.ERROR_INVALIED_PARA), gain.VkCpSetNodeValueInt(1000));
                // Sets Gain back to 10.
                device.Camera.VkCpSetFeatureInt("Gain", 10);

                Node pixelFormat = byName["PixelFormat"];
                ArrayList entries = new ArrayList();
                uint entryCount = 0;
                pixelFormat.VkCpGetNodeEnumEntrys(ref entries, ref entryCount);
                Node bayer = (Node)entries[2];
                string symbolic = "";
                uint entryValue = 0;
                bayer.VkCpGetNodeEnumEntrySymbolic(ref symbolic);
                bayer.VkCpGetNodeEnumEntryValue(ref entryValue);
                Assert.Equal("BayerRG8", symbolic);
                // The enum is set by the entry's numeric value; the Device sets Mono8 again on
                // Dispose.
                pixelFormat.VkCpSetNodeValueEnum(entryValue);
                byte[] name = new byte[128];
                device.Camera.VkCpGetFeatureEnum("PixelFormat", ref name[0]);
                Assert.Equal("BayerRG8", Device.Text(name));
            }
        }

        [Fact]
        public void ManualModeQueuesFramesDropsTheOldestAndTimesOut()
        {
            using (Device device = new Device())
            {
                Camera camera = device.Camera;
                camera.VkCpSetGrabMode(GRAB_MODE.GRAB_MODE_MANUAL);
                // A queue of 2 in manual mode keeps only the newest frames while grabbing runs for
                // 450 ms.
                camera.VkCpSetQueueLength(0, 2);
                camera.VkCpStartGrab(0, 1000, IntPtr.Zero);
                Thread.Sleep(450);
                camera.VkCpStopGrab(0);
                VisionKitApi.Image frame = null;
                Assert.Equal(0, camera.VkCpGetOneFrame(0, 100, ref frame));
                IMAGEINFO info = new IMAGEINFO();
                frame.VkCpGetImageInfo(ref info);
                STATISTICS stats = new STATISTICS();
                camera.VkCpGetCameraStatistics(ref stats);
                // Block ids start at 1. With 5 images, the queue keeps blocks 4 and 5, 3 count as
                // lost, and the first frame taken is block 4.
                Assert.Equal(stats.imagesCount - 1, info.blockId);
                Assert.Equal(stats.imagesCount - 2, stats.imagesLostCount);
                frame.VkCpImageRelease();

                camera.VkCpClearQueue(0);
                VisionKitApi.Image none = null;
                // After the queue is cleared, a 50 ms wait times out and the ref stays null.
                Assert.Equal(Code(ERRORCODE.ERR_TIME_OUT), camera.VkCpGetOneFrame(0, 50, ref none));
                Assert.Null(none);
            }
        }

        [Fact]
        public void ConversionsMakeNewImagesOrNothing()
        {
            using (Device device = new Device())
            {
                Camera camera = device.Camera;
                VisionKitApi.Image mono = camera.VkCpSnapImage(0, 1000);
                Assert.Null(mono.VkCpUnpack2Image8());
                Assert.Null(mono.VkCpAreaBayerRGDecode());
                // A Mono8 frame cannot be unpacked or area-decoded (both give null), and line
                // decode returns an image with no buffer.
                Assert.Equal(0, mono.VkCpLineBayerRGDecode(false).VkCpGetBuffNeed());
                // Binning halves the width (320 × 480); 2 × 2 also halves the height (320 × 240).
                Assert.Equal(320 * 480, mono.VkCpBinning2X1().VkCpGetBuffNeed());
                Assert.Equal(320 * 240, mono.VkCpBinning2X2().VkCpGetBuffNeed());

                camera.VkCpSetFeatureEnum("PixelFormat", "Mono12");
                VisionKitApi.Image mono12 = camera.VkCpSnapImage(0, 1000);
                VisionKitApi.Image unpacked = mono12.VkCpUnpack2Image8();
                IMAGEINFO info = new IMAGEINFO();
                unpacked.VkCpGetImageInfo(ref info);
                Assert.Equal((uint)PIXEL_FORMAT.PIXEL_FORMAT_MONO8, info.format);
                // Unpacking Mono12 gives a Mono8 image of one byte per pixel.
                Assert.Equal(640 * 480, unpacked.VkCpGetBuffNeed());

                camera.VkCpSetFeatureEnum("PixelFormat", "BayerRG8");
                VisionKitApi.Image bayer = camera.VkCpSnapImage(0, 1000);
                VisionKitApi.Image decoded = bayer.VkCpAreaBayerRGDecode();
                VisionKitApi.Image mirrored = bayer.VkCpLineBayerRGDecode(true);
                decoded.VkCpGetImageInfo(ref info);
                Assert.Equal((uint)PIXEL_FORMAT.PIXEL_FORMAT_BGR8, info.format);
                // Area decode gives BGR8, 3 bytes per pixel.
                Assert.Equal(640 * 480 * 3, decoded.VkCpGetBuffNeed());
                byte[] left = new byte[3], right = new byte[3];
                System.Runtime.InteropServices.Marshal.Copy(decoded.VkCpGetImageBuff(), left, 0, 3);
                // Offset 639 × 3 is the last pixel of the first row. With mirroring true, it must
                // equal the first pixel of the plain decode.
                System.Runtime.InteropServices.Marshal.Copy(mirrored.VkCpGetImageBuff() + (639 * 3), right, 0, 3);
                Assert.Equal(left, right);
                Assert.Null(bayer.VkCpUnpack2Image8());

                foreach (VisionKitApi.Image image in new[] { mono, mono12, unpacked, bayer, decoded, mirrored })
                    image.VkCpImageRelease();
                // A released image reports a needed-buffer size of 0.
                Assert.Equal(0, mono.VkCpGetBuffNeed());
            }
        }

        [Fact]
        public void MessageMonitorReportsEachFrame()
        {
            using (Device device = new Device())
            {
                List<uint> blocks = new List<uint>();
                MsgCallbackFunc onMessage = (ref EVENT_ITEM item, ref byte data, uint length, IntPtr context) =>
                {
                    // Messages arrive off the test thread, so the list is locked.
                    lock (blocks)
                        blocks.Add(item.blockIdLow);
                };
                Assert.Equal(0, device.Camera.VkCpStartMsgMonitor(onMessage, IntPtr.Zero));
                // A second monitor cannot start while one is running.
                Assert.Equal(Code(ERRORCODE.ERR_CAMERA_MESSAGE_ALREADY_MONITORING), device.Camera.VkCpStartMsgMonitor(onMessage, IntPtr.Zero));
                device.Camera.VkCpStartGrab(0, 1000, IntPtr.Zero);
                Thread.Sleep(250);
                device.Camera.VkCpStopGrab(0);
                device.Camera.VkCpStopMsgMonitor();
                STATISTICS stats = new STATISTICS();
                device.Camera.VkCpGetCameraStatistics(ref stats);
                // One message per frame, with block ids 1 to imagesCount in order.
                Assert.Equal(Enumerable.Range(1, (int)stats.imagesCount).Select(i => (uint)i), blocks);
                // Keeps onMessage reachable until here, so the collector cannot reclaim it while
                // the library may still call it.
                GC.KeepAlive(onMessage);
            }
        }

        [Fact]
        public void ConfigSaveThenLoadRestoresValues()
        {
            using (Device device = new Device())
            {
                string file = Path.GetTempFileName();
                device.Camera.VkCpSetFeatureInt("ExposureTime", 1234);
                Assert.Equal(0, device.Camera.VkCpConfigSave(file));
                device.Camera.VkCpSetFeatureInt("ExposureTime", 5000);
                Assert.Equal(0, device.Camera.VkCpConfigLoad(file));
                ulong value = 0;
                device.Camera.VkCpGetFeatureInt("ExposureTime", ref value);
                Assert.Equal(1234ul, value);
                File.AppendAllText(file, "Width=3\n");
                // One bad line (Width=3) makes the load report a failed node. A missing file fails
                // the whole load.
                Assert.Equal(Code(ERRORCODE.ERR_CONFIG_LOAD_HAVE_fAILNODE), device.Camera.VkCpConfigLoad(file));
                Assert.Equal(Code(ERRORCODE.ERR_CONFIG_LOAD_FAILED), device.Camera.VkCpConfigLoad(file + ".missing"));
                // Sets ExposureTime back to 5000.
                device.Camera.VkCpSetFeatureInt("ExposureTime", 5000);
                File.Delete(file);
            }
        }

        /// <summary>
        /// NoInlining keeps the lambda out of the test method's frame, so only the WeakReference
        /// points to it there.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static WeakReference ConnectWithADisconnectLambda(Camera camera, List<uint> events)
        {
            DisConnectCallbackFunc onLost = (uevent, context) => events.Add(uevent);
            camera.VkCpConnectCamera(onLost, IntPtr.Zero);
            return new WeakReference(onLost);
        }

        [Fact]
        public void TheDisconnectLambdaOutlivesACollectionAndIsCalledWhenTheCameraDrops()
        {
            using (Device device = new Device(connect: false))
            {
                List<uint> events = new List<uint>();
                WeakReference onLost = ConnectWithADisconnectLambda(device.Camera, events);
                GC.Collect();
                GC.WaitForPendingFinalizers();
                // After a full collection the lambda is still alive, so the camera holds it.
                Assert.True(onLost.IsAlive);
                Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", "1");
                device.Camera.VkCpStartGrab(0, 1000, IntPtr.Zero);
                // SpinUntil polls because the drop event arrives on another thread.
                Assert.True(SpinWait.SpinUntil(() => events.Count == 1, 3000));
                // Reset here because this class has no Dispose to clear it.
                Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", null);
            }
        }

        [Fact]
        public void FramesReachTheDelegateOfTheirCameraUntilItIsReleased()
        {
            using (Device first = new Device("GigE camera 0"))
            using (Device second = new Device("GigE camera 1"))
            {
                int firstFrames = 0, secondFrames = 0;
                Camera.CallbackFunction onFirst = (image, context) => { Interlocked.Increment(ref firstFrames); image.VkCpImageRelease(); };
                Camera.CallbackFunction onSecond = (image, context) => { Interlocked.Increment(ref secondFrames); image.VkCpImageRelease(); };
                first.Camera.VkCpCallBackRegister(0, onFirst);
                // Each camera gets its own callback, and each callback releases its image.
                second.Camera.VkCpCallBackRegister(1, onSecond);
                first.Camera.VkCpStartGrab(0, 1000, IntPtr.Zero);
                Thread.Sleep(250);
                first.Camera.VkCpStopGrab(0);
                Assert.True(firstFrames > 0);
                // Frames from the first camera never reach the second camera's callback.
                Assert.Equal(0, secondFrames);

                second.Camera.VkCpStartGrab(1, 1000, IntPtr.Zero);
                Thread.Sleep(250);
                second.Camera.VkCpStopGrab(1);
                Assert.True(secondFrames > 0);

                int before = firstFrames;
                first.Camera.VkCpCameraRelease();
                Camera again = first.Manager.VkCpGetCameraByName("GigE camera 0");
                again.VkCpConnectCamera(null, IntPtr.Zero);
                again.VkCpStartGrab(0, 1000, IntPtr.Zero);
                Thread.Sleep(250);
                again.VkCpStopGrab(0);
                // After VkCpCameraRelease, a camera fetched again by the same name does not call
                // the old callback.
                Assert.Equal(before, firstFrames);
            }
        }
    }
}
