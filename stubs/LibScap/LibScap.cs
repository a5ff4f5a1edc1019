// Stand-in for the maker's frame-grabber SDK wrapper (LibScap) and the CoaXPress card and camera behind it: one simulated card with one camera, written from the callers in 004 and 005.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using VkImageIO;

public static class LibScap
{
    public enum scap_level
    {
        scap_interface,
        scap_device,
        scap_camera,
    }

    public delegate void scap_callback(IntPtr p_cb_contex, IntPtr h_buf, IntPtr p_base, ulong size);

    public struct gentl_dev_info
    {
        public string DeviceID;
    }

    public struct cxp_ds_info
    {
        public ulong announce_min;
    }

    public struct cxp_buf_info
    {
        public ulong frame_id;
        public uint tl_type;
        public ulong format;
        public ulong width;
        public ulong height;
    }

    public struct raw_to_file_param_t
    {
        public uint pixelfmt;
        public IntPtr p_data;
        public uint width;
        public uint height;
        public ulong data_len;
        public uint conv_file_type;
    }

    public class SequencerControlParam
    {
        public string SequencerMode;
        public long SequencerSetCount;
        public long SequencerSetSelector;
        public double SequencerExposureTime;
        public double SequencerGainRaw;
        public double SequencerBalanceRatio_R;
        public double SequencerBalanceRatio_G;
        public double SequencerBalanceRatio_B;
    }

    public const int ERR_NO_FEATURE = -10001;
    public const int ERR_VALUE = -10002;
    public const int ERR_HANDLE = -10003;
    public const int ERR_STATE = -10004;
    public const int ERR_FILE_EXISTS = -11003;
    private const uint PixelMono8 = 0x1080001;
    private const uint PixelBgr8 = 0x2180015;

    private class Feature
    {
        public Type Kind; // typeof(long), typeof(double), typeof(string) or null for a command
        public object Value;
        public double Min, Max;
        public string[] Entries; // allowed values of a string feature; null takes any text
    }

    private class Card
    {
        public Dictionary<string, Feature> Interface = new Dictionary<string, Feature>();
        public Camera Camera;
    }

    private class Camera
    {
        public Card Card;
        public Dictionary<string, Feature> Device = new Dictionary<string, Feature>();
        public Dictionary<string, Feature> Remote = new Dictionary<string, Feature>();
        public Thread Capture;
        public volatile bool Running;
        public int Pending;
        public ulong FrameId;
        public Dictionary<IntPtr, cxp_buf_info> Buffers = new Dictionary<IntPtr, cxp_buf_info>();
        public List<IntPtr> Memory = new List<IntPtr>();
    }

    private static readonly object sync = new object();
    private static readonly Dictionary<IntPtr, object> handles = new Dictionary<IntPtr, object>();
    private static long nextHandle = 0x1000;
    private static int lastError;
    private static string lastErrorText = "";
    private const int CardCount = 1;

    private static Feature Int(long value, long min, long max) => new Feature { Kind = typeof(long), Value = value, Min = min, Max = max };
    private static Feature Float(double value, double min, double max) => new Feature { Kind = typeof(double), Value = value, Min = min, Max = max };
    private static Feature Text(string value, params string[] entries) => new Feature { Kind = typeof(string), Value = value, Entries = entries.Length > 0 ? entries : null };

    private static IntPtr NewHandle(object target)
    {
        IntPtr h = new IntPtr(nextHandle += 0x10);
        handles[h] = target;
        return h;
    }

    private static bool Fail(int code, string text)
    {
        lastError = code;
        lastErrorText = text;
        return false;
    }

    public static void scap_init()
    {
    }

    public static void scap_done()
    {
        List<object> targets;
        lock (sync)
            targets = new List<object>(handles.Values);
        // stopped outside the lock, since a capture thread may be waiting for it
        foreach (object target in targets)
        {
            if (target is Camera camera)
                StopCapture(camera);
        }
        lock (sync)
            handles.Clear();
    }

