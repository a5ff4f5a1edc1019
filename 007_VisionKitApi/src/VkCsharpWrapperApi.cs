using System.Runtime.InteropServices;

namespace VisionKitApi
{
    /// <summary>
    /// The declaration order gives Beginner = 0 up to Invisible = 3, and 99 marks an undefined
    /// visibility.
    /// </summary>
    public enum EnumFeatureVisibility
    {
        Visible_Beginner,		//!<  visibility：beginner | 初学者可见
        Visible_Expert,			//!<  visibility：Expert   | 有一定使用经验可见
        Visible_Guru,			//!<  visibility：Guru     | 资深可见
        Visible_Invisible,		//!<  visibility：Invisible| 不可见
        Visible_UndefinedVisibility = 99,	//!<  visibility：Undefined visibility | 未定义的可见性
    };

    /// <summary>
    /// The declaration order fixes the numeric codes, from ACCESS_NI = 0 to
    /// ACCESS_CycleDetectAccesMode = 6.
    /// </summary>
    public enum EnumFeatureAccessMode
    {
        ACCESS_NI,				//!<  nodeAccessMode：Not implemented         | 未实现
        ACCESS_NA,				//!<  nodeAccessMode：Not available           | 不可用
        ACCESS_WO,				//!<  nodeAccessMode：Write Only              | 只写
        ACCESS_RO,				//!<  nodeAccessMode：Read Only               | 只读
        ACCESS_RW,				//!<  nodeAccessMode：read and write          | 可读可写
        ACCESS_UndefinedAccesMode,//!<  nodeAccessMode：Undefined access mode | 未定义的模式
        ACCESS_CycleDetectAccesMode, //!<    注册节点的获取和设备的读写方式正好相反 | (只会是这两种类型)
    };

    //--------------------------------------------------------------------
    // STATISTICS
    // Desc : for GetCameraStatistics
    //--------------------------------------------------------------------
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct STATISTICS
    {
        /// unsigned int
        public uint imagesCount;

        /// unsigned int
        public uint imagesLostCount;

        /// unsigned int
        public uint segmentsResendCount;

        /// unsigned int
        public uint segmentsLostCount;

        /// unsigned int
        public uint lastTimestamp;

        /// unsigned int
        public uint imagesErrCount;

        /// unsigned int
        public uint nextBlockId;
    }

    //--------------------------------------------------------------------
    // IMAGEINFO
    // Desc : for GetImageInfo
    //--------------------------------------------------------------------

    [StructLayout(LayoutKind.Sequential)]
    public struct IMAGEINFO
    {

        /// unsigned short
        public ushort fieldInfo;

        /// unsigned short
        public ushort imageType;

        /// unsigned int
        public uint timeStampHigh;

        /// unsigned int
        public uint timeStampLow;

        /// unsigned int
        public uint format;

        /// unsigned int
        public uint width;

        /// unsigned int
        public uint height;

        /// unsigned int
        public uint startX;

        /// unsigned int
        public uint startY;

        /// unsigned int
        public uint padding;

        /// unsigned int
        public uint actualHeight;

        /// unsigned int
        public uint packetsLost;

        /// unsigned int
        public uint packetsResend;

        /// unsigned __int64
        public ulong blockId;

        /// unsigned short
        public ushort channel;

        /// unsigned short
        public ushort flagExt;

        /// unsigned int
        public uint reserved1;
    }

    /// <summary>
    /// Sequential layout of six uints, 24 bytes; the 64-bit block id and timestamp are split into
    /// high and low halves, so full value = (high &lt;&lt; 32) | low.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct EVENT_ITEM
    {

        /// unsigned int
        public uint eventId;

        /// unsigned int
        public uint channelIndex;

        /// unsigned int
        public uint blockIdHigh;

        /// unsigned int
        public uint blockIdLow;

        /// unsigned int
        public uint timeStampHigh;

        /// unsigned int
        public uint timeStampLow;
    }

    /// <summary>
    /// Each element occupies exactly 256 bytes with no padding, the same size as the string buffers
    /// used in Node.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct ENUMARRAY
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)]
        public byte[] entry;
    }
}
