/*
 * Drives one camera at a time through the VisionKitApi classes. A worker task enumerates cameras
 * into a name-keyed dictionary, and the list box selection picks the current camera. Connecting
 * registers a disconnect callback and an image callback. Grabbing, parameter reads and writes, and
 * config file save and load all act on that current camera. Both native callbacks get an unmanaged
 * block holding a tmpContext (the camera and this window's handle); the form allocates those
 * blocks and frees them on disconnect, stop, the disconnect callback or closing. Images go from
 * ImageCallback to imageProcessor, which raises ImageProcessed back into OnImageProcessed for
 * display. UpdateUI derives every enable state from the current camera's connected and grabbing
 * flags.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using VisionKitApi;
using System.Runtime.InteropServices;

namespace BasicDemo
{
    public partial class Form1 : Form
    {
        #region 字段与属性
        /// <summary>
        /// Built once in the constructor with this form. Its ImageProcessed event delivers the
        /// bitmap and statistics that OnImageProcessed shows.
        /// </summary>
        public readonly ImageProcessor imageProcessor; // 提取图像处理到独立类
        /// <summary>
        /// Set only by devListBox_SelectedIndexChanged, and reset to null by enumeration and by the
        /// disconnect callback. The callbacks compare it with the camera in their context to drop
        /// work for any other camera.
        /// </summary>
        private Camera _currentCamera;                // 当前相机
        /// <summary>
        /// Replaced as a whole on the UI thread once enumeration finishes. Its keys are the exact
        /// strings shown in devListBox, so selection maps back to a camera by name.
        /// </summary>
        private Dictionary<string, Camera> _deviceDic = new Dictionary<string, Camera>(); // 设备字典
        private CardManager _cardMgr = new CardManager(); // 相机管理
        /// <summary>
        /// SaveImageToFile takes width, height and format from this to build the image metadata and
        /// the default file name.
        /// </summary>
        public IMAGEINFO m_saveImgInfo;                  // 保存图像信息
        /// <summary>
        /// Byte count of valid data in m_saveImageBuf; zero makes SaveImageToFile report no data
        /// and return -1.
        /// </summary>
        public int m_saveImageLen;                       // 保存图像的长度
        /// <summary>
        /// Allocated as 512 * 1024 * 1024 = 536,870,912 bytes in the constructor and freed in
        /// Form1_FormClosing; SaveImageToFile treats IntPtr.Zero as no data.
        /// </summary>
        public IntPtr m_saveImageBuf = IntPtr.Zero;      // 保存图像的缓冲区
        /// <summary>
        /// True only while SaveImageToFile runs, which includes the whole time its file dialog is
        /// open.
        /// </summary>
        public bool m_isSaving = false;                  // 保存图像的标志
        /// <summary>
        /// Holds the tmpContext block passed to VkCpConnectCamera; it is stored only after a
        /// successful connect, and IntPtr.Zero means nothing is held.
        /// </summary>
        private IntPtr _connectContextPtr = IntPtr.Zero; // 断链上下文指针
        /// <summary>
        /// Holds the tmpContext block passed to VkCpStartGrab; it is stored only when the start
        /// succeeds.
        /// </summary>
        private IntPtr _grabContextPtr = IntPtr.Zero;    // 抓图上下文指针
        /// <summary>
        /// Kept in fields so the garbage collector cannot reclaim the delegates while native code
        /// holds their function pointers. Every connect passes the same instance.
        /// </summary>
        private DisConnectCallbackFunc _disconnectCallbackDelegate; // 断链回调委托
        /// <summary>
        /// Passed to VkCpCallBackRegister on each connect and kept alive by this field for the same
        /// reason.
        /// </summary>
        private Camera.CallbackFunction _imageCallbackDelegate;     // 图像回调委托
        // UI资源
        private const string tipText = "接收帧:{0}, 错误帧:{1}, 丢失帧:{2}, 丢失包:{3}, 重传包:{4}"; // 状态栏文本

        // 枚举完成事件
        private event Action EnumFinished;

        // 属性
        public Camera CurrentCamera => _currentCamera;
        #endregion

        #region 公共初始化
        /// <summary>
        /// Sets up the controls first, because every later line reads or writes them. Handlers and
        /// callback delegates are wired before any button can fire.
        /// </summary>
        public Form1()
        {
            InitializeComponent();
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.FormClosing += Form1_FormClosing;
            this.EnumFinished += OnEnumFinishedHandler;

            // The processor is created before its event is subscribed, so the handler is attached
            // before the first image can arrive.
            imageProcessor = new ImageProcessor(this);
            imageProcessor.ImageProcessed += OnImageProcessed;

            // Method group conversions create the delegates once here, rather than a new delegate
            // on each call.
            _disconnectCallbackDelegate = DisConnectCallback;
            _imageCallbackDelegate = ImageCallback;

            // 分配保存图像的缓冲区
            m_saveImageBuf = Marshal.AllocHGlobal(512 * 1024 * 1024);

            // 界面初始状态设置
            connectBtn.Enabled = false;
            // Only enumeration is usable at start. UpdateUI recomputes these states after each
            // connect, disconnect, grab change and enumeration.
            disconnectBtn.Enabled = false;
            imgCaptureGrp.Enabled = false;
            imgSaveGrp.Enabled = false;
            paramConfigGrp.Enabled = false;
            devStatusTip.Text = "Disconnected";
            // Shows all five counters as zero, in the same format UpdateStatistics later fills.
            imgLabelTip.Text = string.Format(tipText, 0, 0, 0, 0, 0);
        }
        #endregion

        #region 事件处理
        /// <summary>
        /// Each enumerated camera is disconnected if it is still connected and then released
        /// whether or not it was connected. The unmanaged blocks and the save buffer are freed
        /// after that.
        /// </summary>
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            // 先断开链接再释放相机资源
            foreach (var camera in _deviceDic.Values)
            {
                if (camera.VkCpIsConnected())
                {
                    camera.VkCpDisconnectCamera();
                }
                camera.VkCpCameraRelease();
            }
            // Emptied so no released camera can be reached through the dictionary afterwards.
            _deviceDic.Clear();

            // 释放非托管资源
            if (_connectContextPtr != IntPtr.Zero)
            {
                // Context blocks are freed only after every camera has stopped, so no callback
                // still holds them.
                Marshal.FreeHGlobal(_connectContextPtr);
                _connectContextPtr = IntPtr.Zero;
            }

            // A grab block is still held only if the form closes while grabbing.
            if (_grabContextPtr != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_grabContextPtr);
                _grabContextPtr = IntPtr.Zero;
            }

            // Zeroing the pointer makes any later SaveImageToFile call fail its no-data check
            // instead of writing from freed memory.
            if (m_saveImageBuf != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(m_saveImageBuf);
                m_saveImageBuf = IntPtr.Zero;
            }

            // The event subscriptions are undone and the delegate fields are cleared last, after
            // every camera has been disconnected.
            this.EnumFinished -= OnEnumFinishedHandler;
            imageProcessor.ImageProcessed -= OnImageProcessed;
            _disconnectCallbackDelegate = null;
            _imageCallbackDelegate = null;
        }

        /// <summary>
        /// Clears the old state on the UI thread, shows a placeholder entry, and then enumerates on
        /// a thread-pool task. enumBtn stays disabled until OnEnumFinishedHandler or the catch
        /// branch turns it back on.
        /// </summary>
        private void enumBtn_Click(object sender, EventArgs e)
        {
            // 释放内存
            GC.Collect();

            // 释放已有资源
            if (_currentCamera != null && _currentCamera.VkCpIsConnected())
            {
                // Disconnecting through the button also frees the connect and grab context blocks.
                disconnectBtn_Click(null, EventArgs.Empty);
            }
            // Releases every camera from the previous list, including one that was just
            // disconnected, because a fresh enumeration hands out new Camera objects.
            foreach (var camera in _deviceDic.Values)
            {
                if (camera.VkCpIsConnected())
                {
                    camera.VkCpDisconnectCamera();
                }
                camera.VkCpCameraRelease();
            }

            // 重置设备下拉列表
            devListBox.Items.Clear();
            devListBox.ResetText();
            // The placeholder is not a key in _deviceDic, so selecting it leaves the lookup in
            // devListBox_SelectedIndexChanged with no match.
            devListBox.Items.Add("正在枚举设备...");
            devListBox.SelectedIndex = 0;

            // 清空旧的设备列表
            _deviceDic.Clear();
            // The released camera is no longer current; the new list's first entry becomes it.
            _currentCamera = null;

            // Disabled so a second click cannot start a second enumeration task while the first is
            // running.
            enumBtn.Enabled = false;

            // Results build up in a local dictionary and are swapped in through Invoke. The UI
            // thread therefore never sees a half-filled _deviceDic.
            System.Threading.Tasks.Task.Run(() =>
            {
                try
                {
                    // 枚举设备
                    var tempDeviceDic = new Dictionary<string, Camera>();
                    // The count bounds the index loop below; a count of zero leaves the dictionary
                    // empty and leads to the no-device message.
                    var cameraCount = _cardMgr.VkCpEnumCameraByType((int)Device_Type.DeviceTypeAll);

                    // 遍历设备
                    for (var i = 0; i < cameraCount; i++)
                    {
                        // The name is written into a 128-byte buffer, decoded as ASCII, and
                        // stripped of trailing NULs. For example, a 4-character name leaves 124
                        // zero bytes, which are trimmed away.
                        var buffer = new byte[128];
                        _cardMgr.VkCpGetCameraNameByIndex(i, ref buffer[0], buffer.Length);
                        var name = System.Text.Encoding.ASCII.GetString(buffer).TrimEnd('\0');

                        // Empty names are skipped, so the dictionary can hold fewer cameras than
                        // the count.
                        if (!string.IsNullOrEmpty(name))
                        {
                            var camera = _cardMgr.VkCpGetCameraByName(name);
                            // Dictionary.Add throws on a duplicate name, and the catch branch then
                            // drops the whole enumeration.
                            tempDeviceDic.Add(name, camera);
                        }
                    }

                    // 更新主线程资源
                    this.Invoke((Action)(() =>
                    {
                        // Invoke blocks the task until this runs on the UI thread, so the swap and
                        // the event handler finish before the task ends.
                        _deviceDic = tempDeviceDic;
                        EnumFinished?.Invoke();
                    }));
                }
                catch (Exception ex)
                {
                    // The exception is reported on the UI thread, because the message box and the
                    // list box must be touched there.
                    this.Invoke((Action)(() =>
                    {
                        // Passes -1 because ShowErrorMsg stays silent for a code of zero.
                        ShowErrorMsg($"枚举失败: {ex.Message}", -1);
                        // The placeholder goes and the button comes back, so the user can enumerate again.
                        devListBox.Items.Clear();
                        devListBox.ResetText();
                        enumBtn.Enabled = true;
                    }));
                }
            });
        }

        /// <summary>
        /// Runs on the UI thread through the Invoke in enumBtn_Click. It rebuilds the list from
        /// _deviceDic and selects the first entry.
        /// </summary>
        private void OnEnumFinishedHandler()
        {
            // 重置设备下拉列表
            devListBox.Items.Clear();
            devListBox.ResetText();

            // 如果枚举不到设备發送消息給界面，彈出一個對話框，警告用戶沒有枚舉到設備
            if (_deviceDic.Count == 0)
            {
                // The list then stays empty, _currentCamera stays null, and UpdateUI leaves
                // everything but enumeration disabled.
                ShowErrorMsg("没有找到可用设备", -1);
            }

            // 添加设备到下拉列表
            foreach (var key in _deviceDic.Keys)
            {
                // Entries appear in the dictionary's enumeration order.
                devListBox.Items.Add(key);
            }

            // 选中首个设备
            if (devListBox.Items.Count > 0)
            {
                // Setting the index raises SelectedIndexChanged, which makes the first camera
                // current before UpdateUI runs.
                devListBox.SelectedIndex = 0;
            }

            // 更新UI
            UpdateUI();
            // Turned back on only after the list and the UI state are complete.
            enumBtn.Enabled = true;
        }

        /// <summary>
        /// Connects in four steps: connect with the disconnect callback, enable variable frames,
        /// set callback grab mode, and register the image callback. Each step stops at its first
        /// failure. Afterwards it refreshes the UI and reads the parameters into the boxes.
        /// </summary>
        private void connectBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null)
            {
                ShowErrorMsg("请先选择相机", -1);
                return;
            }

            // 分配连接回调的上下文内存
            var connectContext = new tmpContext { camera = _currentCamera, form = this.Handle };

            // 分配非托管内存并复制结构体
            var connectContextPtr = Marshal.AllocHGlobal(Marshal.SizeOf(connectContext));
            // fDeleteOld is false because the block is freshly allocated and holds no earlier
            // structure.
            Marshal.StructureToPtr(connectContext, connectContextPtr, false);

            // 1. Connect the camera
            var ret = _currentCamera.VkCpConnectCamera(_disconnectCallbackDelegate, connectContextPtr);
            // A failed connect returns before _connectContextPtr is set, so the field keeps
            // whatever it held before.
            if (0 != ret)
            {
                // Nothing holds the block after a failed connect.
                Marshal.FreeHGlobal(connectContextPtr);
                ShowErrorMsg("相机打开失败", ret);
                return;
            }
            // Stored so disconnectBtn_Click, the disconnect callback or Form1_FormClosing can free
            // it; if a later step fails, the camera stays connected and the UI lets the user
            // disconnect.
            _connectContextPtr = connectContextPtr;

            // 2. Support variable frame length
            ret = _currentCamera.VkCpSupportVariableFrame(1);
            // The camera is already connected here, so UpdateUI enables the disconnect button and
            // the parameter areas.
            if (0 != ret)
            {
                ShowErrorMsg("可变帧长设置失败", ret);
                UpdateUI();
                return;
            }

            // 3. Set the grab mode (continuous acquisition)
            ret = _currentCamera.VkCpSetGrabMode(GRAB_MODE.GRAB_MODE_CALLBACK);
            if (0 != ret)
            {
                ShowErrorMsg("采集模式设置失败", ret);
                UpdateUI();
                return;
            }
            
            // 4. Register image acquisition callback
            ret = _currentCamera.VkCpCallBackRegister(0, _imageCallbackDelegate);
            // On success the image callback receives the grab context later passed to
            // VkCpStartGrab.
            if (0 != ret)
            {
                ShowErrorMsg("图像采集回调注册失败", ret);
                UpdateUI();
                return;
            }

            // 5. 连接成功UI刷新
            UpdateUI();
            // Fills exposure, gain, frame rate and pixel format from the newly connected camera.
            getParamBtn_Click(null, EventArgs.Empty);
        }

        /// <summary>
        /// A failed disconnect is reported, but both context blocks are still freed and the UI is
        /// refreshed from the camera's own connected flag.
        /// </summary>
        private void disconnectBtn_Click(object sender, EventArgs e)
        {
            // Return if camera is null
            if (_currentCamera == null)
            {
                return;
            }

            // Close the camera
            var ret = _currentCamera.VkCpDisconnectCamera();
            if (0 != ret)
            {
                ShowErrorMsg("相机关闭失败", ret);
            }

            // 释放连接回调的上下文内存
            if (_connectContextPtr != IntPtr.Zero)
            {
                // Zeroing after the free keeps Form1_FormClosing and the disconnect callback from
                // freeing the same block again.
                Marshal.FreeHGlobal(_connectContextPtr);
                _connectContextPtr = IntPtr.Zero;
            }

            // 释放图像采集回调的上下文内存
            if (_grabContextPtr != IntPtr.Zero)
            {
                // A grab still running when disconnect is pressed has its block freed here instead
                // of in stopGrabBtn_Click.
                Marshal.FreeHGlobal(_grabContextPtr);
                _grabContextPtr = IntPtr.Zero;
            }

            // Update UI
            UpdateUI();
        }

        /// <summary>
        /// Maps the shown text back to a camera. A text that is not a key, such as the enumeration
        /// placeholder, leaves _currentCamera unchanged.
        /// </summary>
        private void devListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Return if the selected item is null
            if (devListBox.SelectedItem == null)
            {
                return;
            }

            // Find the device by name
            Camera device = null;
            string name = devListBox.SelectedItem.ToString();
            if (_deviceDic.TryGetValue(name, out device))
            {
                _currentCamera = device;
            }
        }

        /// <summary>
        /// Builds a fresh context block for this grab and passes it to VkCpStartGrab together with
        /// the arguments 0 and 1000.
        /// </summary>
        private void startGrabBtn_Click(object sender, EventArgs e)
        {
            // 返回若相机为空
            if (_currentCamera == null)
            {
                return;
            }

            // 分配内存并赋值tmpContext结构体
            var grabContext = new tmpContext { camera = _currentCamera, form = this.Handle };
            // The block holds the same camera and window handle that ImageCallback reads back on
            // each frame.
            var grabContextPtr = Marshal.AllocHGlobal(Marshal.SizeOf(grabContext));
            Marshal.StructureToPtr(grabContext, grabContextPtr, false);

            // 启动采集
            var ret = _currentCamera.VkCpStartGrab(0, 1000, grabContextPtr);
            if (0 != ret)
            {
                // On failure the block is freed at once and not stored, so the block of a grab
                // already running stays in the field for stop and disconnect to free.
                Marshal.FreeHGlobal(grabContextPtr);
                ShowErrorMsg("开始图像采集失败", ret);
            }
            else
            {
                // Stored so stopGrabBtn_Click, disconnectBtn_Click, the disconnect callback or
                // closing can free it.
                _grabContextPtr = grabContextPtr;
            }

            // Update UI
            UpdateUI();
        }

        /// <summary>
        /// The grab block is freed even if the stop call reports an error, and the UI is then
        /// refreshed from the camera's grabbing flag.
        /// </summary>
        private void stopGrabBtn_Click(object sender, EventArgs e)
        {
            // 返回若相机为空
            if (_currentCamera == null)
            {
                return;
            }

            // 停止采集
            var ret = _currentCamera.VkCpStopGrab(0);
            if (0 != ret)
            {
                ShowErrorMsg("停止图像采集失败", ret);
            }

            // 释放图像采集回调的上下文内存
            if (_grabContextPtr != IntPtr.Zero)
            {
                // Zeroed so no later path frees the block a second time.
                Marshal.FreeHGlobal(_grabContextPtr);
                _grabContextPtr = IntPtr.Zero;
            }

            // Update UI
            UpdateUI();
        }

        /// <summary>
        /// The five save handlers share one pattern: they return silently with no camera and
        /// otherwise pass their format to SaveImageToFile. A cancelled dialog returns 0 and shows
        /// nothing. The no-data case returns -1, so this message follows the one SaveImageToFile
        /// already showed.
        /// </summary>
        private void saveRawBtn_Click(object sender, EventArgs e)
        {
            if(_currentCamera == null)
            {
                return;
            }

            // If save raw image failed, show error message
            var ret = SaveImageToFile(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Raw);
            if (0 != ret)
            {
                ShowErrorMsg("保存Raw图像失败", ret);
            }
        }

        /// <summary>
        /// Same as the raw handler, with the bmp format.
        /// </summary>
        private void saveBmpBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null)
            {
                return;
            }

            // If save bmp image failed, show error message
            var ret = SaveImageToFile(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Bmp);
            if (0 != ret)
            {
                ShowErrorMsg("保存Bmp图像失败", ret);
            }
        }

        /// <summary>
        /// Same pattern, with the jpeg format; SaveImageToFile sets quality 98 for every format.
        /// </summary>
        private void saveJpegBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null)
            {
                return;
            }

            //If save jpeg image failed, show error message
            var ret = SaveImageToFile(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Jpeg);
            if (0 != ret)
            {
                ShowErrorMsg("保存Jpeg图像失败", ret);
            }
        }

        /// <summary>
        /// Same pattern, with the tif format.
        /// </summary>
        private void saveTifBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null)
            {
                return;
            }

            // If save tif image failed, show error message
            var ret = SaveImageToFile(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Tif);
            if (0 != ret)
            {
                ShowErrorMsg("保存Tif图像失败", ret);
            }
        }

        /// <summary>
        /// Same pattern, with the png format.
        /// </summary>
        private void savePngBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null)
            {
                return;
            }

            // If save png image failed, show error message
            var ret = SaveImageToFile(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Png);
            if (0 != ret)
            {
                ShowErrorMsg("保存Png图像失败", ret);
            }
        }

        /// <summary>
        /// Clears every box first, so nothing stale stays when there is no camera, no connection or
        /// a read fails. A failed read leaves only that box empty and shows its own message.
        /// </summary>
        private void getParamBtn_Click(object sender, EventArgs e)
        {
            // Empty the parameter text boxes
            exposureText.Clear();
            gainText.Clear();
            frameRateText.Clear();
            pixelFormatCombo.Items.Clear();
            pixelFormatCombo.ResetText();

            // If camera is null return
            if (_currentCamera == null)
            {
                return;
            }

            // If camera is connected get the parameters from device
            if (_currentCamera.VkCpIsConnected())
            {
                // Get exposure time
                UInt64 nValue = 0;
                // nValue is reused for all three integer reads; each read writes to it before its
                // value is shown.
                var ret = _currentCamera.VkCpGetFeatureInt("ExposureTime", ref nValue);
                if (0 == ret)
                {
                    exposureText.Text = Convert.ToString(nValue);
                }
                else
                {
                    ShowErrorMsg("获取曝光时间失败", ret);
                }

                // Get gain
                ret = _currentCamera.VkCpGetFeatureInt("Gain", ref nValue);
                if (0 == ret)
                {
                    gainText.Text = Convert.ToString(nValue);
                }
                else
                {
                    ShowErrorMsg("获取增益失败", ret);
                }

                // Get frame rate
                ret = _currentCamera.VkCpGetFeatureInt("AcquisitionFrameRate", ref nValue);
                if (0 == ret)
                {
                    frameRateText.Text = Convert.ToString(nValue);
                }
                else
                {
                    ShowErrorMsg("获取采集帧频失败", ret);
                }

                // Get pixel format enumeration
                Int32 nPixFormatCount = 0;
                // A fixed 1000-slot array receives the names, and nPixFormatCount says how many of
                // them the loop below adds.
                string[] strArray = new String[1000];
                ret = _currentCamera.VkCpGetCameraFeatureEnumArray("PixelFormat", strArray, ref nPixFormatCount);
                if (0 == ret)
                {
                    // Add pixel format enumeration
                    for (UInt32 i = 0; i < nPixFormatCount; i++)
                    {
                        // Only the first nPixFormatCount entries are read; a count of zero adds
                        // nothing.
                        pixelFormatCombo.Items.Add(strArray[i]);
                    }

                    // Get pixel format
                    Byte[] szValue = new Byte[128];
                    // Runs only if the list read succeeded. If the list read fails, neither the
                    // items nor the current value are filled, and no message is shown.
                    var enumRet = _currentCamera.VkCpGetFeatureEnum("PixelFormat", ref szValue[0]);
                    if (0 == enumRet)
                    {
                        // The whole 128-byte buffer is decoded with the system default encoding,
                        // and trailing NULs are trimmed.
                        pixelFormatCombo.Text = System.Text.Encoding.Default.GetString(szValue, 0, szValue.Length).TrimEnd('\0');
                    }
                    else
                    {
                        ShowErrorMsg("获取像素格式失败", enumRet);
                    }
                }
            }
            else
            {
                // Passes -1 so the message is shown.
                ShowErrorMsg("请先连接相机", -1);
            }
        }

        /// <summary>
        /// Sends each non-empty box on its own, so one failure does not stop the others. The pixel
        /// format is sent only when the camera reports that node as an enumeration.
        /// </summary>
        private void setParamBtn_Click(object sender, EventArgs e)
        {
            // Return if camera is null
            if (_currentCamera == null)
            {
                return;
            }

            // If camera is connected set the parameters to device
            if (_currentCamera.VkCpIsConnected())
            {
                // Set exposure time
                if (exposureText.Text != string.Empty)
                {
                    // The text must be a non-negative integer; anything else is reported like a
                    // refused value, and the settings after it are still sent.
                    var ret = UInt64.TryParse(exposureText.Text, out var nValue) ? _currentCamera.VkCpSetFeatureInt("ExposureTime", nValue) : -1;
                    // For example, "abc" or "-5" fails UInt64.TryParse, which gives -1 and shows
                    // this message without calling the camera.
                    if (0 != ret)
                    {
                        ShowErrorMsg("设置曝光时间失败", ret);
                    }
                }

                // Set gain
                if (gainText.Text != string.Empty)
                {
                    // Same parse-then-set rule as the exposure time, for the Gain node.
                    var ret = UInt64.TryParse(gainText.Text, out var nValue) ? _currentCamera.VkCpSetFeatureInt("Gain", nValue) : -1;
                    if (0 != ret)
                    {
                        ShowErrorMsg("设置图像增益失败", ret);
                    }
                }

                // Set frame rate
                if (frameRateText.Text != string.Empty)
                {
                    // Same rule, for the AcquisitionFrameRate node.
                    var ret = UInt64.TryParse(frameRateText.Text, out var nValue) ? _currentCamera.VkCpSetFeatureInt("AcquisitionFrameRate", nValue) : -1;
                    if (0 != ret)
                    {
                        ShowErrorMsg("设置采集帧频失败", ret);
                    }
                }
                
                // Set pixel format
                if (pixelFormatCombo.Text != string.Empty)
                {
                    // Get pixel format node
                    FEATURETYPEINFO Info;
                    Info = new FEATURETYPEINFO();
                    var strName = "PixelFormat";
                    // The node type is read first, so a string is sent only to an enumeration
                    // node.
                    var ret = _currentCamera.VkCpGetFeatureInfo(strName, ref Info);
                    if (0 == ret)
                    {
                        // Check if node is enumeration type
                        if (Info.type == Feature_Type.IEnumeration)
                        {
                            // The shown text is sent, whether chosen from the list or read back
                            // from the camera; the camera refuses a name it does not know.
                            var szValue = pixelFormatCombo.Text;

                            // The value goes to the camera as the combo box text, unchanged.
                            ret = _currentCamera.VkCpSetFeatureEnum(strName, szValue);
                            if (0 != ret)
                            {
                                ShowErrorMsg("设置像素格式失败", ret);
                            }
                        }
                        else
                        {
                            ShowErrorMsg("像素格式不是枚举类型节点", -1);
                        }
                    }
                    else
                    {
                        ShowErrorMsg("获取像素格式节点失败", ret);
                    }
                }
            }
            else
            {
                ShowErrorMsg("请先连接相机", -1);
            }
        }

        /// <summary>
        /// Does nothing unless the current camera is connected. The user picks a .cfg path, and the
        /// camera writes its configuration there.
        /// </summary>
        private void saveConfigFileBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected())
            {
                return;
            }

            // 默认文件名
            var Filename = "FeatureFile.cfg";

            // 弹出保存文件对话框
            using (var dialog = new SaveFileDialog())
            {
                dialog.Title = "保存配置参数文件";
                dialog.FileName = Filename; // 默认文件名
                dialog.Filter = "配置文件|*.cfg"; // 保存为CFG文件

                // Cancelling the dialog skips the save and shows nothing.
                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    // 调用保存参数接口
                    var ret = _currentCamera.VkCpConfigSave(dialog.FileName);
                    if (0 != ret)
                    {
                        ShowErrorMsg("保存配置参数文件失败", ret);
                    }
                    else
                    {
                        MessageBox.Show($"相机配置参数已成功保存至: \n{dialog.FileName}", "保存成功", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
            }
        }

        /// <summary>
        /// Does nothing unless the camera is connected. After a successful load the parameter boxes
        /// keep their old values until getParamBtn_Click runs again.
        /// </summary>
        private void loadConfigFileBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected())
            {
                return;
            }

            // 弹出文件选择对话框
            using (var openFileDialog = new OpenFileDialog())
            {
                openFileDialog.Title = "加载配置参数文件";
                openFileDialog.Filter = "相机配置文件|*.cfg|所有文件|*.*";
                // The dialog refuses paths that do not exist, so VkCpConfigLoad only gets existing
                // files.
                openFileDialog.CheckFileExists = true; // 确保文件存在

                if (openFileDialog.ShowDialog() == DialogResult.OK)
                {
                    // 调用加载参数接口
                    int ret = _currentCamera.VkCpConfigLoad(openFileDialog.FileName);
                    // Nonzero codes are shown through ShowErrorMsg, and success gets an
                    // information box with the path.
                    if (0 != ret)
                    {
                        ShowErrorMsg("加载配置参数文件失败", ret);
                    }
                    else
                    {
                        MessageBox.Show($"相机配置参数已从文件加载: \n{openFileDialog.FileName}",
                                       "加载成功",MessageBoxButtons.OK,MessageBoxIcon.Information);
                    }
                }
            }
        }
        #endregion 

        #region 其他方法
        // 图像处理完成事件的处理方法
        private void OnImageProcessed(object sender, ImageReceivedEventArgs e)
        {
            // 强制在主线程执行（更健壮的跨线程检查）
            if (InvokeRequired)
            {
                // Posts the same handler to the UI thread and returns at once, so the thread that
                // raised the event does not wait for the display.
                BeginInvoke((Action<object, ImageReceivedEventArgs>)OnImageProcessed, sender, e);
                return;
            }

            // 显示图像和统计信息
            DisplayImage(e.ProcessedBitmap);
            // Runs on the UI thread, after the bitmap has been shown.
            UpdateStatistics(e.ImageStats);
        }

        /// <summary>
        /// The picture box takes ownership of the bitmap. The previous image is detached before it
        /// is disposed, so the box never paints a disposed image.
        /// </summary>
        private void DisplayImage(Bitmap bitmap)
        {
            if (bitmap == null || pictureBox == null)
                return;

            // 如果图片框已经存在图像，则先释放其资源
            if (pictureBox.Image != null)
            {
                // Kept in a local because the property is set to null before the dispose.
                System.Drawing.Image oldImage = pictureBox.Image;
                pictureBox.Image = null;
                oldImage.Dispose();
            }
            pictureBox.Image = bitmap; // 直接设置位图
        }

        /// <summary>
        /// Re-posts itself to the label's thread when called from another thread, and then writes
        /// the five counters into tipText.
        /// </summary>
        private void UpdateStatistics(VisionKitApi.STATISTICS stats)
        {
            if (imgLabelTip.InvokeRequired)
            {
                // The stats are captured by the lambda, so the re-posted call shows the same
                // values.
                imgLabelTip.BeginInvoke(new Action(() => UpdateStatistics(stats)));
                return;
            }

            if (imgLabelTip != null)
            {
                // The five values fill placeholders {0} to {4} in tipText, in that order.
                imgLabelTip.Text = string.Format(
                    tipText,
                    stats.imagesCount,       // 接收帧
                    stats.imagesErrCount,    // 错误帧
                    stats.imagesLostCount,   // 丢失帧
                    stats.segmentsLostCount, // 丢失包
                    stats.segmentsResendCount // 重传包
                );
            }
        }

        /// <summary>
        /// With no current camera both flags stay false, which disables everything except the
        /// device list and the connect button.
        /// </summary>
        private void UpdateUI()
        {
            // Update button states
            bool isConnected = false;
            bool isGrabbing = false;
            if (_currentCamera != null)
            {
                isConnected = _currentCamera.VkCpIsConnected();
                isGrabbing = _currentCamera.VkCpIsGrabbing();
            }

            // 总设备控制区域
            devListBox.Enabled = !isConnected;
            // Connect and disconnect are always in opposite states, and the device list is locked
            // while connected so the current camera cannot change.
            connectBtn.Enabled = !isConnected;
            disconnectBtn.Enabled = isConnected;

            // 图像采集控制区域
            imgCaptureGrp.Enabled = isConnected;

            // 图像保存区域
            imgSaveGrp.Enabled = isConnected;

            // 参数设置区域
            paramConfigGrp.Enabled = isConnected;

            // 状态栏
            devStatusTip.Text = isConnected ? (isGrabbing ? "Acquiring Images" : "Connected") : "Disconnected";
        }

        // 断链回调函数
        private void DisConnectCallback(UInt32 uevent, IntPtr context)
        {
            // Runs on a native thread. The context block is read back to find the form and the
            // camera it was registered for.
            tmpContext tmpCtx = (tmpContext)Marshal.PtrToStructure(context, typeof(tmpContext));
            Form1 form = (Form1)Form1.FromHandle(tmpCtx.form);

            // Return if form is null or current camera is different
            if (form == null || form._currentCamera != tmpCtx.camera)
            {
                // A callback for a camera that is no longer current only frees its own block and
                // leaves the form as it is.
                Marshal.FreeHGlobal(context);
                return;
            }

            // Stop current camera image acquisition
            form.BeginInvoke(new Action(() =>
            {
                // Release the disconnect callback context memory
                Marshal.FreeHGlobal(context);
                // Cleared without another free, because the block was just freed through context.
                form._connectContextPtr = IntPtr.Zero;
                if (form._grabContextPtr != IntPtr.Zero)
                {
                    // A grab still running when the link dropped has its block freed here, so stop
                    // and disconnect find nothing left to free.
                    Marshal.FreeHGlobal(form._grabContextPtr);
                    form._grabContextPtr = IntPtr.Zero;
                }

                // Pop disconnection error box
                ShowErrorMsg("相机连接断开", -1);

                // Empty the device list
                devListBox.Items.Clear();
                // Every enumerated camera is disconnected and released, so the user has to
                // enumerate again before reconnecting.
                foreach (var camera in _deviceDic.Values)
                {
                    if (camera.VkCpIsConnected())
                    {
                        camera.VkCpDisconnectCamera();
                    }
                    camera.VkCpCameraRelease();
                }
                _deviceDic.Clear();
                // With no current camera, UpdateUI below disables everything but enumeration and
                // connect.
                _currentCamera = null;

                // Empty the parameter text boxes
                exposureText.Clear();
                gainText.Clear();
                frameRateText.Clear();
                pixelFormatCombo.Items.Clear();
                pixelFormatCombo.ResetText();

                // Update UI
                UpdateUI();
            }));
        }

        // 图像获取回调函数
        private void ImageCallback(VisionKitApi.Image image, IntPtr context)
        {
            // Runs on the acquisition thread with the grab context block. That block stays
            // allocated until stop, disconnect or closing frees it.
            var tmpCtx = (tmpContext)Marshal.PtrToStructure(context, typeof(tmpContext));
            var form = (Form1)FromHandle(tmpCtx.form);

            // Release image if form is null or current camera is different
            if (form == null || form._currentCamera != tmpCtx.camera)
            {
                // Frames from a camera that is no longer current are released here and never reach
                // the processor.
                image.VkCpImageRelease();
                return;
            }

            // 将图像”发送“给图像处理流水工度
            form.imageProcessor.ProcessImage(image);
        }

        // Error message show function
        public static void ShowErrorMsg(string message, Int64 errorCode)
        {
            // A code of zero shows nothing. Other codes print in hex: 5 shows as 0x5, and -1,
            // being an Int64, shows as 0xFFFFFFFFFFFFFFFF.
            if (errorCode != 0)
            {
                MessageBox.Show($"{message}: Error = {string.Format("0x{0:X}", errorCode)}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        // File suffix to string function
        public static string SuffixToString(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE type)
        {
            // Any format outside these five gets ".dat".
            switch (type)
            {
                case VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Raw:
                    return ".raw";
                case VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Bmp:
                    return ".bmp";
                case VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Png:
                    return ".png";
                case VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Jpeg:
                    return ".jpeg";
                case VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Tif:
                    return ".tif";
                default:
                    return ".dat";
            }
        }

        // File filter 
        private string GenerateFileFilter(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE type)
        {
            // For example, Image_Jpeg gives "jpeg". The filter's first entry is then labelled JPEG
            // and matches *.jpeg, and its second entry matches all files.
            var ext = SuffixToString(type).TrimStart('.');
            return $"{ext.ToUpper()} 文件|*.{ext}|所有文件|*.*";
        }

        // Save image to file function
        public int SaveImageToFile(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE type)
        {
            // Refuses to save when no image length has been recorded or the buffer has been freed,
            // and shows its own message before returning -1.
            if (m_saveImageLen == 0 || m_saveImageBuf == IntPtr.Zero)
            {
                ShowErrorMsg("没有可用的图像数据", -1);
                return -1;
            }

            // 设置保存标志
            m_isSaving = true;

            // 构建图像元数据
            var meta = new VkImageIO.VkImageNative.IMAGE_META
            {
                nWidth = m_saveImgInfo.width,
                nHeight = m_saveImgInfo.height,
                enPixelFormat = (VkImageIO.VkImageNative.IMAGE_META_FORMAT)m_saveImgInfo.format,
                pImageBuffer = m_saveImageBuf,
                nImageBufferLength = (UInt32)m_saveImageLen
            };

            // 构建保存参数
            var param = new VkImageIO.VkImageNative.SAVE_IMAGE_PARAM
            {
                enImageType = type,
                iMethodValue = 1,
                nQuality = 98
            };

            // 生成默认文件名
            string defaultName = $"Image_w{m_saveImgInfo.width}_h{m_saveImgInfo.height}{SuffixToString(type)}";

            // 弹出保存文件对话框
            SaveFileDialog saveDialog = new SaveFileDialog
            {
                Title = "保存图像",
                FileName = defaultName,
                Filter = GenerateFileFilter(type)
            };

            // Stays 0 when the dialog is cancelled, so the callers treat a cancel like a success.
            Int32 ret = 0;
            if (saveDialog.ShowDialog(this) == DialogResult.OK)
            {
                // The default name comes from the image size. For example, a 1920 by 1080 bmp is
                // offered as Image_w1920_h1080.bmp.
                ret = VkImageIO.VkImageNative.VkWriteImage(ref meta, ref param, saveDialog.FileName);
            }
            // Disposed on both paths, whether the dialog was accepted or cancelled.
            saveDialog.Dispose();

            // 释放保存标志
            m_isSaving = false;

            // Returns the VkWriteImage result, or 0 when nothing was written.
            return ret;
        }

        /// <summary>
        /// Disposes only the designer container; the unmanaged buffers are freed in
        /// Form1_FormClosing.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion

        // 回调上下文
        private struct tmpContext
        {
            /// <summary>
            /// Marshalled as a COM IUnknown pointer when StructureToPtr writes the block and turned
            /// back into a Camera by PtrToStructure in the callbacks.
            /// </summary>
            [MarshalAs(UnmanagedType.IUnknown)]
            public Camera camera;
            /// <summary>
            /// The form's window handle, which the callbacks turn back into the form with
            /// FromHandle.
            /// </summary>
            public IntPtr form;
        }
    }
}