    public static IntPtr scap_create_card(uint index)
    {
        lock (sync)
        {
            if (index >= CardCount)
            {
                Fail(ERR_HANDLE, $"no card at index {index}");
                return IntPtr.Zero;
            }
            Card card = new Card();
            card.Interface["FirmwareMode"] = Text("AAAA");
            card.Interface["DeviceSelector"] = Int(0, 0, 0);
            card.Interface["CxpLinkConfiguration"] = Text("Auto", "Auto", "CXP6_X4", "CXP12_X4");
            return NewHandle(card);
        }
    }

    public static void scap_close_card(IntPtr h_card)
    {
        lock (sync)
            handles.Remove(h_card);
    }

    public static bool scap_preread_device_info(IntPtr h_card, uint index, ref gentl_dev_info info)
    {
        lock (sync)
        {
            if (!(Find(h_card) is Card) || index != 0)
                return Fail(ERR_HANDLE, "no device at this card and index");
            // In this stub the ID is always this fixed text for device 0, whereas a real grabber
            // reports the ID of the camera that is actually connected.
            info.DeviceID = "CXP camera 0";
            return true;
        }
    }

    public static IntPtr scap_create_by_camera(IntPtr h_card, uint index)
    {
        lock (sync)
        {
            Card card = Find(h_card) as Card;
            if (card == null || index != 0)
            {
                Fail(ERR_HANDLE, "no camera at this card and index");
                return IntPtr.Zero;
            }
            // Each camera starts with these fixed defaults and ranges, which the stub only keeps
            // in memory; no value is read from or written to a device.
            Camera camera = new Camera { Card = card };
            camera.Device["DeviceFramePeriod"] = Float(100000, 1000, 10000000);
            camera.Device["DeviceExposureTime"] = Float(1000, 1, 10000000);
            camera.Device["DevicePulseNumber"] = Int(0, 0, 65535);
            camera.Device["DeviceTriggerMode"] = Text("NULL", "NULL", "Software", "Hardware");
            camera.Device["CardioInMask"] = Text("IIN10", "IIN10", "IIN11", "IIN12", "IIN13");
            camera.Device["CardioGlitchTime"] = Float(0, 0, 1000);
            camera.Device["IspBayerEnable"] = Text("false", "false", "true");
            camera.Device["IspOutputFormat"] = Text("Mono8", "Mono8", "BGR", "RGB");
            camera.Device["DeviceTriggerStart"] = new Feature();
            camera.Remote["Width"] = Int(1920, 16, 4096);
            camera.Remote["Height"] = Int(1080, 16, 3072);
            camera.Remote["OffsetX"] = Int(0, 0, 4080);
            camera.Remote["OffsetY"] = Int(0, 0, 3056);
            camera.Remote["GainRaw"] = Float(1, 1, 16);
            camera.Remote["ExposureTime"] = Float(1000, 10, 1000000);
            camera.Remote["GainSelector"] = Text("AnalogAll", "AnalogAll", "DigitalAll");
            camera.Remote["Gain"] = Float(1, 0, 48);
            camera.Remote["TriggerMode"] = Text("Off", "Off", "On");
            camera.Remote["TriggerSource"] = Text("Line0", "Line0", "CXPin");
            camera.Remote["ExposureMode"] = Text("Timed", "Timed", "TriggerWidth");
            camera.Remote["SequencerMode"] = Text("Off", "Off", "On");
            camera.Remote["SequencerSetCount"] = Int(3, 1, 16);
            camera.Remote["SequencerSetSelector"] = Int(0, 0, 15);
            camera.Remote["SequencerExposureTime"] = Float(1000, 10, 1000000);
            camera.Remote["SequencerGainRaw"] = Float(1, 1, 16);
            camera.Remote["SequencerBalanceRatioselector"] = Text("Red", "Red", "Green", "Blue");
            camera.Remote["SequencerBalanceRatio"] = Float(1, 0, 16);
            card.Camera = camera;
            return NewHandle(camera);
        }
    }

    public static void scap_close_by_camera(IntPtr h_cap)
    {
        Camera camera;
        lock (sync)
            camera = Find(h_cap) as Camera;
        if (camera != null)
            StopCapture(camera);
        lock (sync)
        {
            if (camera != null)
                FreeBuffers(camera);
            handles.Remove(h_cap);
        }
    }

