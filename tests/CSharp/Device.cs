using System;
using System.Text;
using VisionKitApi;

namespace VisionKitDemos.Tests
{
    /// <summary>
    /// A camera of the device stand-in, found by name through the library and connected.
    /// </summary>
    public sealed class Device : IDisposable
    {
        public readonly CardManager Manager = new CardManager();
        public readonly Camera Camera;

        public Device(string name = "GigE camera 0", bool connect = true)
        {
            Camera = Manager.VkCpGetCameraByName(name);
            if (connect)
                Camera.VkCpConnectCamera(null, IntPtr.Zero);
        }

        public static string Text(byte[] buffer) => Encoding.ASCII.GetString(buffer).TrimEnd('\0');

        public void Dispose()
        {
            Camera.VkCpSetFeatureEnum("PixelFormat", "Mono8");
            Camera.VkCpDisconnectCamera();
        }
    }
}
