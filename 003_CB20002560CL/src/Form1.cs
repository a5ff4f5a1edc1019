/*
 * Runs a Windows Forms front end for a frame grabber card and a separate camera through the
 * VisionKitApi wrapper. Enumeration fills two device lists, and connecting opens the selected
 * device with a disconnect callback. For the card, connecting also sets callback grab mode, a
 * memory pool and an image callback. Each connect or grab start gives the native side an unmanaged
 * tmpContext block holding the device and the window handle. The callbacks read that block back to
 * find the form, and the disconnect handlers, the disconnect callback and FormClosing free the
 * blocks through three pointer fields. Card images go to ImageProcessor, whose ImageProcessed
 * event returns to the UI thread for display; the parameter buttons read and write named features
 * through small helpers, and UpdateUI recomputes which controls are enabled.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using VkImageIO;
using static VkImageIO.VkImageNative;

namespace CB2000_2560CL
{
    public partial class Form1 : Form
    {
        // 核心组件
        public readonly ImageProcessor imageProcessor;

        // 加载的设备类
        private Dictionary<string, VisionKitApi.Camera> _deviceDic = new Dictionary<string, VisionKitApi.Camera>();

        // 采集卡管理类
        private VisionKitApi.CardManager _cardMgr = new VisionKitApi.CardManager();

        // 当前选中的采集卡
        private VisionKitApi.Camera _currentSGCard;
        /// <summary>
        /// Public accessor that returns the selected card field _currentSGCard, not _currentCamera.
        /// </summary>
        public VisionKitApi.Camera CurrentCamera => _currentSGCard;

        // 当前选中的相机
        private VisionKitApi.Camera _currentCamera;

        // 图像信息
        public VisionKitApi.IMAGEINFO m_saveImgInfo;
        // 保存的图像数据
        public IntPtr m_saveImageBuf = IntPtr.Zero;
        /// <summary>
        /// Number of valid bytes in m_saveImageBuf; while it is 0, SaveImageToFile refuses to save
        /// and returns -1.
        /// </summary>
        public int m_saveImageLen = 0;
        /// <summary>
        /// True only while SaveImageToFile is running, from before its dialog opens until after the
        /// write returns.
        /// </summary>
        public bool m_isSaving = false;

        // 连接设备时回调上下文 (采集卡)
        private IntPtr _connectContextPtr = IntPtr.Zero;
        // 连接相机时回调上下文
        private IntPtr _camConnectContextPtr = IntPtr.Zero;
        // 采集图像时回调上下文
        private IntPtr _grabContextPtr = IntPtr.Zero;

        // 设备断开回调
        private VisionKitApi.DisConnectCallbackFunc _sgDisconnectCallbackDelegate;  // 采集卡
        /// <summary>
        /// The delegates are kept in fields, so the objects handed to the device API stay
        /// referenced for the life of the form, not just during the connect call.
        /// </summary>
        private VisionKitApi.DisConnectCallbackFunc _camDisconnectCallbackDelegate; // 相机

        // 图像回调
        private VisionKitApi.Camera.CallbackFunction _imageCallbackDelegate;

        /// <summary>
        /// Five placeholders filled by UpdateStatistics in this order: received, error and lost
        /// frames, then lost and resent packets.
        /// </summary>
        private const string tipText = "接收帧:{0}, 错误帧:{1}, 丢失帧:{2}, 丢失包:{3}, 重传包:{4}";

        /// <summary>
        /// Builds the controls, fixes the window size, creates the ImageProcessor, binds the three
        /// callback delegates, allocates the save buffer and disables every device-dependent
        /// control until a device is connected.
        /// </summary>
        public Form1()
        {
            InitializeComponent();

            // A fixed border and no maximize button keep the designer's absolute layout at its
            // 977x644 client size.
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;
            FormClosing += Form1_FormClosing;

            // 初始化
            imageProcessor = new ImageProcessor(this);
            // FormClosing removes this handler again, after the devices are stopped.
            imageProcessor.ImageProcessed += OnImageProcessed;

            // The delegates must exist before any connect, because sgConnectBtn_Click and
            // camConnectBtn_Click pass them to the device.
            _sgDisconnectCallbackDelegate = SGDisConnectCallback;
            _camDisconnectCallbackDelegate = CamDisConnectCallback;
            _imageCallbackDelegate = ImageCallback;

            // 512*1024*1024 = 536,870,912 bytes, which still fits in an int; AllocHGlobal throws
            // OutOfMemoryException if the block cannot be had. FormClosing frees it.
            m_saveImageBuf = Marshal.AllocHGlobal(512 * 1024 * 1024);

            // 初始化界面
            sgConnectBtn.Enabled = false;
            // Until enumeration selects devices and UpdateUI runs, no connect, disconnect,
            // capture, save or parameter control can be used.
            sgDisconnectBtn.Enabled = false;
            camConnectBtn.Enabled = false;
            camDisconnectBtn.Enabled = false;
            imgCaptureGrp.Enabled = false;
            imgSaveGrp.Enabled = false;
            sgParamConfigGrp.Enabled = false;
            camParamConfigGrp.Enabled = false;
            sgStatusTip.Text = "Disconnected";
            camStatusTip.Text = "Disconnected";
            // The counter label starts with all five counts shown as 0.
            imgLabelTip.Text = string.Format(tipText, 0, 0, 0, 0, 0);
        }

        /// <summary>
        /// The order matters: first every device is disconnected and released so no callback can
        /// still run, then the three context blocks are freed, then the save buffer.
        /// </summary>
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Covers every enumerated device, connected or not, because each one needs
            // VkCpCameraRelease.
            foreach (var item in _deviceDic.Values)
            {
                if (item.VkCpIsConnected())
                {
                    item.VkCpDisconnectCamera();
                }
                // Release runs even for devices that were never connected.
                item.VkCpCameraRelease();
            }
            // The dictionary is emptied after the loop, because removing entries during the
            // foreach over Values would throw.
            _deviceDic.Clear();

            // 释放窗口上下文, once no device can call back
            if (_connectContextPtr != IntPtr.Zero)
            {
                // Each block is freed once and its field zeroed, so a later free of the same field
                // is skipped.
                Marshal.FreeHGlobal(_connectContextPtr);
                _connectContextPtr = IntPtr.Zero;
            }

            if (_camConnectContextPtr != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_camConnectContextPtr);
                _camConnectContextPtr = IntPtr.Zero;
            }

            if (_grabContextPtr != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_grabContextPtr);
                _grabContextPtr = IntPtr.Zero;
            }

            //释放图像
            if (m_saveImageBuf != IntPtr.Zero)
            {
                // Zeroing the pointer makes SaveImageToFile report that no image data is
                // available.
                Marshal.FreeHGlobal(m_saveImageBuf);
                m_saveImageBuf = IntPtr.Zero;
            }

            // 解除事件订阅
            imageProcessor.ImageProcessed -= OnImageProcessed;

            // 释放回调委托
            _sgDisconnectCallbackDelegate = null;
            // The delegates are dropped only after every device has been disconnected above.
            _camDisconnectCallbackDelegate = null;
            _imageCallbackDelegate = null;
        }

        /// <summary>
        /// Tears down all current devices and selections, enumerates again, fills the card list and
        /// the camera list, and then selects the first entry of each.
        /// </summary>
        private void enumBtn_Click(object sender, EventArgs e)
        {
            // Forces a full blocking garbage collection before the old device objects are torn
            // down.
            GC.Collect();

            // 清空设备列表
            sgListBox.Items.Clear();
            // ResetText also blanks the combo's shown text, not only its item list.
            sgListBox.ResetText();
            camListBox.Items.Clear();
            camListBox.ResetText();

            // 释放之前的所有设备
            // Disconnecting through the buttons also frees the connect and grab context blocks.
            if (_currentSGCard != null && _currentSGCard.VkCpIsConnected())
            {
                // The handlers are called directly with a null sender so that they also free the
                // card's connect and grab blocks and refresh the UI.
                sgDisconnectBtn_Click(null, EventArgs.Empty);
            }
            if (_currentCamera != null && _currentCamera.VkCpIsConnected())
            {
                camDisconnectBtn_Click(null, EventArgs.Empty);
            }
            // Any device still connected, such as one that is not the current selection, is
            // disconnected here, and every device is released.
            foreach (var item in _deviceDic.Values)
            {
                if (item.VkCpIsConnected())
                {
                    item.VkCpDisconnectCamera();
                }
                item.VkCpCameraRelease();
            }
            _deviceDic.Clear();
            // Both selections stay null until the list selections below set them again through
            // their SelectedIndexChanged handlers.
            _currentSGCard = null;
            _currentCamera = null;

            // 查找采集卡及其相机
            var deviceCount = _cardMgr.VkCpEnumCameraByType((int)VisionKitApi.CAMERA_TYPE.CAMERA_TYPE_COUNT);
            // The enumeration call returns the number of devices found; each index below that
            // count is asked for its name.
            for (int i = 0; i < deviceCount; i++)
            {
                // 相机或采集卡名称
                byte[] nameBuffer = new byte[128];
                // The native side writes at most nameBuffer.Length bytes from the first element.
                // Trailing NULs are trimmed and empty names skipped.
                _cardMgr.VkCpGetCameraNameByIndex(i, ref nameBuffer[0], nameBuffer.Length);
                // Decoded as ASCII over all 128 bytes with trailing NULs trimmed; a name that
                // fills the buffer with no NUL keeps all 128 characters.
                string name = System.Text.Encoding.ASCII.GetString(nameBuffer).TrimEnd('\0');

                if (!string.IsNullOrEmpty(name))
                {
                    // The name is the dictionary key, so two devices reporting the same name would
                    // make Add throw ArgumentException.
                    VisionKitApi.Camera device = _cardMgr.VkCpGetCameraByName(name);

                    _deviceDic.Add(name, device);

                    // Devices of type IF_TYPE_CAMERALINK go to the card list; every other type
                    // goes to the camera list.
                    if (device.VkCpGetCameraType() == (int)VisionKitApi.CAMERA_TYPE.IF_TYPE_CAMERALINK)
                        sgListBox.Items.Add(name);
                    else
                        camListBox.Items.Add(name);
                }
            }

            if (_deviceDic.Count == 0)
            {
                // Code -1 is passed because ShowErrorMsg stays silent for 0.
                ShowErrorMsg("没有找到可用设备", -1);
            }

            // 默认选择第一个设备
            if (sgListBox.Items.Count > 0)
            {
                // Setting SelectedIndex raises sgListBox_SelectedIndexChanged, which sets
                // _currentSGCard.
                sgListBox.SelectedIndex = 0;
            }
            if (camListBox.Items.Count > 0)
            {
                camListBox.SelectedIndex = 0;
            }

            // With no connection yet, UpdateUI enables the lists and connect buttons and disables
            // the rest.
            UpdateUI();
        }

        /// <summary>
        /// Opens the selected card and then configures it in a fixed order: variable frame length,
        /// callback grab mode, a memory pool and the image callback on index 0. The first failing
        /// step stops the sequence.
        /// </summary>
        private void sgConnectBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null)
            {
                ShowErrorMsg("请先选择采集卡", -1);
                return;
            }

            // 创建上下文
            tmpContext context = new tmpContext() { camera = _currentSGCard, form = this.Handle };
            // The block is sized to tmpContext; StructureToPtr gets false because a new block has
            // no old content to release.
            IntPtr pContext = Marshal.AllocHGlobal(Marshal.SizeOf(context));
            Marshal.StructureToPtr(context, pContext, false);

            // The native side keeps pContext and hands it back to SGDisConnectCallback.
            var result = _currentSGCard.VkCpConnectCamera(_sgDisconnectCallbackDelegate, pContext);
            if (result != 0)
            {
                // Nothing holds the block after a failed connect.
                Marshal.FreeHGlobal(pContext);
                ShowErrorMsg("采集卡打开失败", result);
                return;
            }

            // The card's connect context; the camera's has a field of its own. The disconnect
            // handlers and FormClosing free it through this field.
            _connectContextPtr = pContext;

            // 可变帧长
            result = _currentSGCard.VkCpSupportVariableFrame(1);
            // On this or any later failure the card stays connected and its block stays in
            // _connectContextPtr. UpdateUI then offers Disconnect, which frees the block.
            if (result != 0)
            {
                ShowErrorMsg("可变帧长设置失败", result);
                UpdateUI();
                return;
            }

            // 采集模式
            result = _currentSGCard.VkCpSetGrabMode(VisionKitApi.GRAB_MODE.GRAB_MODE_CALLBACK);
            if (result != 0)
            {
                ShowErrorMsg("采集模式设置失败", result);
                UpdateUI();
                return;
            }

            // 初始化内存池
            result = _currentSGCard.VkCpMemoryPoolInit(50, VisionKitApi.POOL_TYPE.EASY_MEMORY_POOL);
            // The pool is set up with a count of 50 and the EASY_MEMORY_POOL type before the image
            // callback is registered.
            if (result != 0)
            {
                ShowErrorMsg("初始化图像内存池失败", result);
                UpdateUI();
                return;
            }

            // 注册图像回调
            result = _currentSGCard.VkCpCallBackRegister(0, _imageCallbackDelegate);
            // Index 0 matches the first argument that startGrabBtn_Click and stopGrabBtn_Click
            // pass to VkCpStartGrab and VkCpStopGrab.
            if (result != 0)
            {
                ShowErrorMsg("图像采集回调注册失败", result);
                UpdateUI();
                return;
            }

            // Controls are enabled first, then every card feature is read into them.
            UpdateUI();

            // 自动获取所有参数
            sgGetParamBtn_Click(null, EventArgs.Empty);
        }

        /// <summary>
        /// Closes the card and frees its connect and grab blocks whatever the disconnect returned.
        /// Zeroing the fields keeps FormClosing and the disconnect callback from freeing the blocks
        /// a second time.
        /// </summary>
        private void sgDisconnectBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null) return;

            var result = _currentSGCard.VkCpDisconnectCamera();

            if (result != 0)
            {
                ShowErrorMsg("采集卡关闭失败", result);
            }

            // 清除上下文
            if (_connectContextPtr != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_connectContextPtr);
                _connectContextPtr = IntPtr.Zero;
            }

            if (_grabContextPtr != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_grabContextPtr);
                _grabContextPtr = IntPtr.Zero;
            }

            UpdateUI();
        }

        /// <summary>
        /// Maps the chosen name back to its device; a name missing from the dictionary leaves the
        /// previous card selected.
        /// </summary>
        private void sgListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (sgListBox.SelectedItem == null) return;

            VisionKitApi.Camera device = null;
            string deviceName = sgListBox.SelectedItem.ToString();
            if (_deviceDic.TryGetValue(deviceName, out device))
            {
                _currentSGCard = device;
            }
        }

        /// <summary>
        /// Does nothing while the card is already grabbing. Otherwise it builds a new context block
        /// for this grab, which ImageCallback reads on each frame.
        /// </summary>
        private void startGrabBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null) return;

            if (!_currentSGCard.VkCpIsGrabbing())
            {
                // 创建上下文
                tmpContext context = new tmpContext() { camera = _currentSGCard, form = this.Handle };
                IntPtr pContext = Marshal.AllocHGlobal(Marshal.SizeOf(context));
                Marshal.StructureToPtr(context, pContext, false);

                // The field is set before the start call and cleared again on failure, so it never
                // keeps a freed block.
                _grabContextPtr = pContext;

                // Index 0 is the same index used by VkCpCallBackRegister at connect and by
                // VkCpStopGrab.
                var result = _currentSGCard.VkCpStartGrab(0, 50000, pContext);
                if (result != 0)
                {
                    Marshal.FreeHGlobal(pContext);
                    _grabContextPtr = IntPtr.Zero;
                    ShowErrorMsg("开始图像采集失败", result);
                }

                UpdateUI();
            }
        }

        /// <summary>
        /// Stops grab index 0 and frees the grab block whatever the stop call returned.
        /// </summary>
        private void stopGrabBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null) return;

            var result = _currentSGCard.VkCpStopGrab(0);
            if (result != 0)
            {
                ShowErrorMsg("停止图像采集失败", result);
            }

            // 清除上下文
            if (_grabContextPtr != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_grabContextPtr);
                _grabContextPtr = IntPtr.Zero;
            }
            UpdateUI();
        }

        //保存
        private void saveRawBtn_Click(object sender, EventArgs e)
        {
            // The five save handlers differ only in the image type. A cancelled dialog returns 0
            // and shows nothing; with no image data the user sees SaveImageToFile's message and
            // then this one.
            if (_currentSGCard == null) return;

            var result = SaveImageToFile(SAVE_IMAGE_TYPE.Image_Raw);
            if (result != 0)
            {
                ShowErrorMsg("保存Raw图像失败", result);
            }
        }

        private void saveBmpBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null) return;

            var result = SaveImageToFile(SAVE_IMAGE_TYPE.Image_Bmp);
            if (result != 0)
            {
                ShowErrorMsg("保存Bmp图像失败", result);
            }
        }

        private void saveJpegBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null) return;

            var result = SaveImageToFile(SAVE_IMAGE_TYPE.Image_Jpeg);
            if (result != 0)
            {
                ShowErrorMsg("保存Jpeg图像失败", result);
            }
        }

        private void saveTifBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null) return;

            var result = SaveImageToFile(SAVE_IMAGE_TYPE.Image_Tif);
            if (result != 0)
            {
                ShowErrorMsg("保存Tif图像失败", result);
            }
        }

        private void savePngBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null) return;

            var result = SaveImageToFile(SAVE_IMAGE_TYPE.Image_Png);
            if (result != 0)
            {
                ShowErrorMsg("保存Png图像失败", result);
            }
        }

        // 触发配置
        private void camScanTypeBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Choosing a scan type turns the line trigger group on for any type but AreaScan.
            UpdateLineTriggerGrpEnable();
        }

        private void lineTriggerSoftwareBtn_Click(object sender, EventArgs e)
        {
            // A click is ignored silently unless the card exists and is connected.
            if (_currentSGCard == null || !_currentSGCard.VkCpIsConnected()) return;

            // Runs the card's LineTriggerSoftware command feature once per click.
            var result = _currentSGCard.VkCpExecuteFeatureCommand("LineTriggerSoftware");
            if (result != 0)
            {
                ShowErrorMsg("执行Line Trigger Software指令失败", result);
            }
        }

        private void frameTriggerSoftwareBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null || !_currentSGCard.VkCpIsConnected()) return;

            // Same pattern as the line trigger, using the FrameTriggerSoftware command.
            var result = _currentSGCard.VkCpExecuteFeatureCommand("FrameTriggerSoftware");
            if (result != 0)
            {
                ShowErrorMsg("执行Frame Trigger Software指令失败", result);
            }
        }

        // 参数配置
        private void sgGetParamBtn_Click(object sender, EventArgs e)
        {
            // Refills each card control from the device. Each helper reports its own failure and
            // carries on, so one unreadable feature does not stop the others.
            if (_currentSGCard == null) return;

            if (_currentSGCard.VkCpIsConnected())
            {
                // setupEnumComboBox replaces the item list and then shows the current value as
                // text.
                setupEnumComboBox(_currentSGCard, "ClConfiguration", camLinkConfigBox, "获取Camera Link Config失败");
                setupEnumComboBox(_currentSGCard, "CameraColorType", camColorTypeBox, "获取Camera Color Type失败");
                setupEnumComboBox(_currentSGCard, "CameraPixelDepth", camPixelDepthBox, "获取Camera Pixel Depth失败");
                setupEnumComboBox(_currentSGCard, "CameraScanType", camScanTypeBox, "获取Camera Scan Type失败");
                setupEnumComboBox(_currentSGCard, "DeviceTapGeometry", tapGeometryBox, "获取Device Tap Geometry失败");
                setupEnumComboBox(_currentSGCard, "CL_CC1", CC1Box, "获取CC1失败");
                setupEnumComboBox(_currentSGCard, "LineTriggerSource", lineTriggerSourceBox, "获取Line Trigger Source失败");
                setupEnumComboBox(_currentSGCard, "FrameTriggerSource", frameTriggerSourceBox, "获取Frame Trigger Source失败");
                setupEnumComboBox(_currentSGCard, "LineTriggerEnable", lineTriggerEnableBox, "获取Line Trigger Enable失败");
                setupEnumComboBox(_currentSGCard, "FrameTriggerEnable", frameTriggerEnableBox, "获取Frame Trigger Enable失败");
                // Width and height are read as unsigned integers; the two trigger rates below are
                // read as doubles.
                setupIntTextBox(_currentSGCard, "CameraWidth", horizontalEdit, "获取Horizontal Active失败");
                setupIntTextBox(_currentSGCard, "CameraHeight", verticalEdit, "获取Vertical Active失败");
                setupDoubleTextBox(_currentSGCard, "LineInternalTriggerRate", lineTriggerRateEdit, "获取Internal Line Trigger Actual Freq (Hz)失败");
                setupDoubleTextBox(_currentSGCard, "FrameInternalTriggerRate", frameTriggerRateEdit, "获取Internal Frame Trigger Actual Freq (Hz)失败");
            }
            else
            {
                ShowErrorMsg("请先连接采集卡", -1);
            }
        }

        private void sgSetParamBtn_Click(object sender, EventArgs e)
        {
            // Writes the card controls back. CC1 and the frame trigger settings are always
            // written, the link and geometry settings only when the card is not grabbing, and the
            // line trigger settings unless AreaScan is selected. Then everything is read again.
            if (_currentSGCard == null) return;

            if (_currentSGCard.VkCpIsConnected())
            {
                setEnumFeature(_currentSGCard, "CL_CC1", CC1Box, "设置CC1失败");
                setEnumFeature(_currentSGCard, "FrameTriggerSource", frameTriggerSourceBox, "设置Frame Trigger Source失败");
                setEnumFeature(_currentSGCard, "FrameTriggerEnable", frameTriggerEnableBox, "设置Frame Trigger Enable失败");
                setDoubleFeature(_currentSGCard, "FrameInternalTriggerRate", frameTriggerRateEdit, "设置Internal Frame Trigger Actual Freq (Hz)失败");

                // These are the same boxes UpdateUI disables while grabbing.
                if (!_currentSGCard.VkCpIsGrabbing())
                {
                    setEnumFeature(_currentSGCard, "ClConfiguration", camLinkConfigBox, "设置Camera Link Config失败");
                    setEnumFeature(_currentSGCard, "CameraColorType", camColorTypeBox, "设置Camera Color Type失败");
                    setEnumFeature(_currentSGCard, "CameraPixelDepth", camPixelDepthBox, "设置Camera Pixel Depth失败");
                    setEnumFeature(_currentSGCard, "CameraScanType", camScanTypeBox, "设置Camera Scan Type失败");
                    setEnumFeature(_currentSGCard, "DeviceTapGeometry", tapGeometryBox, "设置Device Tap Geometry失败");
                    setIntFeature(_currentSGCard, "CameraWidth", horizontalEdit, "设置Horizontal Active失败");
                    setIntFeature(_currentSGCard, "CameraHeight", verticalEdit, "设置Vertical Active失败");
                }

                // With no scan type selected, SelectedItem?.ToString() gives null, which is not
                // "AreaScan", so the line trigger features are written.
                if (camScanTypeBox.SelectedItem?.ToString().TrimEnd('\0') != "AreaScan")
                {
                    setEnumFeature(_currentSGCard, "LineTriggerSource", lineTriggerSourceBox, "设置Line Trigger Source失败");
                    setEnumFeature(_currentSGCard, "LineTriggerEnable", lineTriggerEnableBox, "设置Line Trigger Enable失败");
                    setDoubleFeature(_currentSGCard, "LineInternalTriggerRate", lineTriggerRateEdit, "设置Internal Line Trigger Actual Freq (Hz)失败");
                }
                // 保存完自动获取参数，对可能修改的参数进行更新
                sgGetParamBtn_Click(null, EventArgs.Empty);
            }
            else
            {
                ShowErrorMsg("请先连接采集卡", -1);
            }
        }

        private void sgConfigSaveBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null || !_currentSGCard.VkCpIsConnected()) return;

            // Suggested file name for the dialog; the user can change it.
            string name = "SGFeatureFile.cfg";
            using (var dialog = new SaveFileDialog())
            {
                dialog.Title = "保存采集卡配置参数文件";
                dialog.FileName = name;
                dialog.Filter = "配置文件|*.cfg";

                // Cancelling the dialog writes nothing and shows nothing.
                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    // The card writes its own configuration to the chosen path.
                    var result = _currentSGCard.VkCpConfigSave(dialog.FileName);
                    if (result != 0)
                    {
                        ShowErrorMsg("保存采集卡配置参数文件失败", result);
                        return;
                    }

                    MessageBox.Show($"采集卡配置参数已成功保存至: \n{dialog.FileName}",
                                $"保存成功",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information);
                }
            }
        }

        private void sgConfigLoadBtn_Click(object sender, EventArgs e)
        {
            if (_currentSGCard == null || !_currentSGCard.VkCpIsConnected()) return;

            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Title = "加载采集卡配置参数文件";
                dialog.Filter = "配置文件|*.cfg|所有文件|*.*";
                // CheckFileExists makes the dialog itself refuse a path that does not exist.
                dialog.CheckFileExists = true;

                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    // The card reads the file itself; on success a confirmation is shown.
                    var result = _currentSGCard.VkCpConfigLoad(dialog.FileName);
                    if (result != 0)
                    {
                        ShowErrorMsg("加载采集卡配置参数文件失败", result);
                        return;
                    }

                    MessageBox.Show($"采集卡配置参数已从文件加载: \n{dialog.FileName}",
                                   $"加载成功",
                                   MessageBoxButtons.OK,
                                   MessageBoxIcon.Information);
                }
            }
        }

        /// <summary>
        /// Opens the selected camera with its own context block and disconnect callback. Unlike the
        /// card, no grab mode, memory pool or image callback is set up for it.
        /// </summary>
        private void camConnectBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null)
            {
                ShowErrorMsg("请先选择相机", -1);
                return;
            }

            // 创建上下文
            tmpContext context = new tmpContext() { camera = _currentCamera, form = this.Handle };
            IntPtr pContext = Marshal.AllocHGlobal(Marshal.SizeOf(context));
            Marshal.StructureToPtr(context, pContext, false);

            var result = _currentCamera.VkCpConnectCamera(_camDisconnectCallbackDelegate, pContext);
            if (result != 0)
            {
                Marshal.FreeHGlobal(pContext);
                ShowErrorMsg("相机打开失败", result);
                return;
            }

            // Kept apart from the card's block so that each disconnect frees only its own block.
            _camConnectContextPtr = pContext;

            UpdateUI();

            // 自动获取所有参数
            camGetParamBtn_Click(null, EventArgs.Empty);
        }

        /// <summary>
        /// Closes the camera and frees its connect block whatever the disconnect returned.
        /// </summary>
        private void camDisconnectBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null) return;

            var result = _currentCamera.VkCpDisconnectCamera();
            if (result != 0)
            {
                ShowErrorMsg("相机关闭失败", result);
            }

            // 清除上下文
            if (_camConnectContextPtr != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_camConnectContextPtr);
                _camConnectContextPtr = IntPtr.Zero;
            }

            UpdateUI();
        }

        /// <summary>
        /// Same lookup as for the card list, applied to _currentCamera.
        /// </summary>
        private void camListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (camListBox.SelectedItem == null) return;

            VisionKitApi.Camera device = null;
            string deviceName = camListBox.SelectedItem.ToString();
            if (_deviceDic.TryGetValue(deviceName, out device))
            {
                _currentCamera = device;
            }
        }

        /// <summary>
        /// Refills the camera controls. Exposure, frame rate and gain are read as unsigned
        /// integers, and ROI enable is read as a boolean.
        /// </summary>
        private void camGetParamBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null) return;

            if (_currentCamera.VkCpIsConnected())
            {
                setupEnumComboBox(_currentCamera, "AcquisitionMode", acqModeCombo, "获取Acquisition Mode失败");
                setupEnumComboBox(_currentCamera, "TriggerMode", triModeCombo, "获取Trigger Mode失败");
                setupEnumComboBox(_currentCamera, "TriggerSource", triSourceCombo, "获取Trigger Source失败");
                setupEnumComboBox(_currentCamera, "FlipMode", flipModeCombo, "获取Flip Mode失败");
                setupEnumComboBox(_currentCamera, "PixelFormat", pixelFormatCombo, "获取Pixel Format失败");
                setupIntTextBox(_currentCamera, "AcquisitionFrameCount", acqFrameCntText, "获取Acquisition Frame Count失败");
                setupIntTextBox(_currentCamera, "ROIX", offsetXText, "获取ROI X失败");
                setupIntTextBox(_currentCamera, "ROIY", offsetYText, "获取ROI Y失败");
                setupIntTextBox(_currentCamera, "ROIWidth", widthText, "获取ROI Width失败");
                setupIntTextBox(_currentCamera, "ROIHeight", heightText, "获取ROI Height失败");
                setupIntTextBox(_currentCamera, "ExposureTime", expoEdit, "获取Exposure Time失败");
                setupIntTextBox(_currentCamera, "FrameRate", frameRateEdit, "获取Frame Rate失败");
                setupIntTextBox(_currentCamera, "Gain", gainEdit, "获取Gain失败");
                // Setting Checked raises roiEnableCheck_CheckedChanged, which enables or disables
                // the four ROI boxes.
                setupBoolCheckBox(_currentCamera, "ROIEnable", roiEnableCheck, "获取ROI Enable失败");

                // Runs after the combos are refilled, so the trigger source and ROI enable states
                // follow the values just read.
                UpdateUI();
            }
            else
            {
                ShowErrorMsg("请先连接相机", -1);
            }
        }

        /// <summary>
        /// Writes the camera controls back, then reads them all again so the boxes show what the
        /// camera accepted.
        /// </summary>
        private void camSetParamBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null) return;

            if (_currentCamera.VkCpIsConnected())
            {
                setEnumFeature(_currentCamera, "AcquisitionMode", acqModeCombo, "设置Acquisition Mode失败");
                setEnumFeature(_currentCamera, "TriggerMode", triModeCombo, "设置Trigger Mode失败");
                setEnumFeature(_currentCamera, "FlipMode", flipModeCombo, "设置Flip Mode失败");
                setEnumFeature(_currentCamera, "PixelFormat", pixelFormatCombo, "设置PixelFormat失败");
                // TriggerSource is written only when the selected mode, with trailing NULs
                // trimmed, is exactly "HardwareTrigger"; with no selection the comparison is
                // false.
                if (triModeCombo.SelectedItem?.ToString().TrimEnd('\0') == "HardwareTrigger")
                {
                    setEnumFeature(_currentCamera, "TriggerSource", triSourceCombo, "设置Trigger Source失败");
                }
                setIntFeature(_currentCamera, "AcquisitionFrameCount", acqFrameCntText, "设置Acquisition Frame Count失败");
                setIntFeature(_currentCamera, "ExposureTime", expoEdit, "设置Exposure Time失败");
                setIntFeature(_currentCamera, "FrameRate", frameRateEdit, "设置Frame Rate失败");
                setIntFeature(_currentCamera, "Gain", gainEdit, "设置Gain失败");
                // ROI enable is written before the rectangle, and the four ROI values are written
                // only while the box is ticked.
                setBoolFeature(_currentCamera, "ROIEnable", roiEnableCheck, "设置ROI Enable失败");
                if (roiEnableCheck.Checked)
                {
                    setIntFeature(_currentCamera, "ROIX", offsetXText, "设置ROI X失败");
                    setIntFeature(_currentCamera, "ROIY", offsetYText, "设置ROI Y失败");
                    setIntFeature(_currentCamera, "ROIWidth", widthText, "设置ROI Width失败");
                    setIntFeature(_currentCamera, "ROIHeight", heightText, "设置ROI Height失败");
                }

                camGetParamBtn_Click(null, EventArgs.Empty);
            }
            else
            {
                ShowErrorMsg("请先连接相机", -1);
            }
        }

        /// <summary>
        /// Sends the camera's AcquisitionCmd command feature once per click; the button ignores
        /// clicks unless the camera is connected.
        /// </summary>
        private void multiFrameBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected()) return;

            var result = _currentCamera.VkCpExecuteFeatureCommand("AcquisitionCmd");
            if (result != 0)
            {
                ShowErrorMsg("执行Multi Frame Acquisition指令失败", result);
            }
        }

        private void triSoftwareBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected()) return;

            // Runs the TriggerSoftware command once per click.
            var result = _currentCamera.VkCpExecuteFeatureCommand("TriggerSoftware");
            if (result != 0)
            {
                ShowErrorMsg("执行Trigger Software指令失败", result);
            }
        }

        private void camConfigSaveBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected()) return;

            // Same save flow as the card's, with its own default file name.
            string name = "CameraFeatureFile.cfg";
            using (var dialog = new SaveFileDialog())
            {
                dialog.Title = "保存相机配置参数文件";
                dialog.FileName = name;
                dialog.Filter = "配置文件|*.cfg";

                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    var result = _currentCamera.VkCpConfigSave(dialog.FileName);
                    if (result != 0)
                    {
                        ShowErrorMsg("保存相机配置参数文件失败", result);
                        return;
                    }

                    MessageBox.Show($"相机配置参数已成功保存至: \n{dialog.FileName}",
                                $"保存成功",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information);
                }
            }
        }

        private void camConfigLoadBtn_Click(object sender, EventArgs e)
        {
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected()) return;

            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Title = "加载相机配置参数文件";
                dialog.Filter = "配置文件|*.cfg|所有文件|*.*";
                dialog.CheckFileExists = true;

                if (dialog.ShowDialog() == DialogResult.OK)
                {
                    // Same load flow as the card's, applied to the camera.
                    var result = _currentCamera.VkCpConfigLoad(dialog.FileName);
                    if (result != 0)
                    {
                        ShowErrorMsg("加载相机配置参数文件失败", result);
                        return;
                    }

                    MessageBox.Show($"相机配置参数已从文件加载: \n{dialog.FileName}",
                                   $"加载成功",
                                   MessageBoxButtons.OK,
                                   MessageBoxIcon.Information);
                }
            }
        }

        private void triModeCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Enables the trigger source combo only for hardware trigger mode.
            UpdateTriggerSourceEnable();
        }

        private void roiEnableCheck_CheckedChanged(object sender, EventArgs e)
        {
            // Enables the four ROI boxes only while the box is ticked.
            UpdateROIEnable();
        }

        /// <summary>
        /// The event can be raised off the UI thread. In that case the same arguments are posted
        /// with BeginInvoke and this call returns at once.
        /// </summary>
        private void OnImageProcessed(object sender, ImageReceivedEventArgs e)
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<object, ImageReceivedEventArgs>(OnImageProcessed), sender, e);
                return;
            }

            // Runs only on the UI thread, so the PictureBox and the label can be touched directly.
            DisplayImage(e.ProcessedBitmap);
            UpdateStatistics(e.ImageStats);
        }

        /// <summary>
        /// Replaces the shown image and disposes the previous one; a null bitmap leaves the current
        /// picture in place.
        /// </summary>
        private void DisplayImage(Bitmap bitmap)
        {
            if (bitmap != null && pictureBox != null)
            {
                // 释放原有图像资源
                if (pictureBox.Image != null)
                {
                    Image oldImage = pictureBox.Image;
                    // The image is detached before it is disposed, so the PictureBox never paints
                    // a disposed bitmap.
                    pictureBox.Image = null;
                    oldImage.Dispose();
                }

                // 设置当前图像
                pictureBox.Image = bitmap;
            }
        }

        /// <summary>
        /// Has its own thread check so that it can also be called from a thread other than the UI
        /// thread.
        /// </summary>
        private void UpdateStatistics(VisionKitApi.STATISTICS stats)
        {
            if (imgLabelTip.InvokeRequired)
            {
                imgLabelTip.BeginInvoke(new Action(() => UpdateStatistics(stats)));
                return;
            }

            if (imgLabelTip != null)
            {
                // The five STATISTICS counters fill tipText in the order of its placeholders.
                imgLabelTip.Text = string.Format(tipText,
                    stats.imagesCount, stats.imagesErrCount, stats.imagesLostCount, stats.segmentsLostCount, stats.segmentsResendCount);
            }
        }

        /// <summary>
        /// Recomputes which controls are enabled from the live state of the devices, not from
        /// stored flags. Every connect, disconnect and grab handler calls it after acting.
        /// </summary>
        private void UpdateUI()
        {
            // 采集卡控件
            bool sgOpen = false;
            bool sgRunning = false;
            if (_currentSGCard != null)
            {
                // A null card counts as not connected and not grabbing.
                sgOpen = _currentSGCard.VkCpIsConnected();
                sgRunning = _currentSGCard.VkCpIsGrabbing();
            }
            sgListBox.Enabled = !sgOpen;
            sgConnectBtn.Enabled = !sgOpen;
            sgDisconnectBtn.Enabled = sgOpen;
            imgCaptureGrp.Enabled = sgOpen;
            imgSaveGrp.Enabled = sgOpen;
            sgParamConfigGrp.Enabled = sgOpen;
            // These boxes are locked while grabbing, matching sgSetParamBtn_Click, which skips
            // them then.
            camLinkConfigBox.Enabled = !sgRunning;
            camColorTypeBox.Enabled = !sgRunning;
            camPixelDepthBox.Enabled = !sgRunning;
            camScanTypeBox.Enabled = !sgRunning;
            tapGeometryBox.Enabled = !sgRunning;
            horizontalEdit.Enabled = !sgRunning;
            verticalEdit.Enabled = !sgRunning;
            // Connected and grabbing gives "Acquiring Images", connected alone gives "Connected",
            // otherwise "Disconnected".
            sgStatusTip.Text = sgOpen ? sgRunning ? "Acquiring Images" : "Connected" : "Disconnected";
            // Re-evaluated here because the scan type box's content may have changed.
            UpdateLineTriggerGrpEnable();

            // 相机控件
            bool camOpen = false;
            if (_currentCamera != null)
            {
                camOpen = _currentCamera.VkCpIsConnected();
            }
            camListBox.Enabled = !camOpen;
            camConnectBtn.Enabled = !camOpen;
            camDisconnectBtn.Enabled = camOpen;
            imgCaptureGrp.Enabled = camOpen;
            triggerCtrlGrp.Enabled = camOpen;
            camParamConfigGrp.Enabled = camOpen;
            camGetParamBtn.Enabled = camOpen;
            camSetParamBtn.Enabled = camOpen;
            camStatusTip.Text = camOpen ? "Connected" : "Disconnected";
            // Applied after the camera groups are enabled, so each dependent control follows its
            // selector.
            UpdateTriggerSourceEnable();
            UpdateROIEnable();
        }

        // 设备断开回调
        private void SGDisConnectCallback(uint uevent, IntPtr context)
        {
            // 采集卡断开与相机断开处理相同
            CamDisConnectCallback(uevent, context);
        }

        /// <summary>
        /// The card's disconnect callback ends here too. Only reading the context happens in the
        /// callback itself; all UI and device teardown is posted to the form's thread.
        /// </summary>
        private void CamDisConnectCallback(uint uevent, IntPtr context)
        {
            // 解析上下文
            tmpContext disConnContext = (tmpContext)Marshal.PtrToStructure(context, typeof(tmpContext));
            // FromHandle returns null once the window handle is gone. In that case, or when the
            // device is neither the current camera nor the current card, only the context is freed.
            Form1 form = Control.FromHandle(disConnContext.form) as Form1;
            // If the window is gone, or the device in the block is neither current selection, only
            // this block is freed and nothing else changes.
            if (form == null || (form._currentCamera != disConnContext.camera && form._currentSGCard != disConnContext.camera))
            {
                // 释放上下文
                Marshal.FreeHGlobal(context);
                return;
            }

            // 更新UI
            form.BeginInvoke(new Action(() =>
            {
                // Code -1 makes the message visible.
                ShowErrorMsg("相机连接断开", -1);

                // 清空相机和采集卡列表
                camListBox.Items.Clear();
                sgListBox.Items.Clear();

                // 释放之前的所有相机
                foreach (var item in _deviceDic.Values)
                {
                    // Any device still connected is disconnected, and every device is released.
                    if (item.VkCpIsConnected())
                    {
                        item.VkCpDisconnectCamera();
                    }
                    item.VkCpCameraRelease();
                }
                _deviceDic.Clear();
                _currentSGCard = null;
                _currentCamera = null;

                // 释放上下文, only now that every device has stopped. context is the block of the
                // device that dropped; the other device was disconnected above, so its block goes
                // too, and both fields are cleared to stop a second free.
                Marshal.FreeHGlobal(context);
                // Example: the card drops while the camera is connected. Then context equals
                // _connectContextPtr, so that field is skipped, the camera's block is freed, and
                // both fields are zeroed.
                if (form._connectContextPtr != context && form._connectContextPtr != IntPtr.Zero)
                    Marshal.FreeHGlobal(form._connectContextPtr);
                if (form._camConnectContextPtr != context && form._camConnectContextPtr != IntPtr.Zero)
                    Marshal.FreeHGlobal(form._camConnectContextPtr);
                form._connectContextPtr = IntPtr.Zero;
                form._camConnectContextPtr = IntPtr.Zero;
                // Any grab block is freed as well, because the card holding it has just been
                // disconnected.
                if (form._grabContextPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(form._grabContextPtr);
                    form._grabContextPtr = IntPtr.Zero;
                }

                // With both selections null, UpdateUI shows both devices as disconnected and
                // enables the connect buttons.
                UpdateUI();
            }));
        }

        // 采集卡的图像回调
        private void ImageCallback(VisionKitApi.Image image, IntPtr context)
        {
            // 解析上下文
            tmpContext grabContext = (tmpContext)Marshal.PtrToStructure(context, typeof(tmpContext));
            // The block is the one passed to VkCpStartGrab, holding the card and the window
            // handle.
            Form1 form = Control.FromHandle(grabContext.form) as Form1;
            // If the window is gone or the selected card has changed, the frame is released here;
            // otherwise it goes to ProcessImage without being released in this method.
            if (form == null || form._currentSGCard != grabContext.camera)
            {
                // 释放图像
                image.VkCpImageRelease();
                return;
            }

            // 更新图像处理器
            form.imageProcessor.ProcessImage(image);
        }

        /// <summary>
        /// A code of 0 shows nothing. Any other code is shown as 64-bit hexadecimal, so -1 appears
        /// as 0xFFFFFFFFFFFFFFFF.
        /// </summary>
        public static void ShowErrorMsg(string message, long errorCode)
        {
            if (errorCode != 0)
                MessageBox.Show($"{message}: Error = 0x{errorCode:X}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        private void setupBoolCheckBox(VisionKitApi.Camera dev, string feature, CheckBox box, string errorMsg)
        {
            // The box is cleared first, so a failed read leaves it unticked.
            box.Checked = false;
            uint value = 0;
            int result = dev.VkCpGetFeatureBoolean(feature, ref value);
            if (result == 0)
            {
                box.Checked = value != 0;
            }
            else
            {
                ShowErrorMsg(errorMsg, result);
            }
        }

        /// <summary>
        /// Clears the box and fills it with the feature's enum entries. It then sets the text to
        /// the current entry, so a failed read leaves the text empty, and setEnumFeature skips
        /// empty boxes.
        /// </summary>
        private void setupEnumComboBox(VisionKitApi.Camera dev, string feature, ComboBox box, string errorMsg)
        {
            box.Items.Clear();
            box.ResetText();

            // 获取枚举类型节点所有值
            int num = 20;
            int result = 0;
            string[] vArray = new string[num];

            if ((result = dev.VkCpGetCameraFeatureEnumArray(feature, vArray, ref num)) == 0)
            {
                // Only the first num entries are added. Elsewhere the code trims '\0' from
                // SelectedItem text before comparing it with names such as "AreaScan".
                for (uint i = 0; i < num; i++)
                {
                    box.Items.Add(vArray[i]);
                }

                // 选中当前节点值
                byte[] str = new byte[128];
                // The current value is written into a 128-byte buffer starting at its first byte.
                result = dev.VkCpGetFeatureEnum(feature, ref str[0]);
                if (result == 0)
                {
                    // The whole 128-byte buffer is decoded and its trailing NULs trimmed, so the
                    // text matches its entry in the list.
                    box.Text = System.Text.Encoding.Default.GetString(str, 0, str.Length).TrimEnd('\0');
                }
                else
                {
                    ShowErrorMsg(errorMsg, result);
                }
            }
            else
            {
                ShowErrorMsg(errorMsg, result);
            }
        }

        private void setupIntTextBox(VisionKitApi.Camera dev, string feature, TextBox box, string errorMsg)
        {
            // The box is emptied first, so a failed read leaves it empty, and setIntFeature then
            // writes nothing for it.
            box.Clear();

            ulong value = 0;
            int result = dev.VkCpGetFeatureInt(feature, ref value);
            if (result == 0)
            {
                // The unsigned value is shown as decimal text, which ulong.TryParse in
                // setIntFeature reads back.
                box.Text = Convert.ToString(value);
            }
            else
            {
                ShowErrorMsg(errorMsg, result);
            }
        }

        private void setupDoubleTextBox(VisionKitApi.Camera dev, string feature, TextBox box, string errorMsg)
        {
            box.Clear();

            double value = 0;
            int result = dev.VkCpGetFeatureDouble(feature, ref value);
            if (result == 0)
            {
                // Convert.ToString and double.TryParse in setDoubleFeature both use the current
                // culture, so a shown value reads back as the same number.
                box.Text = Convert.ToString(value);
            }
            else
            {
                ShowErrorMsg(errorMsg, result);
            }
        }

        private void setBoolFeature(VisionKitApi.Camera dev, string feature, CheckBox box, string errorMsg)
        {
            // Nothing is written while the checkbox is disabled, or while its parent group is
            // disabled.
            if (!box.Enabled) return;

            // true becomes 1 and false becomes 0.
            uint value = Convert.ToUInt32(box.Checked);
            int result = dev.VkCpSetFeatureBoolean(feature, value);
            if (result != 0)
            {
                ShowErrorMsg(errorMsg, result);
            }
        }

        private void setEnumFeature(VisionKitApi.Camera dev, string feature, ComboBox box, string errorMsg)
        {
            // An empty box, such as one whose read failed, is left unwritten.
            if (box.Text != string.Empty)
            {
                VisionKitApi.FEATURETYPEINFO featureInfo;
                featureInfo = new VisionKitApi.FEATURETYPEINFO();
                int result = dev.VkCpGetFeatureInfo(feature, ref featureInfo);
                if (result == 0)
                {
                    // The feature's type is checked first, so a name that is not an enum node is
                    // reported rather than written.
                    if (featureInfo.type == VisionKitApi.Feature_Type.IEnumeration)
                    {
                        // The shown text is written, whether chosen from the list or read back; the
                        // device refuses a name it does not know.
                        result = dev.VkCpSetFeatureEnum(feature, box.Text);
                        if (result != 0)
                        {
                            ShowErrorMsg(errorMsg, result);
                        }
                    }
                    else
                    {
                        ShowErrorMsg("不是枚举类型节点", -1);
                    }
                }
                else
                {
                    ShowErrorMsg("获取节点失败", result);
                }
            }
        }

        private void setIntFeature(VisionKitApi.Camera dev, string feature, TextBox box, string errorMsg)
        {
            // An empty box is skipped, so a feature whose read failed is not written back.
            if (box.Text != string.Empty)
            {
                // Text such as "12.5" or "-5" is no unsigned integer and is reported like a
                // refused value.
                ulong value;
                // -1 marks text that is not an unsigned integer, which ShowErrorMsg then reports.
                int result = ulong.TryParse(box.Text, out value) ? dev.VkCpSetFeatureInt(feature, value) : -1;
                if (result != 0)
                {
                    ShowErrorMsg(errorMsg, result);
                }
            }
        }

        private void setDoubleFeature(VisionKitApi.Camera dev, string feature, TextBox box, string errorMsg)
        {
            if (box.Text != string.Empty)
            {
                double value;
                // A value such as "abc" fails the parse and is reported with code -1 instead of
                // being written.
                int result = double.TryParse(box.Text, out value) ? dev.VkCpSetFeatureDouble(feature, value) : -1;
                if (result != 0)
                {
                    ShowErrorMsg(errorMsg, result);
                }
            }
        }

        private void UpdateTriggerSourceEnable()
        {
            // With no mode selected, the source combo stays disabled.
            if (triModeCombo.SelectedItem == null)
            {
                triSourceCombo.Enabled = false;
                return;
            }

            // Trailing NULs from the device's enum entries are trimmed before the comparison.
            bool hardwareTrigger = triModeCombo.SelectedItem.ToString().TrimEnd('\0') == "HardwareTrigger";
            triSourceCombo.Enabled = hardwareTrigger;
        }

        private void UpdateROIEnable()
        {
            // The checkbox alone drives the four ROI boxes; camSetParamBtn_Click also writes them
            // only when it is ticked.
            bool isEnable = roiEnableCheck.Checked;
            offsetXText.Enabled = isEnable;
            offsetYText.Enabled = isEnable;
            widthText.Enabled = isEnable;
            heightText.Enabled = isEnable;
        }

        private void UpdateLineTriggerGrpEnable()
        {
            // With no scan type selected, the whole line trigger group is disabled.
            if (camScanTypeBox.SelectedItem == null)
            {
                lineTriggerGrp.Enabled = false;
                return;
            }

            // Every scan type other than "AreaScan" enables the line trigger group.
            bool areaType = camScanTypeBox.SelectedItem.ToString().TrimEnd('\0') == "AreaScan";
            lineTriggerGrp.Enabled = !areaType;
        }

        /// <summary>
        /// Maps each save type to the suffix used in file names and filters; any other value gets
        /// ".dat".
        /// </summary>
        public static string SuffixToString(SAVE_IMAGE_TYPE type)
        {
            switch (type)
            {
                case SAVE_IMAGE_TYPE.Image_Raw: return ".raw";
                case SAVE_IMAGE_TYPE.Image_Bmp: return ".bmp";
                case SAVE_IMAGE_TYPE.Image_Png: return ".png";
                case SAVE_IMAGE_TYPE.Image_Jpeg: return ".jpeg";
                case SAVE_IMAGE_TYPE.Image_Tif: return ".tif";
                default: return ".dat";
            }
        }

        /// <summary>
        /// Example: Image_Jpeg gives "jpeg", so the filter is "JPEG 文件|*.jpeg|所有文件|*.*".
        /// </summary>
        private string GenerateFileFilter(SAVE_IMAGE_TYPE type)
        {
            string suffix = SuffixToString(type).TrimStart('.');
            return $"{suffix.ToUpper()} 文件|*.{suffix}|所有文件|*.*";
        }

        // 保存图片
        public int SaveImageToFile(SAVE_IMAGE_TYPE type)
        {
            // Both a non-zero length and a live buffer are required; after FormClosing the buffer
            // pointer is zero.
            if (m_saveImageLen == 0 || m_saveImageBuf == IntPtr.Zero)
            {
                ShowErrorMsg("没有可用的图像数据", -1);
                return -1;
            }
            m_isSaving = true;
            // The metadata describes the buffer in place: width, height and format come from
            // m_saveImgInfo, and the length from m_saveImageLen.
            IMAGE_META pstImage = new IMAGE_META()
            {
                nWidth = m_saveImgInfo.width,
                nHeight = m_saveImgInfo.height,
                enPixelFormat = (IMAGE_META_FORMAT)m_saveImgInfo.format,
                pImageBuffer = m_saveImageBuf,
                nImageBufferLength = (uint)m_saveImageLen
            };

            // The method value and a quality of 98 go unchanged to VkWriteImage with the chosen
            // type.
            SAVE_IMAGE_PARAM mImageSaveParam = new SAVE_IMAGE_PARAM()
            {
                enImageType = type,
                iMethodValue = 1,
                nQuality = 98
            };

            // Example: a 640x512 image saved as PNG suggests "Image_w640_h512.png".
            string defaultName = $"Image_w{m_saveImgInfo.width}_h{m_saveImgInfo.height}{SuffixToString(type)}";

            SaveFileDialog saveDlg = new SaveFileDialog
            {
                Title = "保存图像",
                FileName = defaultName,
                Filter = GenerateFileFilter(type),
            };

            int retValue = 0;
            // The form owns the dialog; cancelling skips the write and returns 0.
            if (saveDlg.ShowDialog(this) == DialogResult.OK)
            {
                retValue = VkWriteImage(ref pstImage, ref mImageSaveParam, saveDlg.FileName);
            }
            // The dialog is disposed by hand here because no using block surrounds it.
            saveDlg.Dispose();
            m_isSaving = false;
            return retValue;
        }

        /// <summary>
        /// Block layout copied into unmanaged memory for the connect and grab calls. The callbacks
        /// read it back, compare camera with _currentCamera and _currentSGCard, and turn form back
        /// into the Form1 with Control.FromHandle.
        /// </summary>
        private struct tmpContext
        {
            /// <summary>
            /// The device is marshalled as an IUnknown interface pointer inside the block.
            /// </summary>
            [MarshalAs(UnmanagedType.IUnknown)]
            public VisionKitApi.Camera camera;
            /// <summary>
            /// The form's window Handle; FromHandle gives null once that window is gone.
            /// </summary>
            public IntPtr form;
        }
    }
}