    /// <summary>
    /// Closes the camera and the card it was created from.
    /// </summary>
    public static void scap_close_by_card(IntPtr h_cap)
    {
        Camera camera;
        lock (sync)
            camera = Find(h_cap) as Camera;
        scap_close_by_camera(h_cap);
        lock (sync)
        {
            foreach (KeyValuePair<IntPtr, object> entry in new List<KeyValuePair<IntPtr, object>>(handles))
            {
                if (camera != null && entry.Value == camera.Card)
                    handles.Remove(entry.Key);
            }
        }
    }

    public static int scap_get_last_error_info(StringBuilder info, ref ulong size)
    {
        lock (sync)
        {
            info.Clear();
            info.Append(lastErrorText.Length < (int)size ? lastErrorText : lastErrorText.Substring(0, (int)size - 1));
            size = (ulong)info.Length;
            return lastError;
        }
    }

    private static object Find(IntPtr h)
    {
        handles.TryGetValue(h, out object target);
        return target;
    }

    /// <summary>
    /// A card handle reaches its interface; a camera handle its card's interface, the grabber
    /// device and the camera.
    /// </summary>
    private static Feature Lookup(IntPtr h, scap_level level, string name, out Camera camera)
    {
        object target = Find(h);
        camera = target as Camera;
        Card card = camera != null ? camera.Card : target as Card;
        Dictionary<string, Feature> features =
            level == scap_level.scap_interface ? card?.Interface
            : level == scap_level.scap_device ? camera?.Device
            : camera?.Remote;
        if (target == null)
            Fail(ERR_HANDLE, "invalid handle");
        else if (features == null || name == null || !features.TryGetValue(name, out Feature feature))
            Fail(ERR_NO_FEATURE, $"{level} has no feature {name}");
        else
            return feature;
        return null;
    }

