/*
 * Walks the library from the manager down. It prints the version, lists each enumerated card with
 * its cameras, connects the first GigE camera and prints the root node's children with typed
 * values. It then grabs one Mono12 frame in manual mode and snaps one BayerRG8 frame. Each
 * captured image is printed, converted to a copy that Show prints and frees, and then released
 * itself. Teardown restores PixelFormat to Mono8, disconnects, and releases the camera before the
 * manager.
 */
using System;
using System.Collections;
using System.Text;
using VisionKitApi;

namespace VisionKitApiExample
{
    /// <summary>
    /// Uses the library as a host program would: version, cards and their cameras, a camera's node
    /// tree, one frame in manual mode and one snapped, each converted as its format allows.
    /// </summary>
    static class Program
    {
        static void Main()
        {
            CardManager manager = new CardManager();
            Console.WriteLine("version: {0}", manager.VkCpGetVersion());

            int cards = manager.VkCpEnumCard(Device_Type.DeviceTypeAll);
            for (int i = 0; i < cards; i++)
            {
                byte[] name = new byte[128];
                // The native call writes the name into the array through a reference to its first
                // byte, bounded by the length passed.
                manager.VkCpGetCardName(i, ref name[0], name.Length);
                // The whole 128-byte array is decoded, and TrimEnd strips the NUL padding after
                // the name.
                string cardName = Encoding.ASCII.GetString(name).TrimEnd('\0');
                Card card = manager.VkCpGetCard(cardName);
                Console.WriteLine("card {0} (type {1})", cardName, card.VkCpGetCardType());
                // The camera count is fetched again on every loop test.
                for (int j = 0; j < card.VkCpEnumCamera(); j++)
                {
                    card.VkCpGetCameraName(j, ref name[0], name.Length);
                    Console.WriteLine("  camera {0}", Encoding.ASCII.GetString(name).TrimEnd('\0'));
                }
            }

            // Enumerates GigE cameras only, so index 0 below is the first camera in that list.
            manager.VkCpEnumCameraByType((int)Device_Type.DeviceTypeGigE);
            byte[] cameraName = new byte[128];
            manager.VkCpGetCameraNameByIndex(0, ref cameraName[0], cameraName.Length);
            Camera camera = manager.VkCpGetCameraByName(Encoding.ASCII.GetString(cameraName).TrimEnd('\0'));
            // Connects with no disconnect callback and no context. The printed result is 0 on
            // success.
            Console.WriteLine("connect: {0}", camera.VkCpConnectCamera(null, IntPtr.Zero));

            ArrayList nodes = new ArrayList();
            uint count = 0;
            // Fills the list with the root's child nodes; only the list is used.
            camera.VkCpGetRootNode().VkCpGetNodeChildren(ref nodes, ref count);
            foreach (Node node in nodes)
            {
                string nodeName = "";
                int type = 0;
                node.VkCpGetNodeName(ref nodeName);
                node.VkCpGetNodeType(ref type);
                Console.WriteLine("  {0,-30} {1,-12} {2}", nodeName, (Feature_Type)type, NodeValue(node, (Feature_Type)type));
            }

            // Manual mode with a queue of 4 on channel 0. The pixel format is set before the grab
            // starts so frames arrive as Mono12.
            camera.VkCpSetGrabMode(GRAB_MODE.GRAB_MODE_MANUAL);
            camera.VkCpSetQueueLength(0, 4);
            camera.VkCpSetFeatureEnum("PixelFormat", "Mono12");
            camera.VkCpStartGrab(0, 1000, IntPtr.Zero);
            Image frame = null;
            // Waits up to 2000 ms. frame is assigned only when the native side returns a nonzero
            // image handle.
            Console.WriteLine("manual frame: {0}", camera.VkCpGetOneFrame(0, 2000, ref frame));
            camera.VkCpStopGrab(0);
            camera.VkCpClearQueue(0);
            Show("manual", frame);
            // Unpacking makes a separate 8-bit image, which Show frees. The source frame is
            // released on the next line.
            Show("unpacked", frame.VkCpUnpack2Image8(), true);
            frame.VkCpImageRelease();

            camera.VkCpSetFeatureEnum("PixelFormat", "BayerRG8");
            Image snap = camera.VkCpSnapImage(0, 1000);
            Show("snapped", snap);
            // The decoded copy is freed inside Show, and the snapped source is released right
            // after.
            Show("decoded", snap.VkCpAreaBayerRGDecode(), true);
            snap.VkCpImageRelease();

            camera.VkCpSetFeatureEnum("PixelFormat", "Mono8");
            camera.VkCpDisconnectCamera();
            camera.VkCpCameraRelease();
            manager.VkCpDeviceRelease();
        }

        /// <summary>
        /// Reads the value with the getter that matches the node's type. Types not listed give an
        /// empty string.
        /// </summary>
        static string NodeValue(Node node, Feature_Type type)
        {
            switch (type)
            {
                case Feature_Type.fIInteger:
                    ulong i = 0;
                    node.VkCpGetNodeValueInt(ref i);
                    return i.ToString();
                case Feature_Type.fIFloat:
                    double d = 0;
                    node.VkCpGetNodeValueDouble(ref d);
                    return d.ToString();
                case Feature_Type.fIBoolean:
                    uint b = 0;
                    node.VkCpGetNodeValueBoolean(ref b);
                    // Booleans come back as a uint, and any nonzero value prints True.
                    return (b != 0).ToString();
                case Feature_Type.fIString:
                    string s = "";
                    node.VkCpGetNodeValueString(ref s);
                    return s;
                case Feature_Type.IEnumeration:
                    uint value = 0;
                    node.VkCpGetNodeValueEnum(ref value);
                    ArrayList entries = new ArrayList();
                    uint entryCount = 0;
                    node.VkCpGetNodeEnumEntrys(ref entries, ref entryCount);
                    foreach (Node entry in entries)
                    {
                        uint entryValue = 0;
                        string symbolic = "";
                        entry.VkCpGetNodeEnumEntryValue(ref entryValue);
                        entry.VkCpGetNodeEnumEntrySymbolic(ref symbolic);
                        // The first entry whose value matches wins. For example, value 2 against
                        // entries valued 0 and 2 returns the second entry's symbolic name.
                        if (entryValue == value)
                            return symbolic;
                    }
                    // No matching entry falls back to the raw number.
                    return value.ToString();
                default:
                    return "";
            }
        }

        /// <summary>
        /// Prints block id, size, format in hex and buffer need. Pass release only for images this
        /// caller owns and no longer needs.
        /// </summary>
        static void Show(string what, Image image, bool release = false)
        {
            IMAGEINFO info = new IMAGEINFO();
            image.VkCpGetImageInfo(ref info);
            Console.WriteLine("{0}: block {1}, {2} x {3}, format 0x{4:X}, {5} bytes", what, info.blockId, info.width, info.height, info.format, image.VkCpGetBuffNeed());
            if (release)
                image.VkCpImageRelease();
        }
    }
}
