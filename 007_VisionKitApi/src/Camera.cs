/*
 * Wraps a native camera library: each Camera holds one native camera handle and forwards
 * connection, grab, queue, configuration and feature calls to the library, mostly passing its
 * integer status back unchanged. Frames pushed by the library arrive at one shared static
 * callback, ImageCallBack. It reads back the context block that VkCpStartGrab copied into
 * unmanaged memory, finds the delegate that VkCpCallBackRegister stored for that camera and
 * channel, and hands it a new Image. A callback consumer therefore registers a delegate for a
 * channel and then starts the grab. Image wraps a 32-bit native image handle, and its processing
 * calls return further Image wrappers.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;//操作文本类
using System;

namespace VisionKitApi
{
    /// <summary>
    /// Every call passes m_camera as the native handle, but the callback tables are static and
    /// keyed by that handle, so two Camera objects built on the same handle share their registered
    /// delegates.
    /// </summary>
    public  class Camera
    {
        /// <summary>
        /// Set once in the constructor and passed as the first argument to every camera and feature
        /// import.
        /// </summary>
        private IntPtr m_camera;
        /// <summary>
        /// Position of this instance in construction order, taken from cameraCnt; the first Camera
        /// built gets 1.
        /// </summary>
        private int cameraNum;
        /// <summary>
        /// VkCpStartGrab copies this layout into unmanaged memory and ImageCallBack reads it back
        /// with PtrToStructure, so both sides must use this exact layout. camera and channel select
        /// the delegate, and context is the caller's pointer passed through to it.
        /// </summary>
        private struct contextA
        {
            public IntPtr camera;
            public UInt32 channel;
            public IntPtr context;
        }

        /// <summary>
        /// Delegate supplied by callers; it receives the wrapped frame and the context pointer
        /// given to VkCpStartGrab for that channel.
        /// </summary>
        public delegate void CallbackFunction(Image image, IntPtr context);
        /// <summary>
        /// Outer key is the native camera handle and inner key is the channel. Registration,
        /// release and the frame callback all lock this dictionary object before touching either
        /// level.
        /// </summary>
        private static Dictionary<IntPtr, Dictionary<UInt32, CallbackFunction>> dicCallBack = new Dictionary<IntPtr, Dictionary<UInt32, CallbackFunction>>();
        /// <summary>
        /// Holds the disconnect delegate passed to VkCpConnectCamera for each handle, so it is not
        /// collected while the native side may call it.
        /// </summary>
        private static Dictionary<IntPtr, DisConnectCallbackFunc> dicDisconnectCallBack = new Dictionary<IntPtr, DisConnectCallbackFunc>();
        /// <summary>
        /// The one native callback given to VkRegisterCallBack for every camera and channel;
        /// because it is a static field, it stays reachable for the life of the process.
        /// </summary>
        private static CallbackFunc _callBack = new CallbackFunc(ImageCallBack);
        /// <summary>
        /// Incremented on each construction and never decremented, so numbers are not reused after
        /// a camera is released.
        /// </summary>
        private static int cameraCnt = 0;
        /// <summary>
        /// Unmanaged context blocks owned by this instance, at most one per channel; VkCpStartGrab
        /// adds or replaces them and VkCpStopGrab frees them.
        /// </summary>
        private Dictionary<UInt32, IntPtr> grabContexts = new Dictionary<UInt32, IntPtr>();
        /// <summary>
        /// Holds only the latest delegate given to VkCpStartMsgMonitor; VkCpStopMsgMonitor leaves
        /// it set.
        /// </summary>
        private MsgCallbackFunc msgCallBack;

        #region camera 导入dll
        /// <summary>
        /// All imports use the Cdecl convention, and their string parameters use default DllImport
        /// marshaling, which is ANSI.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern int VkGetCameraType(IntPtr camera);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkConnectCamera(IntPtr camera, DisConnectCallbackFunc func, IntPtr context);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkIsConnected(IntPtr camera);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkDisconnectCamera(IntPtr camera);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkStartMsgMonitor(IntPtr camera, MsgCallbackFunc func, IntPtr context);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkStopMsgMonitor(IntPtr camera);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkRegisterCallBack(IntPtr camera, UInt32 channel, CallbackFunc func);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkUnfullyFrameIsUse(IntPtr camera, UInt32 isUsed);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSupportVariableFrame(IntPtr camera, UInt32 isSupport);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkStartGrab(IntPtr camera, UInt32 timeout, UInt32 channel, IntPtr context);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkStopGrab(IntPtr camera, UInt32 channel);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkIsGrabbing(IntPtr camera);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkMemoryPoolInit(IntPtr camera, UInt32 count, POOL_TYPE poolType);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSetGrabMode(IntPtr camera, GRAB_MODE grabMode);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSetQueueLength(IntPtr camera, UInt32 channel, UInt32 length);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkClearQueue(IntPtr camera, UInt32 channel);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetOneFrame(IntPtr camera, UInt32 channel, UInt32 timeout, ref UInt32 pImage);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern void VkGetCameraMac(IntPtr camera, ref UInt64 mac);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetCameraStatistics(IntPtr camera, ref STATISTICS statisticsInfo);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern UInt32 VkSnapImage(IntPtr camera, UInt32 timeout, UInt32 channel);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern void VkCameraRelease(IntPtr camera);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkConfigSave(IntPtr camera, string featureName);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkConfigLoad(IntPtr camera, string featureName);
        #endregion
        #region feature 
        /// <summary>
        /// Feature calls address a camera setting by its name string and report results through ref
        /// arguments.
        /// </summary>
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureInfo(IntPtr camera, string featureName, ref FEATURETYPEINFO featureType);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureType(IntPtr camera, string featureName, ref UInt64 type);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureAccessMode(IntPtr camera, string featureName, ref UInt64 accessMode);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureIntRange(IntPtr camera, string featureName, ref UInt64 min, ref UInt64 max);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureIntStep(IntPtr camera, string featureName, ref UInt64 step);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureInt(IntPtr camera, string featureName, ref UInt64 featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSetFeatureInt(IntPtr camera, string featureName, UInt64 featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureBoolean(IntPtr camera, string featureName, ref UInt32 featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSetFeatureBoolean(IntPtr camera, string featureName, UInt32 featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureDoubleRange(IntPtr camera, string featureName, ref Double min, ref Double max);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureDoubleStep(IntPtr camera, string featureName, ref Double step);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureDouble(IntPtr camera, string featureName, ref Double featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSetFeatureDouble(IntPtr camera, string featureName, Double featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureMaxLengthString(IntPtr camera, string featureName, ref UInt64 length);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureString(IntPtr camera, string featureName, ref byte featureValue );
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSetFeatureString(IntPtr camera, string featureName, string featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureEnum(IntPtr camera, string featureName, ref byte featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSetFeatureEnum(IntPtr camera, string featureName, string featureValue);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetFeatureEnumArray(IntPtr camera, string featureName, IntPtr Enumarray, ref Int32 enumCount);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkExecuteFeatureCommand(IntPtr camera, string featureName);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkSetMaxBaudrateDownXmlSupport(IntPtr camera, UInt32 isSupport);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern IntPtr VkGetRootNode(IntPtr camera);
        #endregion

        /// <summary>
        /// Entry point for every frame from the native side, on whatever thread the library calls
        /// it from. The context must be a block still held in some Camera's grabContexts, because
        /// PtrToStructure reads it directly. A line is written to the console for each frame.
        /// </summary>
        private static void ImageCallBack(UInt32 image, IntPtr context)
        {
            Image img = new Image(image);
            Console.WriteLine("imageCallback");
            // Copies the camera, channel and user context out of the block allocated in
            // VkCpStartGrab.
            contextA cu = (contextA)Marshal.PtrToStructure(context, typeof(contextA));
            // A frame for a camera or channel with no registered delegate is dropped silently
            // after its Image wrapper is built; after VkCpCameraRelease removes a camera's entry,
            // late frames for it land here too. The delegate is looked up under the lock that
            // registration and release take, and called outside it.
            CallbackFunction func = null;
            lock (dicCallBack)
            {
                if (dicCallBack.ContainsKey(cu.camera))
                {
                    dicCallBack[cu.camera].TryGetValue(cu.channel, out func);
                }
            }
            // Called after the lock is released, so a slow handler does not block registration or
            // release on other threads.
            func?.Invoke(img, cu.context);
        }

        /// <summary>
        /// Wraps an existing native handle without connecting or otherwise calling the library.
        /// </summary>
        public Camera(IntPtr camera)
        {
            ++cameraCnt;
            cameraNum = cameraCnt;
            m_camera = camera;
        }
        public int VkCpGetCameraType()
        {
            return VkGetCameraType(m_camera);
        }
        public int VkCpSetMaxBaudrateDownXmlSupport(UInt32 isMax)
        {
            return VkSetMaxBaudrateDownXmlSupport(m_camera, isMax);
        }
        /// <summary>
        /// The delegate is stored before the native call and replaces any earlier one for this
        /// handle. This class never removes the entry, even if the connect fails.
        /// </summary>
        public int VkCpConnectCamera(DisConnectCallbackFunc callback, IntPtr context)
        {
            lock (dicDisconnectCallBack)
                dicDisconnectCallBack[m_camera] = callback;
            return VkConnectCamera(m_camera, callback, context);
        }
        /// <summary>
        /// A native status of 0 means connected; any other value, including an error code, reads as
        /// false.
        /// </summary>
        public bool VkCpIsConnected()
        {
            Int32 result = VkIsConnected(m_camera);
            if(result == 0)
            {
                return true;
            }
            else            
                return false;
        }

        /// <summary>
        /// Disconnecting leaves registered delegates and grab context blocks in place.
        /// </summary>
        public int VkCpDisconnectCamera()
        {
            return VkDisconnectCamera(m_camera);
        }
        public int VkCpStartMsgMonitor(MsgCallbackFunc func, IntPtr context)
        {
            // Kept so the delegate is not collected while the native side may call it.
            msgCallBack = func;
            return VkStartMsgMonitor(m_camera, func, context);
        }
        public int VkCpStopMsgMonitor()
        {
            return VkStopMsgMonitor(m_camera);
        }
        /// <summary>
        /// Stores the managed delegate first, then registers the shared _callBack for this channel.
        /// The native registration carries no context; routing relies on the block passed to
        /// VkCpStartGrab. The stored delegate remains even if the native call returns an error.
        /// </summary>
        public int VkCpCallBackRegister(UInt32 channel, CallbackFunction func)
        {
            lock (dicCallBack)
            {
                if (dicCallBack.ContainsKey(m_camera))
                {
                    // A second registration for the same camera and channel replaces the first
                    // delegate.
                    dicCallBack[m_camera][channel] = func;
                }
                else
                {
                    // The first registration for a camera creates its inner channel table.
                    Dictionary<UInt32, CallbackFunction> tmp = new Dictionary<uint, CallbackFunction>();
                    tmp.Add(channel, func);
                    dicCallBack.Add(m_camera, tmp);
                }
            }

            // Returns the native status of the registration alone; the table update above has
            // already happened.
            return VkRegisterCallBack(m_camera, channel, _callBack);
        }
        public int VkCpUnfullyFrameIsUse(UInt32 isUsed)
        {
            return VkUnfullyFrameIsUse(m_camera, isUsed);
        }
        public int VkCpSupportVariableFrame(UInt32 isSupport)
        {
            return VkSupportVariableFrame(m_camera, isSupport);
        }
        /// <summary>
        /// VkStartGrab takes timeout before channel, the reverse of this method's parameter order.
        /// </summary>
        public int VkCpStartGrab(UInt32 channel, UInt32 timeout, IntPtr context)
        {
            contextA cu;
            cu.camera = m_camera;
            cu.channel = channel;
            cu.context = context;

            // The context block is copied into unmanaged memory because the native library hands
            // it back to ImageCallBack on another call; it must outlive the grab, so it is kept
            // per channel and freed once that channel's grab has stopped.
            Int32 size = Marshal.SizeOf(cu);
            IntPtr ptr = Marshal.AllocHGlobal(size);
            Marshal.StructureToPtr(cu, ptr, true);
            // Status 0 means the grab started. For any other status the block is freed at once,
            // because the library holds no reference to it.
            int ret = VkStartGrab(m_camera, timeout, channel, ptr);
            IntPtr old;
            if (ret != 0)
                Marshal.FreeHGlobal(ptr);
            else
            {
                // A grab that ended without VkCpStopGrab (a lost connection) left its block here.
                if (grabContexts.TryGetValue(channel, out old))
                    Marshal.FreeHGlobal(old);
                grabContexts[channel] = ptr;
            }
            return ret;
        }
        /// <summary>
        /// Frees the channel's context block only when the stop succeeds. A failed stop keeps the
        /// block, since frames may still arrive carrying its address.
        /// </summary>
        public int VkCpStopGrab(UInt32 channel)
        {
            int ret = VkStopGrab(m_camera, channel);
            IntPtr ptr;
            // A stop on a channel with no stored block, for example one started elsewhere, returns
            // the native status and frees nothing.
            if (ret == 0 && grabContexts.TryGetValue(channel, out ptr))
            {
                Marshal.FreeHGlobal(ptr);
                grabContexts.Remove(channel);
            }
            return ret;
        }
        /// <summary>
        /// Same mapping as VkCpIsConnected: only 0 yields true.
        /// </summary>
        public bool VkCpIsGrabbing()
        {
            Int32 result = VkIsGrabbing(m_camera);
            if (result == 0) return true;
            else return false;
        }
        public int VkCpMemoryPoolInit(UInt32 count, POOL_TYPE poolType)
        {
            return VkMemoryPoolInit(m_camera, count, poolType);
        }
        public int VkCpSetGrabMode(GRAB_MODE grabMode)
        {
            return VkSetGrabMode(m_camera, grabMode);
        }
        public int VkCpSetQueueLength(UInt32 channel, UInt32 length)
        {
            return VkSetQueueLength(m_camera, channel, length);
        }
        public int VkCpClearQueue(UInt32 channel)
        {
            return VkClearQueue(m_camera, channel);
        }
        /// <param name="timeout">等待接受一帧图像的超时时间，单位毫秒</param>
        /// <param name="pImage">输出参数，成功时返回图像指针</param>
        public int VkCpGetOneFrame(UInt32 channel, UInt32 timeout, ref Image pImage)
        {
            // retImage starts at 0 and stays 0 if the library gives no frame. pImage is then left
            // holding whatever the caller passed in, whatever the returned status.
            UInt32 retImage = 0;
            int ret = VkGetOneFrame(m_camera, channel, timeout, ref retImage);
            if (retImage != 0)
                pImage = new Image(retImage);
            return ret;
        }
        public void VkCpGetCameraMac(ref UInt64 mac)
        {
            VkGetCameraMac(m_camera, ref mac);
        }
        public int VkCpGetCameraStatistics(ref STATISTICS statisticsInfo)
        {
            return VkGetCameraStatistics(m_camera, ref statisticsInfo);
        }
        /// <summary>
        /// A 0 handle yields null, so callers must check the result before use.
        /// </summary>
        public Image VkCpSnapImage(UInt32 channel, UInt32 timeout)
        {
            UInt32  image = VkSnapImage(m_camera, timeout, channel);//返回的值需要free
            if (image != 0)
            {
                return new Image(image);
            }
            else
                return null;
        }
        /// <summary>
        /// The delegate table entry is cleared before the native release, so frames arriving
        /// afterwards find no handler. Blocks in grabContexts and the disconnect delegate entry are
        /// left as they are.
        /// </summary>
        public void VkCpCameraRelease()
        {
            lock (dicCallBack)
            {
                if (dicCallBack.ContainsKey(m_camera))
                {
                    // Removes every channel's delegate for this camera at once.
                    dicCallBack.Remove(m_camera);
                }
            }
            VkCameraRelease(m_camera);
        }
        /// <summary>
        /// The file name is passed as the import's featureName argument.
        /// </summary>
        public int VkCpConfigSave(string cfgFileName)
        {
            return VkConfigSave(m_camera, cfgFileName);
        }
        public int VkCpConfigLoad(string cfgFileName)
        {
            return VkConfigLoad(m_camera, cfgFileName);
        }
        /// <summary>
        /// This and the feature wrappers below pass m_camera plus the caller's arguments straight
        /// through and return the native status.
        /// </summary>
        public int VkCpGetFeatureInfo(string featureName, ref FEATURETYPEINFO featureType)
        {
            return VkGetFeatureInfo(m_camera, featureName, ref featureType);
        }
        public int VkCpGetFeatureType(string featureName, ref UInt64 type)
        {
            return VkGetFeatureType(m_camera, featureName, ref type);
        }
        public int VkCpGetFeatureAccessMode(string featureName, ref UInt64 accessMode)
        {
            return VkGetFeatureAccessMode(m_camera, featureName, ref accessMode);
        }
        public int VkCpGetFeatureIntRange(string featureName, ref UInt64 min, ref UInt64 max)
        {
            return VkGetFeatureIntRange(m_camera, featureName, ref min, ref max);
        }
        public int VkCpGetFeatureIntStep(string featureName, ref UInt64 step)
        {
            return VkGetFeatureIntStep(m_camera, featureName, ref step);
        }
        public int VkCpGetFeatureInt(string featureName, ref UInt64 featureValue)
        {
            return VkGetFeatureInt(m_camera, featureName, ref featureValue);
        }
        public int VkCpSetFeatureInt(string featureName, UInt64 featureValue)
        {
            return VkSetFeatureInt(m_camera, featureName, featureValue);
        }

        public int VkCpGetFeatureBoolean(string featureName, ref UInt32 featureValue)
        {
            return VkGetFeatureBoolean(m_camera, featureName, ref featureValue);
        }
        public int VkCpSetFeatureBoolean(string featureName, UInt32 featureValue)
        {
            return VkSetFeatureBoolean(m_camera, featureName, featureValue);
        }
        public int VkCpGetFeatureDoubleRange(string featureName, ref Double min, ref Double max)
        {
            return VkGetFeatureDoubleRange(m_camera, featureName, ref min, ref max);
        }
        public int VkCpGetFeatureDoubleStep(string featureName, ref Double step)
        {
            return VkGetFeatureDoubleStep(m_camera, featureName, ref step);
        }
        public int VkCpGetFeatureDouble(string featureName, ref Double featureValue)
        {
            return VkGetFeatureDouble(m_camera, featureName, ref featureValue);
        }
        public int VkCpSetFeatureDouble(string featureName, Double featureValue)
        {
            return VkSetFeatureDouble(m_camera, featureName, featureValue);
        }
        public int VkCpGetFeatureMaxLengthString(string featureName, ref UInt64 length)
        {
            return VkGetFeatureMaxLengthString(m_camera, featureName, ref length);
        }
        /// <summary>
        /// Forwards the caller's byte reference as is, so the buffer rules on VkGetFeatureString
        /// apply here.
        /// </summary>
        public int VkCpGetFeatureString(string featureName, ref byte featureValue)
        {
            return VkGetFeatureString(m_camera, featureName, ref featureValue);
        }
        public int VkCpSetFeatureString(string featureName, string featureValue)
        {
            return VkSetFeatureString(m_camera, featureName, featureValue);
        }
        /// <summary>
        /// Same buffer convention as VkCpGetFeatureString: ref to element 0 of a byte array the
        /// library writes into.
        /// </summary>
        public int VkCpGetFeatureEnum(string featureName, ref byte featureValue)
        {
            return VkGetFeatureEnum(m_camera, featureName, ref featureValue);
        }
        public int VkCpSetFeatureEnum(string featureName, string featureValue)
        {
            return VkSetFeatureEnum(m_camera, featureName, featureValue);
        }
        /// <summary>
        /// Two-pass query: the first call with a null buffer only reports the entry count, and the
        /// second fills a buffer sized for that count, which comes back in enumCount. Enumarray
        /// must hold at least that many elements or the copy loop throws.
        /// </summary>
        public int VkCpGetCameraFeatureEnumArray(string featureName, string[] Enumarray, ref Int32 enumCount)
        {
            // If the first pass reports 0 entries, both buffers are empty, the copy loop does not
            // run, and enumCount is set to 0.
            Int32 entryNum = 0;
            int ret = 0;
            //第一次检测获得枚举值实际数目
            ret = VkGetFeatureEnumArray(m_camera, featureName, IntPtr.Zero, ref entryNum);
            ENUMARRAY[] enumarray = new ENUMARRAY[entryNum];
            // One contiguous unmanaged block holds entryNum native ENUMARRAY records back to back.
            IntPtr majorPtr = Marshal.AllocHGlobal(entryNum * Marshal.SizeOf(typeof(ENUMARRAY)));
            //第二次获取枚举值信息
            ret = VkGetFeatureEnumArray(m_camera, featureName, majorPtr, ref entryNum);
            // The count comes from the second call, since the library may update entryNum when it
            // fills the buffer.
            enumCount = entryNum;
            try
            {
                for (int i = 0; i < entryNum; i++)
                {
                    // Entry i lies i record sizes past the base address. With three entries of
                    // size S, the third starts at base + 2S. ToInt64 keeps the sum correct for
                    // 64-bit addresses.
                    IntPtr ptempHead = new IntPtr(majorPtr.ToInt64() + i * Marshal.SizeOf(typeof(ENUMARRAY)));
                    enumarray[i] = (ENUMARRAY)Marshal.PtrToStructure(ptempHead, typeof(ENUMARRAY));
                    // Each entry's bytes are decoded with the system's default ANSI code page, and the
                    // NUL padding of the fixed-size field is trimmed.
                    Enumarray[i] = Encoding.Default.GetString(enumarray[i].entry).TrimEnd('\0');
                }
            }
            finally
            {
                // Freed in finally, so a loop exception such as an undersized Enumarray still
                // releases the block.
                Marshal.FreeHGlobal(majorPtr);
            }
            // Only the second call's status is returned; the first call's value is overwritten
            // before it is checked.
            return ret;
        }
        public int VkCpExecuteFeatureCommand(string featureName)
        {
            return VkExecuteFeatureCommand(m_camera, featureName);
        }
        public Node VkCpGetRootNode()
        {
            // The root node handle is wrapped as returned, with no zero check here.
            return new Node(VkGetRootNode(m_camera));
        }
    }

    /// <summary>
    /// Each Image holds one native image handle. The processing methods return new handles as
    /// separate Image objects, and each object has its own VkCpImageRelease.
    /// </summary>
    public  class Image
    {
        #region image 导入dll
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetImageInfo(UInt32 image, ref IMAGEINFO imageInfo);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern IntPtr VkGetImageBuff(UInt32 Image);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern UInt32 VkUnpack2Image8(UInt32 Image);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern UInt32 VkAreaBayerRGDecode(UInt32 Image);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern UInt32 VkLineBayerRGDecode(Int32 isMirror, UInt32 Image);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern UInt32 VkBinning2X1(UInt32 Image);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern UInt32 VkBinning2X2(UInt32 Image);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern Int32 VkGetBuffNeed(UInt32 Image);
        [DllImport("VisionKitApi.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern void VkImageRelease(UInt32 Image);
        #endregion
        /// <summary>
        /// The Camera methods treat a 0 handle as no image; the Image methods pass it to the
        /// library unchecked.
        /// </summary>
        private uint m_image;
        #region image 导入dll
        public Image(UInt32 image)
        {
            m_image = image;
        }
        public int VkCpGetImageInfo(ref IMAGEINFO imageInfo)
        {
            return VkGetImageInfo(m_image, ref imageInfo);
        }
        /// <summary>
        /// Returns the native pointer as is; no managed copy is made here.
        /// </summary>
        public IntPtr VkCpGetImageBuff()
        {
            return VkGetImageBuff(m_image);
        }
        public int VkCpGetBuffNeed()
        {
            return VkGetBuffNeed(m_image);
        }
        /// <summary>
        /// This and VkCpAreaBayerRGDecode turn a 0 result into null, while the line decode and
        /// binning methods below wrap any result, 0 included.
        /// </summary>
        public Image VkCpUnpack2Image8()
        {
            uint ret = VkUnpack2Image8(m_image);
            if (ret == 0) return null;
            else return new Image(ret);
        }
        public Image VkCpAreaBayerRGDecode()
        {
            uint ret = VkAreaBayerRGDecode(m_image);
            if (ret == 0) return null;
            else return new Image(ret);
        }
        public Image VkCpLineBayerRGDecode(bool isMirror)
        {
            // Convert.ToInt32 maps true to 1 and false to 0 for the native flag.
            int rMirror = Convert.ToInt32(isMirror);
            uint ret = VkLineBayerRGDecode(rMirror, m_image);
            // The new handle is wrapped without a zero check, unlike VkCpUnpack2Image8.
            return new Image(ret);
        }
        public Image VkCpBinning2X1()
        {
            uint ret = VkBinning2X1(m_image);
            // Result wrapped as returned; a 0 handle still produces a non-null Image.
            return new Image(ret);
        }
        public Image VkCpBinning2X2()
        {
            uint ret = VkBinning2X2(m_image);
            // Same as VkCpBinning2X1: no zero check before wrapping.
            return new Image(ret);
        }
        /// <summary>
        /// The wrapper keeps its handle value after release, so further calls on this object pass
        /// the released handle to the library.
        /// </summary>
        public void VkCpImageRelease()
        {
            VkImageRelease(m_image);
        }
        #endregion
    }
    
}