    private static bool Set(IntPtr h, scap_level level, string name, object value)
    {
        lock (sync)
        {
            Feature feature = Lookup(h, level, name, out _);
            if (feature == null)
                return false;
            try
            {
                if (feature.Kind == null)
                    return Fail(ERR_VALUE, $"{name} is a command");
                object converted = Convert.ChangeType(value, feature.Kind, System.Globalization.CultureInfo.InvariantCulture);
                if (feature.Kind == typeof(string))
                {
                    if (feature.Entries != null && Array.IndexOf(feature.Entries, converted) < 0)
                        return Fail(ERR_VALUE, $"{name} does not take {value}");
                }
                else if (Convert.ToDouble(converted) < feature.Min || Convert.ToDouble(converted) > feature.Max)
                {
                    return Fail(ERR_VALUE, $"{value} is out of the range of {name}");
                }
                feature.Value = converted;
                return true;
            }
            catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException)
            {
                return Fail(ERR_VALUE, $"{name} does not take {value}");
            }
        }
    }

    private static bool Get<T>(IntPtr h, scap_level level, string name, ref T value)
    {
        lock (sync)
        {
            Feature feature = Lookup(h, level, name, out _);
            if (feature == null)
                return false;
            if (feature.Kind == null)
                return Fail(ERR_VALUE, $"{name} is a command");
            value = (T)Convert.ChangeType(feature.Value, typeof(T), System.Globalization.CultureInfo.InvariantCulture);
            return true;
        }
    }

    public static bool scap_set_string(IntPtr h, scap_level level, string name, string value) => Set(h, level, name, value);
    public static bool scap_set_integer(IntPtr h, scap_level level, string name, long value) => Set(h, level, name, value);
    public static bool scap_set_float(IntPtr h, scap_level level, string name, double value) => Set(h, level, name, value);
    public static bool scap_get_integer(IntPtr h, scap_level level, string name, ref long value) => Get(h, level, name, ref value);
    public static bool scap_get_float(IntPtr h, scap_level level, string name, ref double value) => Get(h, level, name, ref value);

    public static bool scap_get_string(IntPtr h, scap_level level, string name, StringBuilder value, ref ulong size)
    {
        string text = null;
        if (!Get(h, level, name, ref text))
            return false;
        if ((ulong)text.Length >= size)
            return Fail(ERR_VALUE, $"a buffer of {size} is too small for {name}");
        value.Clear();
        value.Append(text);
        size = (ulong)text.Length;
        return true;
    }

    public static bool scap_set_command(IntPtr h, scap_level level, string name)
    {
        lock (sync)
        {
            Feature feature = Lookup(h, level, name, out Camera camera);
            if (feature == null)
                return false;
            if (feature.Kind != null)
                return Fail(ERR_VALUE, $"{name} is not a command");
            // DeviceTriggerStart: DevicePulseNumber frames (at least one) per command
            camera.Pending += (int)Math.Max(1L, (long)camera.Device["DevicePulseNumber"].Value);
            Monitor.PulseAll(sync);
            return true;
        }
    }

    /// <summary>
    /// Applies a plain Name=Value file at the given level; every line is tried, and any line that
    /// fails makes the result false.
    /// </summary>
    public static bool scap_set_param_by_file(IntPtr h, scap_level level, string file)
    {
        if (!File.Exists(file))
            return Fail(ERR_VALUE, $"file {file} not found");
        bool ok = true;
        foreach (string line in File.ReadAllLines(file))
        {
            int eq = line.IndexOf('=');
            if (line.Trim().Length > 0)
                ok &= eq > 0 ? Set(h, level, line.Substring(0, eq).Trim(), line.Substring(eq + 1).Trim()) : Fail(ERR_VALUE, $"bad line {line}");
        }
        return ok;
    }

    public static bool scap_get_data_stream_info(IntPtr h, ref cxp_ds_info info, bool wait)
    {
        lock (sync)
        {
            if (!(Find(h) is Camera))
                return Fail(ERR_HANDLE, "invalid camera handle");
            info.announce_min = 4;
            return true;
        }
    }

    public static bool scap_start_capture(IntPtr h, scap_callback callback, IntPtr context, uint buffers, ulong frames, bool wait)
    {
        lock (sync)
        {
            Camera camera = Find(h) as Camera;
            if (camera == null)
                return Fail(ERR_HANDLE, "invalid camera handle");
            if (camera.Running)
                return Fail(ERR_STATE, "capture already started");
            if (callback == null || buffers == 0)
                return Fail(ERR_VALUE, "a callback and at least one buffer are needed");
            FreeBuffers(camera);
            camera.Running = true;
            camera.Pending = 0;
            camera.Capture = new Thread(() => CaptureLoop(camera, callback, context, buffers, frames)) { IsBackground = true };
            camera.Capture.Start();
            return true;
        }
    }

    public static bool scap_stop_capture(IntPtr h)
    {
        Camera camera;
        lock (sync)
            camera = Find(h) as Camera;
        if (camera == null)
            return Fail(ERR_HANDLE, "invalid camera handle");
        StopCapture(camera);
        return true;
    }

    private static void StopCapture(Camera camera)
    {
        Thread capture;
        lock (sync)
        {
            camera.Running = false;
            Monitor.PulseAll(sync);
            capture = camera.Capture;
        }
        if (capture != null && capture != Thread.CurrentThread)
            capture.Join();
    }

    private static void FreeBuffers(Camera camera)
    {
        foreach (IntPtr memory in camera.Memory)
            Marshal.FreeHGlobal(memory);
        camera.Memory.Clear();
        camera.Buffers.Clear();
    }

    public static bool scap_get_buf_info(IntPtr h, IntPtr h_buf, ref cxp_buf_info info, bool wait)
    {
        lock (sync)
        {
            if (!(Find(h) is Camera camera))
                return Fail(ERR_HANDLE, "invalid camera handle");
            if (!camera.Buffers.TryGetValue(h_buf, out info))
                return Fail(ERR_HANDLE, "invalid buffer handle");
            return true;
        }
    }

    /// <summary>
    /// Delivers up to frames frames (ulong.MaxValue: until stopped), each DeviceFramePeriod
    /// microseconds apart, or DevicePulseNumber per DeviceTriggerStart while DeviceTriggerMode is
    /// Software, through a ring of the given number of buffers.
    /// </summary>
    private static void CaptureLoop(Camera camera, scap_callback callback, IntPtr context, uint buffers, ulong frames)
    {
        for (ulong sent = 0; sent < frames; sent++)
        {
            IntPtr bufferHandle, memory;
            ulong size;
            lock (sync)
            {
                while (camera.Running && (string)camera.Device["DeviceTriggerMode"].Value == "Software" && camera.Pending == 0)
                    Monitor.Wait(sync);
                if (!camera.Running)
                    return;
                if (camera.Pending > 0)
                    camera.Pending--;
                bool bgr = (string)camera.Device["IspBayerEnable"].Value == "true" && (string)camera.Device["IspOutputFormat"].Value == "BGR";
                long width = (long)camera.Remote["Width"].Value, height = (long)camera.Remote["Height"].Value;
                size = (ulong)(width * height * (bgr ? 3 : 1));
                int slot = (int)(camera.FrameId % buffers);
                while (camera.Memory.Count <= slot)
                    camera.Memory.Add(IntPtr.Zero);
                memory = camera.Memory[slot] = camera.Memory[slot] == IntPtr.Zero ? Marshal.AllocHGlobal((IntPtr)size) : Marshal.ReAllocHGlobal(camera.Memory[slot], (IntPtr)size);
                int channels = bgr ? 3 : 1;
                byte[] row = new byte[width * channels];
                // The pixels are a generated ramp, not camera data. Each byte is its column, plus
                // the row, plus eight times the frame id, wrapped to a byte. For example, in Mono8
                // the pixel at column 2, row 1 of frame 3 is 2 + 1 + 24 = 27.
                for (long y = 0; y < height; y++)
                {
                    for (int i = 0; i < row.Length; i++)
                        row[i] = (byte)(i / channels + y + (long)camera.FrameId * 8);
                    Marshal.Copy(row, 0, memory + (int)(y * row.Length), row.Length);
                }
                bufferHandle = new IntPtr(memory.ToInt64() ^ 0x5a5a);
                camera.Buffers[bufferHandle] = new cxp_buf_info
                {
                    frame_id = camera.FrameId++,
                    tl_type = 1,
                    format = bgr ? PixelBgr8 : PixelMono8,
                    width = (ulong)width,
                    height = (ulong)height,
                };
            }
            callback(context, bufferHandle, memory, size);
            lock (sync)
            {
                if (camera.Running && (string)camera.Device["DeviceTriggerMode"].Value != "Software")
                    Monitor.Wait(sync, TimeSpan.FromMilliseconds(Math.Max(10.0, (double)camera.Device["DeviceFramePeriod"].Value / 1000)));
            }
        }
        lock (sync)
            camera.Running = false;
    }

    /// <summary>
    /// Writes a frame to a file: 0 raw bytes, 1 TIFF, 2 MIM (here a header of width, height and
    /// pixel format followed by the raw bytes). An existing file is left alone.
    /// </summary>
    public static int mw_conv_raw_to_file(ref raw_to_file_param_t param, string file)
    {
        if (File.Exists(file))
            return ERR_FILE_EXISTS;
        if (param.p_data == IntPtr.Zero)
            return ERR_VALUE;
        if (param.conv_file_type == 2)
        {
            byte[] data = new byte[param.data_len];
            Marshal.Copy(param.p_data, data, 0, data.Length);
            using (BinaryWriter writer = new BinaryWriter(File.Create(file)))
            {
                writer.Write(param.width);
                writer.Write(param.height);
                writer.Write(param.pixelfmt);
                writer.Write(data);
            }
            return 0;
        }
        if (param.conv_file_type > 2)
            return ERR_VALUE;
        VkImageNative.IMAGE_META meta = new VkImageNative.IMAGE_META
        {
            nWidth = param.width,
            nHeight = param.height,
            enPixelFormat = (VkImageNative.IMAGE_META_FORMAT)param.pixelfmt,
            pImageBuffer = param.p_data,
            nImageBufferLength = (uint)param.data_len,
        };
        VkImageNative.SAVE_IMAGE_PARAM save = new VkImageNative.SAVE_IMAGE_PARAM
        {
            enImageType = param.conv_file_type == 0 ? VkImageNative.SAVE_IMAGE_TYPE.Image_Raw : VkImageNative.SAVE_IMAGE_TYPE.Image_Tif,
        };
        return VkImageNative.VkWriteImage(ref meta, ref save, file);
    }
}
