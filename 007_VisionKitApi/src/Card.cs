/*
 * Wraps functions exported by VisionKitApi.dll in two classes. CardManager makes library-wide
 * calls: it reads the version string, counts cards or cameras, copies a name into a caller's byte
 * buffer by index, and turns a name into a native pointer that it wraps in a Card or Camera. Each
 * Card stores one such pointer and passes it as the first argument to every native call it makes.
 * Those calls read and write named features by type, run feature commands, reach the card's
 * cameras and release the card. Most methods return the native int status unchanged, and results
 * come back through ref parameters.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace VisionKitApi
{
//************************************ CardManager *************************************
    public class CardManager
    {
        /// <summary>
        /// This import is public, unlike the others, so callers can get the raw pointer as well as
        /// the string copy made by VkCpGetVersion. Every import in this file uses the Cdecl
        /// convention, in which the caller clears the stack.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr VkGetVersion();

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkEnumCard(Device_Type deviceType);

        /// <summary>
        /// A ref byte parameter marshals as the address of that one byte. Callers pass the first
        /// element of their own array, and the native code writes up to CardNameLength bytes
        /// starting there.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetCardName(int CardIdx, ref byte pcCardName, int CardNameLength);

        /// <summary>
        /// The string is marshaled with the default character set as a NUL-terminated copy that
        /// lasts only for the call.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr VkGetCard(string pcCardName);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkDeviceRelease();

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkEnumCameraByType(int device_type);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetCameraNameByIndex(int cameraIdx, ref byte pcCameraName, int CameraNameLength);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr VkGetCameraByName(string pcCameraName);

        /// <summary>
        /// Copies the native text up to its first NUL into a managed string. PtrToStringAnsi
        /// returns null for a zero pointer, and nothing here frees the native memory.
        /// </summary>
        public string VkCpGetVersion()
        {
            IntPtr pStr = VkGetVersion();
            return Marshal.PtrToStringAnsi(pStr);
        }

        public int VkCpEnumCard(Device_Type deviceType)
        {
            return VkEnumCard(deviceType);
        }

        /// <summary>
        /// The ref is forwarded as is, so the native code writes straight into the caller's array.
        /// The buffer and its length are the caller's to keep in agreement.
        /// </summary>
        public int VkCpGetCardName(int CardIdx, ref byte pcCardName, int CardNameLength)
        {
            return VkGetCardName(CardIdx, ref pcCardName, CardNameLength);
        }

        /// <summary>
        /// The pointer is wrapped without any check, so a zero pointer still yields a Card, and its
        /// calls pass zero to the library.
        /// </summary>
        public Card VkCpGetCard(string pcCardName)
        {
            return new Card(VkGetCard(pcCardName));
        }

        public int VkCpDeviceRelease()
        {
            return VkDeviceRelease();
        }

        public int VkCpEnumCameraByType(int device_type)
        {
            return VkEnumCameraByType(device_type);
        }

        public int VkCpGetCameraNameByIndex(int cameraIdx, ref byte pcCameraName, int CameraNameLength)
        {
            return VkGetCameraNameByIndex(cameraIdx, ref pcCameraName, CameraNameLength);
        }

        /// <summary>
        /// Same as VkCpGetCard, except the pointer goes into a Camera.
        /// </summary>
        public Camera VkCpGetCameraByName(string pcCameraName)
        {
            return new Camera(VkGetCameraByName(pcCameraName));
        }
    }

//************************************** Card ******************************************

    public class Card
    {
        /// <summary>
        /// Set once by the constructor and read by each instance method. Nothing in this class
        /// changes or clears it.
        /// </summary>
        private IntPtr m_card;

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetCardType(IntPtr cardHandle);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkEnumCamera(IntPtr cardHandle);

        /// <summary>
        /// The same buffer rules as VkGetCardName apply, but the index is counted within this card.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetCameraName(IntPtr CardHandle, int CameraIdx, ref byte pcCameraName, int CameraNameLength);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr VkGetCamera(IntPtr CardHandle, string pcCameraName);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern void VkCardRelease(IntPtr CardHandle);

        /// <summary>
        /// FEATURETYPEINFO is passed by reference, so the native side fills in the caller's struct.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureInfo(IntPtr CardHandle, string featureName, ref FEATURETYPEINFO featureType);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureType(IntPtr CardHandle, string featureName, ref ulong type);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureAccessMode(IntPtr CardHandle, string featureName, ref ulong accessMode);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureIntRange(IntPtr CardHandle, string featureName, ref ulong min, ref ulong max);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureIntStep(IntPtr CardHandle, string featureName, ref ulong step);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureInt(IntPtr CardHandle, string featureName, ref ulong featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetFeatureInt(IntPtr CardHandle, string featureName, ulong featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureBoolean(IntPtr CardHandle, string featureName, ref uint featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetFeatureBoolean(IntPtr CardHandle, string featureName, uint featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureDoubleRange(IntPtr CardHandle, string featureName, ref double min, ref double max);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureDoubleStep(IntPtr CardHandle, string featureName, ref double step);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureDouble(IntPtr CardHandle, string featureName, ref double featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetFeatureDouble(IntPtr CardHandle, string featureName, double featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureMaxLengthString(IntPtr CardHandle, string featureName, ref ulong length);

        /// <summary>
        /// No capacity is passed, so the caller's array is the only bound on what is written.
        /// VkGetFeatureMaxLengthString reports a length for the same feature name.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureString(IntPtr CardHandle, string featureName, ref byte featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetFeatureString(IntPtr CardHandle, string featureName, string featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureEnum(IntPtr CardHandle, string featureName, ref uint featureValue);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkSetFeatureEnum(IntPtr CardHandle, string featureName, uint featureValue);

        /// <summary>
        /// With IntPtr.Zero as the buffer, VkCpGetCardFeatureEnumArray uses this call only to learn
        /// the count. On the second call, the count is both input and output.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkGetFeatureEnumArray(IntPtr CardHandle, string featureName, IntPtr Enumarray, ref int enumCount);

        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int VkExecuteFeatureCommand(IntPtr CardHandle, string featureName);

        public Card(IntPtr card)
        {
            m_card = card;
        }

        public int VkCpGetCardType()
        {
            return VkGetCardType(m_card);
        }

        public int VkCpEnumCamera()
        {
            return VkEnumCamera(m_card);
        }

        public int VkCpGetCameraName(int CameraIdx, ref byte pcCameraName, int CameraNameLength)
        {
            return VkGetCameraName(m_card, CameraIdx, ref pcCameraName, CameraNameLength);
        }

        public Camera VkCpGetCamera(string pcCameraName)
        {
            return new Camera(VkGetCamera(m_card, pcCameraName));
        }

        /// <summary>
        /// Releases the native card. m_card keeps its value afterwards, so any later call on this
        /// object passes the same pointer again.
        /// </summary>
        public void VkCpCardRelease()
        {
            VkCardRelease(m_card);
        }

        /// <summary>
        /// The ref struct is handed through to the native call, which fills in the caller's copy
        /// directly.
        /// </summary>
        public int VkGetCpCardFeatureInfo(string featureName, ref FEATURETYPEINFO featureType)
        {
            return VkGetFeatureInfo(m_card, featureName, ref featureType);
        }

        public int VkCpGetCardFeatureType(string featureName, ref ulong type)
        {
            return VkGetFeatureType(m_card, featureName, ref type);
        }

        public int VkCpGetCardFeatureAccessMode(string featureName, ref ulong accessMode)
        {
            return VkGetFeatureAccessMode(m_card, featureName, ref accessMode);
        }

        public int VkCpGetCardFeatureIntRange(string featureName, ref ulong min, ref ulong max)
        {
            return VkGetFeatureIntRange(m_card, featureName, ref min, ref max);
        }

        public int VkCpGetCardFeatureIntStep(string featureName, ref ulong step)
        {
            return VkGetFeatureIntStep(m_card, featureName, ref step);
        }

        public int VkCpCardGetFeatureInt(string featureName, ref ulong featureValue)
        {
            return VkGetFeatureInt(m_card, featureName, ref featureValue);
        }

        /// <summary>
        /// The value goes out as a 64-bit unsigned integer. Range and step are reported separately
        /// by the two methods above and are not checked here.
        /// </summary>
        public int VkCpCardSetFeatureInt(string featureName, ulong featureValue)
        {
            return VkSetFeatureInt(m_card, featureName, featureValue);
        }

        public int VkCpCardGetFeatureBoolean(string featureName, ref uint featureValue)
        {
            return VkGetFeatureBoolean(m_card, featureName, ref featureValue);
        }

        /// <summary>
        /// The flag travels as a uint rather than a bool. Which values the library accepts is
        /// decided on the native side.
        /// </summary>
        public int VkCpCardSetFeatureBoolean(string featureName, uint featureValue)
        {
            return VkSetFeatureBoolean(m_card, featureName, featureValue);
        }

        public int VkCpCardGetFeatureDoubleRange(string featureName, ref double min, ref double max)
        {
            return VkGetFeatureDoubleRange(m_card, featureName, ref min, ref max);
        }

        public int VkCpCardGetFeatureDoubleStep(string featureName, ref double step)
        {
            return VkGetFeatureDoubleStep(m_card, featureName, ref step);
        }

        public int VkCpCardGetFeatureDouble(string featureName, ref double featureValue)
        {
            return VkGetFeatureDouble(m_card, featureName, ref featureValue);
        }

        public int VkCpCardSetFeatureDouble(string featureName, double featureValue)
        {
            return VkSetFeatureDouble(m_card, featureName, featureValue);
        }

        public int VkCpCardGetFeatureMaxLengthString(string featureName, ref ulong length)
        {
            return VkGetFeatureMaxLengthString(m_card, featureName, ref length);
        }

        /// <summary>
        /// The caller passes the first element of a byte array large enough for the feature's text.
        /// Sizing it from VkCpCardGetFeatureMaxLengthString is the only bound available through
        /// this class.
        /// </summary>
        public int VkCpCardGetFeatureString(string featureName, ref byte featureValue)
        {
            return VkGetFeatureString(m_card, featureName, ref featureValue);
        }

        /// <summary>
        /// The managed string is marshaled to a NUL-terminated copy for the duration of the call.
        /// </summary>
        public int VkCpCardSetFeatureString(string featureName, string featureValue)
        {
            return VkSetFeatureString(m_card, featureName, featureValue);
        }

        public int VkCpCardGetFeatureEnum(string featureName, ref uint featureValue)
        {
            return VkGetFeatureEnum(m_card, featureName, ref featureValue);
        }

        public int VkCpCardSetFeatureEnum(string featureName, uint featureValue)
        {
            return VkSetFeatureEnum(m_card, featureName, featureValue);
        }

        /// <summary>
        /// Makes two native calls: one to get the count and one to fill an unmanaged block. It then
        /// copies each entry into a managed struct and decodes its bytes into Enumarray.
        /// </summary>
        public int VkCpGetCardFeatureEnumArray(string featureName, string[] Enumarray, ref int enumCount)
        {
            // Starting at zero with a null buffer asks the library only for the entry count, which
            // it writes back into count.
            int count = 0;
            int bRet = VkGetFeatureEnumArray(m_card, featureName, IntPtr.Zero, ref count);
            // A managed array of ENUMARRAY values, kept only for the loop below.
            ENUMARRAY[] EnumItemArray = new ENUMARRAY[count];
            // The block holds one native-layout ENUMARRAY for each entry. For example, with a
            // struct size of S and a count of 3, it is 3*S bytes long.
            IntPtr pBuffer = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(ENUMARRAY)) * count);

            // The second call fills the buffer. It takes count, the capacity the block was sized
            // for, and the caller receives in enumCount what the library writes back.
            bRet = VkGetFeatureEnumArray(m_card, featureName, pBuffer, ref count);
            enumCount = count;
            // The loop runs to that count. The caller's Enumarray must hold at least that many
            // slots or the indexer throws.
            try
            {
                for (int i = 0; i < count; i++)
                {
                    // Entry i starts at i times the struct size past the block's start, so with
                    // size S entry 2 is at pBuffer+2S. Adding as Int64 keeps a 64-bit address
                    // whole.
                    IntPtr pNode = new IntPtr(pBuffer.ToInt64() + i * Marshal.SizeOf(typeof(ENUMARRAY)));
                    // Copies the native bytes of one entry into a new managed struct, laid out by
                    // ENUMARRAY's marshaling rules.
                    EnumItemArray[i] = (ENUMARRAY)Marshal.PtrToStructure(pNode, typeof(ENUMARRAY));
                    // The whole entry byte array is decoded with the system ANSI code page, and the NUL
                    // padding after the text is trimmed.
                    Enumarray[i] = Encoding.Default.GetString(EnumItemArray[i].entry, 0, EnumItemArray[i].entry.Length).TrimEnd('\0');
                }
            }
            finally
            {
                // The block comes from AllocHGlobal and must be released with FreeHGlobal, even
                // when the loop above throws.
                Marshal.FreeHGlobal(pBuffer);
            }
            // Returns the status of the filling call. The status from the count query is not
            // returned.
            return bRet;
        }

        public int VkCpCardExecuteFeatureCommand(string featureName)
        {
            return VkExecuteFeatureCommand(m_card, featureName);
        }
    }
}
