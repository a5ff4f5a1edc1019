/*
 * Wraps the native VisionKitApi.dll for C#. The enums mirror the library's status codes, device
 * classes, image kinds, pixel formats, grab modes, pool kinds and feature kinds, and the delegates
 * give the shapes of its native callbacks. Node holds one native node handle and hands it to each
 * Cdecl entry point. Child and enum-entry lists are fetched in two calls, first for the count and
 * then for the pointers, and each pointer is wrapped in a new Node. Text comes back through fixed
 * 256-byte buffers that are decoded and then have trailing zero bytes trimmed.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;
using System.ComponentModel;
using System.Text;

namespace VisionKitApi
{
    /// <summary>
    /// Signature for a per-image callback: a uint image value plus the opaque context pointer. If
    /// an instance is handed to native code, it must stay referenced in managed code for as long as
    /// native code may call it, or the garbage collector can reclaim it.
    /// </summary>
    public delegate void CallbackFunc(uint image, IntPtr context);
    /// <summary>
    /// Same shape as CallbackFunc, but the first argument is a uint event value rather than an
    /// image.
    /// </summary>
    public delegate void DisConnectCallbackFunc(uint ev, IntPtr context);
    /// <summary>
    /// evItem arrives by reference as an EVENT_ITEM, and data is the first byte of a native buffer
    /// of dataLen bytes; only that first byte is reachable through the ref, so reading the rest
    /// means taking its address.
    /// </summary>
    public delegate void MsgCallbackFunc(ref EVENT_ITEM evItem, ref byte data, uint dataLen, IntPtr context);
    /// <summary>
    /// Statuses fall into two numeric ranges: one starting at 4194304000 and one starting at
    /// 0x80000001. Node methods return int, so any code above int.MaxValue arrives negative. For
    /// example, ERR_BUFFER_OVERFLOW (2147483649) reads as -2147483647, so cast the status to uint
    /// before comparing it with anything but OK.
    /// </summary>
    public enum ERRORCODE : uint
    {
        /// OK = 0u
        OK = 0u,

        /// ERROR_INVALIED_HANDLE = 4194304000u
        ERROR_INVALIED_HANDLE = 4194304000u,

        /// ERROR_INVALIED_DEVICE_TYPE = 4194304001u
        ERROR_INVALIED_DEVICE_TYPE = 4194304001u,

        /// ERROR_INVALIED_ORDER = 4194304002u
        ERROR_INVALIED_ORDER = 4194304002u,

        /// ERROR_INVALIED_INDEX = 4194304003u
        ERROR_INVALIED_INDEX = 4194304003u,

        /// ERROR_ALREADY_DISCONNECTED = 4194304004u
        ERROR_ALREADY_DISCONNECTED = 4194304004u,

        /// ERROR_ALREDY_CONNECTED = 4194304005u
        ERROR_ALREDY_CONNECTED = 4194304005u,

        /// ERROR_INVALIED_PARA = 4194304006u
        ERROR_INVALIED_PARA = 4194304006u,

        /// ERROR_TIME_OUT = 4194304007u
        ERROR_TIME_OUT = 4194304007u,

        /// ERROR_NOT_FEATURE = 4194304008u
        ERROR_NOT_FEATURE = 4194304008u,

        /// ERROR_NOT_STREAM = 4194304009u
        ERROR_NOT_STREAM = 4194304009u,

        /// ERROR_DEVICE_NOT_SUPPORT_FEATURE = 4194304010u
        ERROR_DEVICE_NOT_SUPPORT_FEATURE = 4194304010u,

        /// ERROR_FEATURE_NOT_ACCESS = 4194304011u
        ERROR_FEATURE_NOT_ACCESS = 4194304011u,

        /// ERROR_CATCHED_GENI = 4194304012u
        ERROR_CATCHED_GENI = 4194304012u,

        /// ERR_BUFFER_OVERFLOW = 0x80000001u
        ERR_BUFFER_OVERFLOW = 2147483649u,

        /// ERR_INVALID_INDEX = 0x80000002u
        ERR_INVALID_INDEX = 2147483650u,

        /// ERR_INSUFFICIENT_BUFFER = 0x80000003u
        ERR_INSUFFICIENT_BUFFER = 2147483651u,

        /// ERR_INVALD_PARAM = 0x80000004u
        ERR_INVALD_PARAM = 2147483652u,

        /// ERR_NOT_IMPLEMENTED = 0x80000005u
        ERR_NOT_IMPLEMENTED = 2147483653u,

        /// ERR_FUNCTION_NOT_SUPPORTED = 0x80000006u
        ERR_FUNCTION_NOT_SUPPORTED = 2147483654u,

        /// ERR_CAMERA_NOT_CONNECTED = 0x80000007u
        ERR_CAMERA_NOT_CONNECTED = 2147483655u,

        /// ERR_CAMERA_ALREADY_CONNECTED = 0x80000008u
        ERR_CAMERA_ALREADY_CONNECTED = 2147483656u,

        /// ERR_CAEMRA_CONNECT_ERROR = 0x80000009u
        ERR_CAEMRA_CONNECT_ERROR = 2147483657u,

        /// ERR_CAMERA_NOT_STREAMING = 0x8000000au
        ERR_CAMERA_NOT_STREAMING = 2147483658u,

        /// ERR_CAMERA_ALREADY_STREAMING = 0x8000000bu
        ERR_CAMERA_ALREADY_STREAMING = 2147483659u,

        /// ERR_CAMERA_MESSAGE_NOT_SUPPORTED = 0x8000000cu
        ERR_CAMERA_MESSAGE_NOT_SUPPORTED = 2147483660u,

        /// ERR_CAMERA_MESSAGE_NOT_MONITORING = 0x8000000du
        ERR_CAMERA_MESSAGE_NOT_MONITORING = 2147483661u,

        /// ERR_CAMERA_MESSAGE_ALREADY_MONITORING = 0x8000000eu
        ERR_CAMERA_MESSAGE_ALREADY_MONITORING = 2147483662u,

        /// ERR_CAMERA_POLLING_NOT_SUPPORTED = 0x8000000fu
        ERR_CAMERA_POLLING_NOT_SUPPORTED = 2147483663u,

        /// ERR_CAMERA_POLLING_NOT_GOING = 0x80000010u
        ERR_CAMERA_POLLING_NOT_GOING = 2147483664u,

        /// ERR_CAMERA_POLLING_ALREADY_RUNNING = 0x80000011u
        ERR_CAMERA_POLLING_ALREADY_RUNNING = 2147483665u,

        /// ERR_CAMERA_STREAM_CHANNEL_NOT_SUPPORTED = 0x80000012u
        ERR_CAMERA_STREAM_CHANNEL_NOT_SUPPORTED = 2147483666u,

        /// ERR_CAMERA_HEART_BEAT_ERROR = 0x80000013u
        ERR_CAMERA_HEART_BEAT_ERROR = 2147483667u,

        /// ERR_CAMERA_XML_DATA_ERROR = 0x80000014u
        ERR_CAMERA_XML_DATA_ERROR = 2147483668u,

        /// ERR_INSUFFICIENT_DATA_RECEIVED = 0x80000015u
        ERR_INSUFFICIENT_DATA_RECEIVED = 2147483669u,

        /// ERR_INVALID_DATA_RECEIVED = 0x80000016u
        ERR_INVALID_DATA_RECEIVED = 2147483670u,

        /// ERR_GEV_ERR_UNKNOWN = 0x80000017u
        ERR_GEV_ERR_UNKNOWN = 2147483671u,

        /// ERR_CAMERA_URL_INVALID = 0x80000018u
        ERR_CAMERA_URL_INVALID = 2147483672u,

        /// ERR_TIME_OUT = 0x80000019u
        ERR_TIME_OUT = 2147483673u,

        /// ERR_SOCKET_API_ERROR = 0x8000001au
        ERR_SOCKET_API_ERROR = 2147483674u,

        /// ERR_SOCKET_ALREADY_USED = 0x8000001bu
        ERR_SOCKET_ALREADY_USED = 2147483675u,

        /// ERR_COMM_PORT_ABORTED = 0x8000001cu
        ERR_COMM_PORT_ABORTED = 2147483676u,

        /// ERR_COMM_PORT_NOT_OPENED = 0x8000001du
        ERR_COMM_PORT_NOT_OPENED = 2147483677u,

        /// ERR_GENICAM_INODE_NOT_FOUND = 0x8000001eu
        ERR_GENICAM_INODE_NOT_FOUND = 2147483678u,

        /// ERR_IMAGE_INVALID_DATA = 0x8000001fu
        ERR_IMAGE_INVALID_DATA = 2147483679u,

        /// ERR_IMAGE_IS_NULL = 0x80000020u
        ERR_IMAGE_IS_NULL = 2147483680u,

        /// ERR_INVALID_GRAB_MODE = 0x80000021u
        ERR_INVALID_GRAB_MODE = 2147483681u,

        /// ERR_CONFIG_LOAD_FAILED = 0x80000022u
        ERR_CONFIG_LOAD_FAILED = 2147483682u,

        /// ERR_CONFIG_LOAD_HAVE_fAILNODE = 0x80000023u
        ERR_CONFIG_LOAD_HAVE_fAILNODE = 2147483683u,

        /// ERR_CONFIG_SAVE_FAILED = 0x80000024u
        ERR_CONFIG_SAVE_FAILED = 2147483684u,

        /// ERR_CONFIG_SAVE_NODEMAP_NULL = 0x80000025u
        ERR_CONFIG_SAVE_NODEMAP_NULL = 2147483685u,

        /// ERR_CONFIG_SAVE_ROOTNODE_NULL = 0x80000026u
        ERR_CONFIG_SAVE_ROOTNODE_NULL = 2147483686u,

        /// ERR_CONFIG_MODEL_ERROR = 0x80000027u
        ERR_CONFIG_MODEL_ERROR = 2147483687u,
    }

    /// <summary>
    /// Bit flags that can be combined. For example, DeviceTypeU3V | DeviceTypeGigE is 2 | 8 = 10.
    /// </summary>
    public enum Device_Type
    {
        DeviceTypeGencp = 1, //!< GenCP device class.
        DeviceTypeU3V = 1 << 1,//!< U3V device class.
        DeviceTypeDalsa = 1 << 2,//!< Dalsa device class.
        DeviceTypeGigE = 1 << 3,//!< Gige device class.
        DeviceTypeSG = 1 << 4,//!< SG device class.
        DeviceTypeGBox = 1 << 5,//!< GBox device class.
        /// <summary>
        /// 0xffff sets all 16 low bits, so it includes each of the six single-bit classes above (1
        /// through 32) and the unused bits up to bit 15.
        /// </summary>
        DeviceTypeAll = 0xffff,//!< Device type:all | 全部
    }

    /// <summary>
    /// CAMERA_TYPE_COUNT passed to VkCpEnumCameraByType lists every device; IF_TYPE_CAMERALINK is
    /// what VkCpGetCameraType answers for a Camera Link frame-grabber card.
    /// </summary>
    public enum CAMERA_TYPE
    {
        IF_TYPE_CAMERALINK = 2,
        CAMERA_TYPE_COUNT = 0xffff,
    }

    /// IMAGETYPE
    public enum IMAGETYPE
    {
        /// IMAGE_TYPE_IMAGE
        IMAGE_TYPE_IMAGE = 0x1,

        /// IMAGE_TYPE_RAWDATA
        IMAGE_TYPE_RAWDATA = 0x2,

        /// IMAGE_TYPE_FILE
        IMAGE_TYPE_FILE = 0x3,

        /// IMAGE_TYPE_CHUNK
        IMAGE_TYPE_CHUNK = 0x4,

        /// IMAGE_TYPE_JPEG
        IMAGE_TYPE_JPEG = 0x6,

        /// IMAGE_TYPE_JPEG2000
        IMAGE_TYPE_JPEG2000 = 0x7,

        /// IMAGE_TYPE_H264
        IMAGE_TYPE_H264 = 0x8,

        /// IMAGE_TYPE_MULTIZONE
        IMAGE_TYPE_MULTIZONE = 0x9,

        /// IMAGE_TYPE_MULTIPART
        IMAGE_TYPE_MULTIPART = 0xa,

        /// IMAGE_TYPE_DEVSPECISIC1
        IMAGE_TYPE_DEVSPECISIC1 = 0x8001,
    }

    /// <summary>
    /// Raw numeric format codes, held as given; nothing in this code splits them into fields.
    /// </summary>
    public enum PIXEL_FORMAT
    {
        PIXEL_FORMAT_MONO8 = 0x1080001,
        PIXEL_FORMAT_MONO10 = 0x1100003,
        PIXEL_FORMAT_MONO10_PACKED = 0x10C0004,
        PIXEL_FORMAT_MONO12 = 0x1100005,
        PIXEL_FORMAT_MONO12_PACKED = 0x10C0006,
        PIXEL_FORMAT_RGB8 = 0X2180014,
        PIXEL_FORMAT_BGR8 = 0X2180015,
        PIXEL_FORMAT_BAYER_GR8 = 0x1080008,
        PIXEL_FORMAT_BAYER_RG8 = 0x1080009,
        PIXEL_FORMAT_RGB10_PACKED32 = 0x220001D,
    }


    /// <summary>
    /// Underlying type is uint, matching the native width.
    /// </summary>
    public enum GRAB_MODE : uint
    {
        /// <summary>
        /// Values are implicit: callback is 0 and manual is 1. Reordering these two members swaps
        /// their numbers.
        /// </summary>
        GRAB_MODE_CALLBACK,
        GRAB_MODE_MANUAL,
    }

    /// <summary>
    /// Stored as ushort, with explicit values 0 and 1, so reordering does not change them.
    /// </summary>
    public enum POOL_TYPE : ushort
    {
        BLOCK_MEMORY_POOL = 0,//!< Block Memory Pool
        EASY_MEMORY_POOL = 1, //!< Easy Memory Pool
    }

    /// <summary>
    /// Members take implicit values from 0 in declaration order: fIInteger is 2, fICategory is 8,
    /// IEnumeration is 9 and fIPort is 11. Inserting a member shifts every later value.
    /// IEnumeration and IEnumEntry lack the f prefix the others carry.
    /// </summary>
    public enum Feature_Type
    {
        //!< Not Define
        fIValue,
        //!< Not Define
        fIBase,
        //!< Integer value feature.
        fIInteger,
        //!< Boolean value feature.
        fIBoolean,
        //!< Command value feature.
        fICommand,
        //!< Double value feature.
        fIFloat,
        //!< String value feature.
        fIString,
        //!< Raw read write feature.
        fIRegister,
        //!< Category feature.
        fICategory,
        //!< Enumeration feature.
        IEnumeration,
        //!< Enumeration item feature.
        IEnumEntry,
        //!< Port feature.
        fIPort,
    }

    /// FEATURETYPEINFO
    public struct FEATURETYPEINFO
    {
        /// enum FEATURETYPE
        public Feature_Type type;

        /// <summary>
        /// Integer bounds and step are held in imin, imax and istep as int, and floating ones in
        /// dmin, dmax and dstep as float. Both are narrower than the Int64 and double that Node's
        /// range and step getters return.
        /// </summary>
        public int imin;

        public float dmin;

        public int imax;

        public float dmax;

        public int istep;

        public float dstep;

        /// long
        public int stringLength;
    }

    /// <summary>
    /// With Pack = 1 and one IntPtr field, Marshal.SizeOf gives IntPtr.Size: 8 bytes in a 64-bit
    /// process, 4 in a 32-bit one. Node uses that size as the stride when walking native pointer
    /// arrays.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct NODELIST
    {
        /// <summary>
        /// One native node handle, copied out of the array filled by VkGetNodeChildren or
        /// VkGetNodeEnumEntrys and then wrapped in a Node.
        /// </summary>
        public IntPtr one_node;
    }

    /// <summary>
    /// Each public method forwards m_node to one native entry point and returns that call's int
    /// status unchanged, except VkCpIsFeatureNode, which turns its status into a bool. Out values
    /// are written straight into the caller's ref variables.
    /// </summary>
    public class Node
    {
        #region
        /// <summary>
        /// With a null list pointer, this call only reports the count through nodeListSize; with a
        /// buffer, it fills one pointer per child.
        /// </summary>
        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeChildren", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeChildren(IntPtr node, IntPtr nodelist, ref uint nodeListSize);

        /// <summary>
        /// The name functions take ref byte bound to element 0 of a managed buffer, so native code
        /// writes into that array directly. No buffer length is passed, and the wrappers size the
        /// array at 256 bytes.
        /// </summary>
        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeDisplayName", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeDisplayName(IntPtr node, ref byte displayName);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeName", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeName(IntPtr node, ref byte name);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkIsFeatureNode", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkIsFeatureNode(IntPtr node);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeType", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeType(IntPtr node, ref int type);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeAccessMode", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeAccessMode(IntPtr node, ref int accessMode);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeVisibility", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeVisibility(IntPtr node, ref int visibility);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeRangeInt", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeRangeInt(IntPtr node, ref Int64 min, ref Int64 max);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeStepInt", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeStepInt(IntPtr node, ref uint step);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeRangeDouble", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeRangeDouble(IntPtr node, ref double min, ref double max);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeStepDouble", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeStepDouble(IntPtr node, ref double step);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeMaxLengthString", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeMaxLengthString(IntPtr node, ref Int64 maxLength);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeEnumEntrys", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeEnumEntrys(IntPtr node, IntPtr nodeList, ref uint nodeListSize);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeEnumEntrySymbolic", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeEnumEntrySymbolic(IntPtr node, ref byte name);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeEnumEntryValue", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeEnumEntryValue(IntPtr node, ref uint value);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeValueInt", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeValueInt(IntPtr node, ref UInt64 value);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkSetNodeValueInt", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetNodeValueInt(IntPtr node, UInt64 value);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeValueDouble", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeValueDouble(IntPtr node, ref double value);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkSetNodeValueDouble", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetNodeValueDouble(IntPtr node, double value);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeValueBoolean", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeValueBoolean(IntPtr node, ref uint value);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkSetNodeValueBoolean", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetNodeValueBoolean(IntPtr node, uint value);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeValueString", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeValueString(IntPtr node, ref byte featureValue);

        /// <summary>
        /// DllImport's default CharSet is Ansi, so the managed string is marshalled as a
        /// null-terminated ANSI copy for the duration of the call.
        /// </summary>
        [DllImport("VisionKitApi.dll", EntryPoint = "VkSetNodeValueString", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetNodeValueString(IntPtr node, string featureValue);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkGetNodeValueEnum", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetNodeValueEnum(IntPtr node, ref uint featureValue);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkSetNodeValueEnum", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetNodeValueEnum(IntPtr node, uint featureValue);

        [DllImport("VisionKitApi.dll", EntryPoint = "VkExecuteNodeValueCommand", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkExecuteNodeValueCommand(IntPtr node);

        #endregion
        /// <summary>
        /// Handle received from the caller or from a parent's list. Node neither frees nor checks
        /// it, and passes it unchanged to every native call.
        /// </summary>
        private IntPtr m_node;
        /// <summary>
        /// Any IntPtr is accepted, including IntPtr.Zero; a bad handle only shows up as a failing
        /// status from later calls.
        /// </summary>
        public Node(IntPtr node)
        {
            m_node = node;
        }
        /// <summary>
        /// nodeList must already exist, and children are appended to it without clearing, so
        /// repeated calls accumulate entries. nodeListSize is both in and out: on return it holds
        /// the count reported by the native side.
        /// </summary>
        public int VkCpGetNodeChildren(ref ArrayList nodeList, ref uint nodeListSize)
        {
            // First pass: IntPtr.Zero asks only for the number of children. On a non-OK status or
            // a count of 0, nothing is allocated and the list is left as it was.
            int status = VkGetNodeChildren(m_node, IntPtr.Zero, ref nodeListSize);
            if (status == (int)ERRORCODE.OK && nodeListSize != 0)
            {
                NODELIST[] one_node = new NODELIST[nodeListSize];
                // Buffer size is stride times count. For example, 3 children in a 64-bit process
                // need 8 * 3 = 24 bytes of unmanaged memory.
                IntPtr ptrNodeList = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(NODELIST)) * (int)nodeListSize);
                // Second pass fills the buffer, and nodeListSize is refreshed by this call before
                // the loop uses it as its bound.
                VkGetNodeChildren(m_node, ptrNodeList, ref nodeListSize);
                for (int i = 0; i < nodeListSize; i++)
                {
                    // Element i lies at base + i * stride. With an 8-byte stride, element 2 is at
                    // base + 16.
                    IntPtr ptr = new IntPtr(ptrNodeList.ToInt64() + (i * Marshal.SizeOf(typeof(NODELIST))));
                    one_node[i] = (NODELIST)Marshal.PtrToStructure(ptr, typeof(NODELIST));
                    // Each child becomes a fresh Node holding only the copied handle value, so it
                    // does not depend on the unmanaged buffer afterwards.
                    nodeList.Add(new Node(one_node[i].one_node));
                }
                // Freed here because the handles were already copied out; the child Nodes remain
                // usable after the buffer is gone.
                Marshal.FreeHGlobal(ptrNodeList);
            }

            // The returned status is that of the first, counting call.
            return status;
        }
        public int VkCpGetNodeDisplayName(ref string displayName)
        {
            // Native code writes a null-terminated string into these 256 bytes.
            byte[] text = new byte[256];
            int status = VkGetNodeDisplayName(m_node, ref text[0]);
            if (status == (int)ERRORCODE.OK)
            {
                // All 256 bytes are decoded with the platform default encoding, then trailing NUL
                // characters are trimmed. For example, "Gain" followed by 252 zero bytes becomes
                // "Gain". On failure, displayName keeps its previous value.
                displayName = Encoding.Default.GetString(text, 0, 256).TrimEnd('\0');
            }
            return status;
        }

        public int VkCpGetNodeName(ref string name)
        {
            byte[] text = new byte[256];
            int status = VkGetNodeName(m_node, ref text[0]);
            if (status == (int)ERRORCODE.OK)
            {
                // Same decoding as the display name: 256 bytes, default encoding, trailing NULs
                // trimmed, and the ref string left untouched on failure.
                name = Encoding.Default.GetString(text, 0, 256).TrimEnd('\0');
            }
            return status;
        }

        /// <summary>
        /// Only a native status of OK (0) yields true; every other value, error codes included,
        /// yields false.
        /// </summary>
        public bool VkCpIsFeatureNode()
        {
            int status = VkIsFeatureNode(m_node);
            if (status == (int)ERRORCODE.OK)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Passes the status through; type holds whatever native code wrote into the caller's
        /// variable.
        /// </summary>
        public int VkCpGetNodeType(ref int type)
        {
            return VkGetNodeType(m_node, ref type);
        }
        public int VkCpGetNodeAccessMode(ref int accessMode)
        {
            return VkGetNodeAccessMode(m_node, ref accessMode);
        }

        public int VkCpGetNodeVisibility(ref int visibility)
        {
            return VkGetNodeVisibility(m_node, ref visibility);
        }

        /// <summary>
        /// Bounds come back as signed Int64, while VkCpGetNodeValueInt and VkCpSetNodeValueInt use
        /// UInt64. A negative minimum needs converting before it is compared with a value.
        /// </summary>
        public int VkCpGetNodeRangeInt(ref Int64 min, ref Int64 max)
        {
            return VkGetNodeRangeInt(m_node, ref min, ref max);
        }

        /// <summary>
        /// The integer step is a uint here, narrower than the Int64 bounds.
        /// </summary>
        public int VkCpGetNodeStepInt(ref uint step)
        {
            return VkGetNodeStepInt(m_node, ref step);
        }
        public int VkCpGetNodeRangeDouble(ref double min, ref double max)
        {
            return VkGetNodeRangeDouble(m_node, ref min, ref max);
        }

        public int VkCpGetNodeStepDouble(ref double step)
        {
            return VkGetNodeStepDouble(m_node, ref step);
        }

        /// <summary>
        /// Reports the longest string the node accepts as an Int64.
        /// </summary>
        public int VkCpGetNodeMaxLengthString(ref Int64 maxLength)
        {
            return VkGetNodeMaxLengthString(m_node, ref maxLength);
        }
        /// <summary>
        /// Same two-pass fetch as VkCpGetNodeChildren, but the entries listed are an enumeration
        /// node's items. Each returned Node can be queried with VkCpGetNodeEnumEntrySymbolic and
        /// VkCpGetNodeEnumEntryValue.
        /// </summary>
        public int VkCpGetNodeEnumEntrys(ref ArrayList nodeList, ref uint nodeListSize)
        {
            int status = VkGetNodeEnumEntrys(m_node, IntPtr.Zero, ref nodeListSize);
            if (status == (int)ERRORCODE.OK && nodeListSize != 0)
            {
                NODELIST[] one_node = new NODELIST[nodeListSize];
                IntPtr ptrNodeList = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(NODELIST)) * (int)nodeListSize);
                VkGetNodeEnumEntrys(m_node, ptrNodeList, ref nodeListSize);
                for (int i = 0; i < nodeListSize; i++)
                {
                    IntPtr ptr = new IntPtr(ptrNodeList.ToInt64() + (i * Marshal.SizeOf(typeof(NODELIST))));
                    one_node[i] = (NODELIST)Marshal.PtrToStructure(ptr, typeof(NODELIST));
                    nodeList.Add(new Node(one_node[i].one_node));
                }
                Marshal.FreeHGlobal(ptrNodeList);
            }

            return status;
        }
        public int VkCpGetNodeEnumEntrySymbolic(ref string symbolic)
        {
            byte[] text = new byte[256];
            Array.Clear(text, 0, text.Length);
            // Native code fills the zeroed 256-byte buffer with the entry's symbolic name, which
            // is then decoded and trimmed like the other names.
            int status = VkGetNodeEnumEntrySymbolic(m_node, ref text[0]);
            if (status == (int)ERRORCODE.OK)
            {
                symbolic = Encoding.Default.GetString(text, 0, 256).TrimEnd('\0');
            }
            return status;
        }
        /// <summary>
        /// The entry's numeric value as a uint; it pairs with the uint taken by
        /// VkCpSetNodeValueEnum and returned by VkCpGetNodeValueEnum.
        /// </summary>
        public int VkCpGetNodeEnumEntryValue(ref uint value)
        {
            return VkGetNodeEnumEntryValue(m_node, ref value);
        }

        public int VkCpGetNodeValueInt(ref UInt64 value)
        {
            return VkGetNodeValueInt(m_node, ref value);
        }
        /// <summary>
        /// The value is unsigned. An unchecked cast from a negative long, such as -1, becomes
        /// 18446744073709551615.
        /// </summary>
        public int VkCpSetNodeValueInt(UInt64 value)
        {
            return VkSetNodeValueInt(m_node, value);
        }

        public int VkCpGetNodeValueDouble(ref double value)
        {
            return VkGetNodeValueDouble(m_node, ref value);
        }
        public int VkCpSetNodeValueDouble(double value)
        {
            return VkSetNodeValueDouble(m_node, value);
        }
        public int VkCpGetNodeValueBoolean(ref uint value)
        {
            return VkGetNodeValueBoolean(m_node, ref value);
        }
        /// <summary>
        /// The boolean travels as a uint in both directions rather than as a C# bool.
        /// </summary>
        public int VkCpSetNodeValueBoolean(uint value)
        {
            return VkSetNodeValueBoolean(m_node, value);
        }

        public int VkCpGetNodeValueString(ref string value)
        {
            byte[] text = new byte[256];
            Array.Clear(text, 0, text.Length);
            // Read into a 256-byte buffer and decoded the same way as the names, so the result is
            // whatever text precedes the trailing zero bytes.
            int status = VkGetNodeValueString(m_node, ref text[0]);
            if (status == (int)ERRORCODE.OK)
            {
                value = Encoding.Default.GetString(text, 0, 256).TrimEnd('\0');
            }
            return status;
        }
        /// <summary>
        /// The string is passed through VkSetNodeValueString's ANSI marshalling.
        /// </summary>
        public int VkCpSetNodeValueString(String value)
        {
            return VkSetNodeValueString(m_node, value);
        }
        /// <summary>
        /// The current enumeration value as a uint, comparable with the value each entry reports
        /// through VkCpGetNodeEnumEntryValue.
        /// </summary>
        public int VkCpGetNodeValueEnum(ref uint value)
        {
            return VkGetNodeValueEnum(m_node, ref value);
        }
        public int VkCpSetNodeValueEnum(uint value)
        {
            return VkSetNodeValueEnum(m_node, value);
        }
        /// <summary>
        /// Takes no value; the native call runs the command node and its status is returned as is.
        /// </summary>
        public int VkCpExecuteNodeValueCommand()
        {
            return VkExecuteNodeValueCommand(m_node);
        }
    }
}
