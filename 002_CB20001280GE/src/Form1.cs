/*
 * Lets the user find GigE cameras, connect to one, stream its images and read or write its
 * features by name. Enumeration fills a name-to-camera dictionary and the list box, and selecting
 * a list entry sets the current camera that every button acts on. Connecting and starting a grab
 * each copy the camera and the form's window handle into a separate unmanaged block, which native
 * code passes back to the disconnect and image callbacks. Each callback uses that block to find
 * the form, drops events from any camera other than the current one, and hands images to
 * ImageProcessor. ImageProcessor's ImageProcessed event is marshalled onto the UI thread to show
 * the bitmap and the frame counters, while UpdateUI derives every enable state from whether the
 * current camera is connected and grabbing.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Text;
using VisionKitApi;
using System.Runtime.InteropServices;
using System.Drawing.Imaging;
using System.Drawing;


namespace CB2000_1280GE
{
    public partial class Form1 : Form
    {
        
        //当前设备
        public Camera CurrentCamera
        {
            get
            {
                // Null until a list selection matches a dictionary entry; enumeration and the
                // disconnect callback set it back to null.
                return _currentCamera;
            }
        }
        /// <summary>
        /// Built in the constructor with this form; ImageCallback hands every image from the
        /// current camera to it, and its ImageProcessed event is subscribed in the constructor and
        /// unsubscribed in FormClosing.
        /// </summary>
        public readonly ImageProcessor imageProcessor;
        /// <summary>
        /// Keyed by the NUL-trimmed ASCII name read during enumeration; a name reported twice in
        /// one enumeration makes Dictionary.Add throw ArgumentException.
        /// </summary>
        private Dictionary<string, Camera> _deviceDic = new Dictionary<string, Camera>();
        private CardManager _cardMgr = new CardManager();
        /// <summary>
        /// The callbacks compare this by reference with the camera stored in their context block,
        /// so changing it makes later events from the old camera get dropped.
        /// </summary>
        private Camera _currentCamera;
        public IMAGEINFO m_saveImgInfo = new IMAGEINFO();
        /// <summary>
        /// Holds 536,870,912 bytes (512 MiB) of unmanaged memory allocated in the constructor;
        /// FormClosing frees it and resets it to Zero so a second free is skipped.
        /// </summary>
        public IntPtr m_saveImageBuf = IntPtr.Zero;
        public int m_saveImageLen = 0;
        public bool m_isSaving = false;
      
        //回调函数委托
        private DisConnectCallbackFunc _disconnectCallbackDelegate;
        /// <summary>
        /// Both delegates live in fields for the life of the form so the garbage collector cannot
        /// reclaim them while native code holds function pointers made from them.
        /// </summary>
        private Camera.CallbackFunction _imageCallbackDelegate;

        //用于获取连接断开和图像回调中的Handle值
        private IntPtr _connectContextPtr = IntPtr.Zero;
        /// <summary>
        /// Zero means no block is held; disconnect, stop grab, the disconnect callback and
        /// FormClosing each free a non-Zero block and reset the field, so a block is never freed
        /// twice through these fields.
        /// </summary>
        private IntPtr _grabContextPtr = IntPtr.Zero;

        /// <summary>
        /// InitializeComponent must run first because everything after it touches controls; the
        /// processor and both delegates exist before any camera can connect.
        /// </summary>
        public Form1()
        {
            InitializeComponent();

           
            // The fixed border and disabled maximize keep the window at its designed size, since
            // every control sits at a fixed position.
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.FormClosing += new FormClosingEventHandler(Form1_FormClosing);
            imageProcessor = new ImageProcessor(this);
            imageProcessor.ImageProcessed += OnImageProcessed;

            //实例化相机连接断开和采集图像的委托
            _disconnectCallbackDelegate = new DisConnectCallbackFunc(DisConnectCallback);
            // The same delegate instance is reused for every connect, so one field keeps it alive
            // for all cameras.
            _imageCallbackDelegate = new Camera.CallbackFunction(ImageCallback);

            //开辟一段空间存储原始图像
            m_saveImageBuf = Marshal.AllocHGlobal(536870912);

            //初始界面设置
            connectBtn.Enabled = false;
            // Unlike UpdateUI, which enables connectBtn whenever no camera is connected, this
            // start state keeps connect off until the first enumeration.
            disconnectBtn.Enabled = false;
            imgCaptureGrp.Enabled = false;
            triggerCtrlGrp.Enabled = false;
            paramConfigGrp.Enabled = false;
         
            devStatusTip.Text = "Disconnected";
            // Fills the five counters with zeros, so the label reads as all counts zero before any
            // frame arrives.
            imgLabelTip.Text = string.Format(tipText, 0, 0, 0, 0, 0);
        }

        /// <summary>
        /// Order: disconnect and release every enumerated camera (release happens even when not
        /// connected), free both callback contexts once no camera can call back, free the image
        /// buffer, then unsubscribe from imageProcessor.
        /// </summary>
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            //释放相机句柄
            foreach (var device in _deviceDic.Values)
            {
                if (device.VkCpIsConnected())
                {
                    device.VkCpDisconnectCamera();
                }
                device.VkCpCameraRelease();
            }
            _deviceDic.Clear();

            //释放掉开辟的空间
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

            //释放空间
            if (m_saveImageBuf != IntPtr.Zero)
            {
                // Freed only after every camera was released above, so no callback can still be
                // running against it from those cameras.
                Marshal.FreeHGlobal(m_saveImageBuf);
                m_saveImageBuf = IntPtr.Zero;
            }

            //防止相机连接断开和采集断开之后该委托还会被使用
            imageProcessor.ImageProcessed -= OnImageProcessed;
            // Dropping the delegate references comes last, after every camera was released and the
            // processor unsubscribed.
            _disconnectCallbackDelegate = null;
            _imageCallbackDelegate = null;
        }

        /// <summary>
        /// Order matters: the current camera is disconnected through disconnectBtn_Click first,
        /// then every camera is released, then enumeration rebuilds the dictionary and list, and
        /// selecting the first entry picks the new current camera before UpdateUI runs.
        /// </summary>
        private void enumBtn_Click(object sender, EventArgs e)
        {
            //执行垃圾回收
            System.GC.Collect();

            //清除界面节点显示
            devListBox.Items.Clear();
            devListBox.ResetText();

            //清除之前保存的相机句柄
            if (_currentCamera != null && _currentCamera.VkCpIsConnected())
            {
                // Disconnecting through the button also frees the connect and grab context blocks.
                disconnectBtn_Click(null, EventArgs.Empty);
            }
            foreach (var device in _deviceDic.Values)
            {
                if (device.VkCpIsConnected())
                {
                    device.VkCpDisconnectCamera();
                }
                device.VkCpCameraRelease();
            }
            _deviceDic.Clear();
            // The released camera is no longer current; the first camera found becomes it.
            _currentCamera = null;

            //重新枚举连接的相机
            int iCameraCounts = _cardMgr.VkCpEnumCameraByType((int)Device_Type.DeviceTypeGigE);
            // Each index below the count reported for GigE devices is looked up by name; an index
            // whose name comes back empty is skipped.
            for (int i = 0; i < iCameraCounts; ++i)
            {
                //根据搜索到的节点数目进行扫描
                byte[] sCameraName = new byte[128];
                // The name is written into a 128-byte buffer passed by reference to its first
                // element; a 20-character name leaves 108 trailing NUL bytes for TrimEnd to strip
                // before the name is used as a key.
                _cardMgr.VkCpGetCameraNameByIndex(i, ref sCameraName[0], sCameraName.Length);

                string sCameraNameStr = Encoding.ASCII.GetString(sCameraName).TrimEnd('\0');
                if (!string.IsNullOrEmpty(sCameraNameStr))
                {
                    Camera tmpCamera = _cardMgr.VkCpGetCameraByName(sCameraNameStr);
                    // The same string is the dictionary key and the list text, which lets
                    // devListBox_SelectedIndexChanged look the camera up from the selected item.
                    _deviceDic.Add(sCameraNameStr, tmpCamera);
                    devListBox.Items.Add(sCameraNameStr);
                }

            }

            //未发现相机时给出提示
            if (_deviceDic.Count == 0)
            {
                // -1 is non-zero, so ShowErrorMsg shows the box even though no call failed.
                ShowErrorMsg("没有找到可用设备", -1);
            }

            //默认选择第一个节点
            if (devListBox.Items.Count > 0)
            {
                // Setting SelectedIndex raises SelectedIndexChanged, which makes the first camera
                // current; with no items _currentCamera stays null and connect reports that a
                // camera must be chosen.
                devListBox.SelectedIndex = 0;
            }

            //设置按键使能
            UpdateUI();
        }

        /// <summary>
        /// Connect, then callback grab mode, then callback registration, then UpdateUI and a read
        /// of every feature; any failing step shows an error and returns before the later steps.
        /// </summary>
        private void connectBtn_Click(object sender, EventArgs e)
        {
            if (null == _currentCamera)
            {
                ShowErrorMsg("请先选择相机", -1);
                return;
            }

            //创建一个长度为Handle加上form长度的buf区
            tmpContext tmpStruct = new tmpContext();
            tmpStruct.camera = _currentCamera;
            // The window handle lets the static-looking callback code find this form again with
            // Form.FromHandle, and the camera lets it check that the event belongs to the current
            // camera.
            tmpStruct.form = this.Handle;

            int size = Marshal.SizeOf(tmpStruct);
            IntPtr context = Marshal.AllocHGlobal(size);
            // The block is sized by Marshal.SizeOf of the struct and filled with StructureToPtr;
            // the native side receives only this pointer.
            Marshal.StructureToPtr(tmpStruct, context, false);

            //将tmpStruct传入回调函数
            int iRet = _currentCamera.VkCpConnectCamera(_disconnectCallbackDelegate, context);
            if (iRet != 0)
            {
                // Nothing holds the block after a failed connect.
                Marshal.FreeHGlobal(context);
                ShowErrorMsg("相机打开失败", iRet);
                return;
            }
            // Stored only after a successful connect, so the field never holds a block the native
            // side did not accept.
            _connectContextPtr = context;

            //设置CHUNK采集模式
            iRet = _currentCamera.VkCpSetGrabMode(GRAB_MODE.GRAB_MODE_CALLBACK);
            // Callback grab mode is set before the image callback is registered.
            if (iRet != 0)
            {
                ShowErrorMsg("采集模式设置失败", iRet);
                return;
            }

            //注册采集图像回调函数
            iRet = _currentCamera.VkCpCallBackRegister(0, _imageCallbackDelegate);
            // The image delegate is registered under index 0.
            if (iRet != 0)
            {
                ShowErrorMsg("图像采集回调注册失败", iRet);
                return;
            }

            //设置按键使能
            UpdateUI();

            //读取界面参数值
            getParamBtn_Click(null, EventArgs.Empty);
        }

        /// <summary>
        /// Both context blocks are freed even when the disconnect call reports an error, and
        /// UpdateUI then reflects whatever state the camera reports.
        /// </summary>
        private void disconnectBtn_Click(object sender, EventArgs e)
        {
            if (null == _currentCamera)
            {
                return;
            }

            int iRet = _currentCamera.VkCpDisconnectCamera();
            if (iRet != 0)
            {
                ShowErrorMsg("相机关闭失败", iRet);
            }

            //释放内存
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

            //设置按键使能
            UpdateUI();
        }

        private void devListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (null == devListBox.SelectedItem)
            {
                return;
            }

            //设置当前相机
            Camera selectedCamera = null;
            string selectedStr = devListBox.SelectedItem.ToString();
            // A selected name with no dictionary entry leaves the current camera unchanged.
            if (_deviceDic.TryGetValue(selectedStr, out selectedCamera))
            {
                _currentCamera = selectedCamera;
            }
        }

        /// <summary>
        /// Runs only when the camera is not already grabbing; every grab gets its own fresh context
        /// block, so a second click while grabbing allocates nothing.
        /// </summary>
        private void startGrabBtn_Click(object sender, EventArgs e)
        {
            if (null == _currentCamera)
            {
                return;
            }

            if (_currentCamera.VkCpIsGrabbing() == false)
            {
                //开始采集
                //指定内存区储存数据
                tmpContext tmpStruct = new tmpContext();
                tmpStruct.camera = _currentCamera;
                tmpStruct.form = this.Handle;

                int size = Marshal.SizeOf(tmpStruct);
                IntPtr context = Marshal.AllocHGlobal(size);
                Marshal.StructureToPtr(tmpStruct, context, false);
                // Kept in the field before the start call; on failure it is freed and the field
                // reset, so a failed start leaves nothing held.
                _grabContextPtr = context;

                //开始采集
                int iRet = _currentCamera.VkCpStartGrab(0, 1000, context);
                if (iRet != 0)
                {
                    Marshal.FreeHGlobal(context);
                    _grabContextPtr = IntPtr.Zero;
                    ShowErrorMsg("开始图像采集失败", iRet);
                }

                // Runs on success and failure alike, so the buttons follow the grabbing state the
                // camera reports.
                UpdateUI();
            }
        }

        /// <summary>
        /// The grab context is freed even when the stop call fails.
        /// </summary>
        private void stopGrabBtn_Click(object sender, EventArgs e)
        {
            if (null == _currentCamera)
            {
                return;
            }

            int iRet = _currentCamera.VkCpStopGrab(0);
            if (iRet != 0)
            {
                ShowErrorMsg("停止图像采集失败", iRet);
            }

            //释放
            if (_grabContextPtr != IntPtr.Zero)
            {
                Marshal.FreeHGlobal(_grabContextPtr);
                _grabContextPtr = IntPtr.Zero;
            }

            //恢复按键使能
            UpdateUI();
        }

        private void multiFrameBtn_Click(object sender, EventArgs e)
        {
            // Needs a connected current camera; otherwise the click does nothing and shows no
            // message.
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected())
            {
                return;
            }

            // Runs the camera's command feature by name; a non-zero result is shown as an error
            // code.
            int iRet = _currentCamera.VkCpExecuteFeatureCommand("MultiFrameAcquisitionCommand");
            if (iRet != 0)
            {
                ShowErrorMsg("执行Multi Frame Acquisition指令失败", iRet);
            }
        }

        private void triSoftwareBtn_Click(object sender, EventArgs e)
        {
            // Same guard as the multi-frame command: no connected current camera means a silent
            // return.
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected())
            {
                return;
            }

            //执行软触发命令
            int iRet = _currentCamera.VkCpExecuteFeatureCommand("TriggerSoftware");
            if (iRet != 0)
            {
                ShowErrorMsg("执行Trigger Software指令失败", iRet);
            }
        }

        /// <summary>
        /// Each helper clears its control before reading, so a feature that fails to read leaves
        /// its control empty or unchecked and shows one error box per failure.
        /// </summary>
        private void getParamBtn_Click(object sender, EventArgs e)
        {
            if (null == _currentCamera)
            {
                return;
            }

            // With a camera chosen but not connected the user gets a prompt instead of a read.
            if (_currentCamera.VkCpIsConnected())
            {
                //配置采集模式
                setupEnumComboBox(_currentCamera, "AcquisitionMode", acqModeCombo, "获取Acquisition Mode失败");

                //配置触发模式
                setupEnumComboBox(_currentCamera, "TriggerMode", triModeCombo, "获取Trigger Mode失败");

                //配置触发源
                setupEnumComboBox(_currentCamera, "TriggerSource", triSourceCombo, "获取Trigger Source失败");

                //配置翻转模式
                setupEnumComboBox(_currentCamera, "FlipMode", flipModeCombo, "获取Flip Mode失败");

                //配置像素格式
                setupEnumComboBox(_currentCamera, "PixelFormat", pixelFormatCombo, "获取Pixel Format失败");

                //需要单次触发的Image数量
                setupIntTextBox(_currentCamera, "AcquisitionFrameCount", acqFrameCntText, "获取Acquisition Frame Count失败");

                //设置水平偏移
                setupIntTextBox(_currentCamera, "OffsetX", offsetXText, "获取OffsetX失败");

                //设置垂直偏移
                setupIntTextBox(_currentCamera, "OffsetY", offsetYText, "获取OffsetY失败");

                //设置水平宽度
                setupIntTextBox(_currentCamera, "Width", widthText, "获取Width失败");

                //设置垂直高度
                setupIntTextBox(_currentCamera, "Height", heightText, "获取Height失败");

                //使能ROI
                setupBoolCheckBox(_currentCamera, "ROIEnable", roiEnableCheck, "获取ROI Enable失败");

                //恢复按键使能
                UpdateUI();
            }
            else
            {
                ShowErrorMsg("请先连接相机", -1);
            }
        }

        /// <summary>
        /// Writes modes first, the trigger source only for hardware trigger, then the frame count;
        /// pixel format and ROI are written only when not grabbing, and the four ROI numbers only
        /// when the box is checked.
        /// </summary>
        private void setParamBtn_Click(object sender, EventArgs e)
        {
            if (null == _currentCamera)
            {
                return;
            }

            if (_currentCamera.VkCpIsConnected())
            {
                //配置采集模式
                setEnumFeature(_currentCamera, "AcquisitionMode", acqModeCombo, "设置Acquisition Mode失败");

                //配置触发模式
                setEnumFeature(_currentCamera, "TriggerMode", triModeCombo, "设置Trigger Mode失败");

                //配置翻转模式
                setEnumFeature(_currentCamera, "FlipMode", flipModeCombo, "设置Flip Mode失败");

                //设置了硬触发才需要设置触发源
                string trModeStr = triModeCombo.SelectedItem?.ToString().TrimEnd('\0');
                // SelectedItem may be null, making trModeStr null, which never equals the literal,
                // so no trigger source is written then.
                if ("HardwareTrigger" == trModeStr)
                {
                    setEnumFeature(_currentCamera, "TriggerSource", triSourceCombo, "设置Trigger Source失败");
                }

                //需要触发的Image数量
                setIntFeature(_currentCamera, "AcquisitionFrameCount", acqFrameCntText, "设置Acquisition Frame Count失败");

                // Pixel format and ROI are skipped entirely while grabbing; their controls are
                // disabled in that state too.
                if (!_currentCamera.VkCpIsGrabbing())
                {
                    //配置像素格式
                    setEnumFeature(_currentCamera, "PixelFormat", pixelFormatCombo, "设置PixelFormat失败");

                    //使能ROI
                    setBoolFeature(_currentCamera, "ROIEnable", roiEnableCheck, "设置ROI Enable失败");

                    // The four size and offset values are written only after ROIEnable itself has
                    // been written.
                    if (roiEnableCheck.Checked)
                    {
                        //设置水平偏移
                        setIntFeature(_currentCamera, "OffsetX", offsetXText, "设置OffsetX失败");

                        //设置垂直偏移
                        setIntFeature(_currentCamera, "OffsetY", offsetYText, "设置OffsetY失败");

                        //设置水平宽度
                        setIntFeature(_currentCamera, "Width", widthText, "设置Width失败");

                        //设置垂直高度
                        setIntFeature(_currentCamera, "Height", heightText, "设置Height失败");
                    }
                }

                //设置参数后获取一遍参数，避免参数被修改
                getParamBtn_Click(null, EventArgs.Empty);
            }
            else
            {
                ShowErrorMsg("请先连接相机", -1);
            }
        }

        //保存设备配置
        private void saveConfigFileBtn_Click(object sender, EventArgs e)
        {
            // Saving needs a connected current camera; otherwise the click does nothing.
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected())
            {
                return;
            }

            //选择保存的文件
            string configSaveFile = "FeatureFile.cfg";
            using (SaveFileDialog fileDialog = new SaveFileDialog())
            {
                fileDialog.Title = "保存配置参数文件";
                fileDialog.FileName = configSaveFile;
                fileDialog.Filter = "配置文件|*.cfg";

                // A cancelled dialog writes nothing and shows nothing.
                if (fileDialog.ShowDialog() == DialogResult.OK)
                {
                    int saveRet = _currentCamera.VkCpConfigSave(fileDialog.FileName);
                    if (saveRet != 0)
                    {
                        ShowErrorMsg("保存配置参数文件失败", saveRet);
                        return;
                    }

                    MessageBox.Show(string.Format("相机配置参数已成功保存至: \n{0}", fileDialog.FileName),
                        "保存成功", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
        }

        //加载设备配置
        private void loadConfigFileBtn_Click(object sender, EventArgs e)
        {
            // Loading needs a connected current camera; otherwise the click does nothing.
            if (_currentCamera == null || !_currentCamera.VkCpIsConnected())
            {
                return;
            }

            using (OpenFileDialog fileDialog = new OpenFileDialog())
            {
                fileDialog.Title = "加载配置参数文件";
                fileDialog.Filter = "相机配置文件|*.cfg|所有文件|*.*";
                // With CheckFileExists the dialog does not return OK for a path that does not
                // exist.
                fileDialog.CheckFileExists = true;

                if(fileDialog.ShowDialog() == DialogResult.OK)
                {
                    int loadRet = _currentCamera.VkCpConfigLoad(fileDialog.FileName);
                    if (loadRet != 0)
                    {
                        ShowErrorMsg("加载配置参数文件失败", loadRet);
                        return;
                    }

                    MessageBox.Show(string.Format("相机配置参数已从文件加载: \n{0}", fileDialog.FileName),
                        "加载成功", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
        }

        //更新界面UI
        private void UpdateUI()
        {
            // Both flags stay false when no camera is current, giving the disconnected layout.
            bool bIsConnected = false;
            bool bIsGrabbing = false;

            if ( null != _currentCamera)
            {
                bIsConnected = _currentCamera.VkCpIsConnected();
                bIsGrabbing = _currentCamera.VkCpIsGrabbing();
            }

            //设备初始连接界面
            devListBox.Enabled = !bIsConnected;
            connectBtn.Enabled = !bIsConnected;

            //设备已连接界面
            disconnectBtn.Enabled = bIsConnected;
            imgCaptureGrp.Enabled = bIsConnected;
            triggerCtrlGrp.Enabled = bIsConnected;
            paramConfigGrp.Enabled = bIsConnected;
            getParamBtn.Enabled = bIsConnected;
            setParamBtn.Enabled = bIsConnected;

            //图像采集时不允许更改的项
            offsetXText.Enabled = !bIsGrabbing;
            offsetYText.Enabled = !bIsGrabbing;
            widthText.Enabled = !bIsGrabbing;
            heightText.Enabled = !bIsGrabbing;
            roiEnableCheck.Enabled = !bIsGrabbing;
            pixelFormatCombo.Enabled = !bIsGrabbing;

            //设备状态
            devStatusTip.Text = bIsConnected ? (bIsGrabbing ? "Acquiring Images" : "Connected") : "Disconnected";

            UpdateTriggerSourceEnable();
            UpdateROIEnable();
        }

        //相机断开连接时执行的回调函数
        private void DisConnectCallback(uint uevent, IntPtr context)
        {
            //通过内存地址获取Handle
            tmpContext tmpStruct = (tmpContext)Marshal.PtrToStructure(context, typeof(tmpContext));
            // Form.FromHandle returns null when no control owns the handle; the null check below
            // covers that.
            Form1 form = (Form1)Form.FromHandle(tmpStruct.form);

            //检查是不是当前相机发生的相机连接断开情况
            if (form == null || form._currentCamera != tmpStruct.camera)
            {
                // No other code frees a block from a camera that is no longer current or a form
                // that cannot be found, so it is freed here.
                Marshal.FreeHGlobal(context);
                return;
            }

            // The block was copied into tmpStruct above, so freeing it inside the posted action is
            // after its last read; the rest of the cleanup runs on the UI thread.
            form.BeginInvoke(new Action(() =>
            {
                //释放
                Marshal.FreeHGlobal(context);
                // Reset so a later disconnect or FormClosing does not free this block again.
                form._connectContextPtr = IntPtr.Zero;
                if (form._grabContextPtr != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(form._grabContextPtr);
                    form._grabContextPtr = IntPtr.Zero;
                }

                ShowErrorMsg("相机连接断开", -1);

                //清除界面节点显示
                devListBox.Items.Clear();

                //清除之前保存的相机句柄
                foreach (var device in _deviceDic.Values)
                {
                    if (device.VkCpIsConnected())
                    {
                        device.VkCpDisconnectCamera();
                    }
                    device.VkCpCameraRelease();
                }
                _deviceDic.Clear();
                // With the dictionary emptied and no current camera, the user has to enumerate
                // again before reconnecting.
                _currentCamera = null;

                //设置按键使能
                UpdateUI();
            }));
        }

        //图像更新时执行的回调函数
        private void ImageCallback(VisionKitApi.Image image, IntPtr context)
        {
            //通过内存地址获取Handle
            tmpContext tmpStruct = (tmpContext)Marshal.PtrToStructure(context, typeof(tmpContext));
            // The context is read on every frame to find the form and the camera that produced the
            // image.
            Form1 form = (Form1)Form.FromHandle(tmpStruct.form);

            //检查是不是当前相机的回调
            if (form == null || form._currentCamera != tmpStruct.camera)
            {
                // An image from a camera that is not current is released here and never reaches
                // the processor.
                image.VkCpImageRelease();
                return;
            }

            //把图像处理代码换到ImageProcess中
            form.imageProcessor.ProcessImage(image);
        }

        //Hresult类型错误信息的弹出框显示
        public static void ShowErrorMsg(string message, Int64 errorCode)
        {
            // Zero means success and shows nothing. The code is printed as 64-bit hex: -1 shows as
            // 0xFFFFFFFFFFFFFFFF and 255 as 0xFF.
            if (errorCode != 0)
            {
                string strMsg;
                strMsg = message + ": " + "Error = " + string.Format("0x{0:X}", errorCode);
                MessageBox.Show(strMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        //设备节点参数显示设置(Bool类型)
        private void setupBoolCheckBox(Camera dev, string feature, CheckBox box, string errorMsg)
        {
            // Reset first, so a failed read leaves the box unchecked.
            box.Checked = false;

            uint iValue = 0;

            int iRet = dev.VkCpGetFeatureBoolean(feature, ref iValue);
            if (iRet == 0)
            {
                // Any non-zero value counts as true.
                box.Checked = (iValue != 0);
            }
            else
            {
                ShowErrorMsg(errorMsg, iRet);
            }
        }

        //设备节点eunm参数显示设置(Enum类型)
        private void setupEnumComboBox(Camera dev, string feature, ComboBox box, string errorMsg)
        {
            // Clearing both the items and the text means a failed read leaves an empty combo box.
            box.Items.Clear();
            box.ResetText();

            //指定存储字符的buf长度
            int iCounts = 20;
            // enumArray has room for 20 names; iCounts comes back as the number of names filled.
            // That count bounds the loop below.
            string[] enumArray = new string[iCounts];

            //获取枚举参数的各个枚举项的名称及数量
            int iRet = dev.VkCpGetCameraFeatureEnumArray(feature, enumArray, ref iCounts);
            if (iRet == 0)
            {
                // iCounts now holds the count the camera reported rather than the 20 it was set to
                // before the call.
                for (uint j = 0; j < iCounts; ++j)
                {
                    box.Items.Add(enumArray[j]);
                }

                //获取参数的值
                byte[] EnumStrValue = new byte[128];
                // The current value comes back in a NUL-padded 128-byte buffer; the padding is
                // trimmed so the text matches its entry in the list.
                iRet = dev.VkCpGetFeatureEnum(feature, ref EnumStrValue[0]);
                if (iRet == 0)
                {
                    // Encoding.Default decodes the name with the system's default code page before
                    // the NUL padding is trimmed.
                    box.Text = Encoding.Default.GetString(EnumStrValue).TrimEnd('\0');
                }
                else
                {
                    ShowErrorMsg(errorMsg, iRet);
                }
            }
            else
            {
                ShowErrorMsg(errorMsg, iRet);
            }
        }

        //设备int类型参数显示设置
        private void setupIntTextBox(Camera dev, string feature, TextBox box, string errorMsg)
        {
            box.Clear();

            //获取当前节点的值
            UInt64 iValue = 0;  //注意这里使用的是ulong类型绝对不能错
            // The value is read into a 64-bit unsigned variable passed by reference.
            int iRet = dev.VkCpGetFeatureInt(feature, ref iValue);
            if (0 == iRet)
            {
                // The value is written as decimal text, for example 1280 becomes "1280", which
                // setIntFeature can parse back.
                box.Text = Convert.ToString(iValue);
            }
            else
            {
                ShowErrorMsg(errorMsg, iRet);
            }
        }

        //设备数字类型参数显示设置
        private void setupDoubleTextBox(Camera dev, string feature, TextBox box, string errorMsg)
        {
            // Cleared first, so a failed read leaves the box empty.
            box.Clear();

            //获取属性值
            double dValue = 0;
            int iRet = dev.VkCpGetFeatureDouble(feature, ref dValue);
            if (0 == iRet)
            {
                //将值写入文本框
                box.Text = Convert.ToString(dValue);
            }
            else
            {
                ShowErrorMsg(errorMsg, iRet);
            }
        }

        //Bool类型的参数设置
        private void setBoolFeature(Camera dev, string feature, CheckBox box, string errorMsg)
        {
            // A disabled control is never written, so values grayed out by the grabbing, trigger
            // or ROI rules do not reach the camera.
            if (!box.Enabled)
            {
                return;
            }

            //获取当前CHECKBOX状态
            uint value = Convert.ToUInt32(box.Checked);

            //设置相机的值
            int iRet = dev.VkCpSetFeatureBoolean(feature, value);
            if (iRet != 0)
            {
                ShowErrorMsg(errorMsg, iRet);
            }
        }

        //Enum类型的参数设置
        private void setEnumFeature(Camera dev, string feature, ComboBox box, string errorMsg)
        {
            // Skipped when disabled, as in setBoolFeature.
            if (!box.Enabled)
            {
                return;
            }

            //获取用户的选择值
            if (box.Text != string.Empty)
            {
                //获取节点类型
                FEATURETYPEINFO infoForRead = new FEATURETYPEINFO();
                // The feature's type is read first so that only an enumeration feature is written
                // with the combo box text.
                int iRet = dev.VkCpGetFeatureInfo(feature, ref infoForRead);
                if (iRet == 0)
                {
                    if (infoForRead.type == Feature_Type.IEnumeration)
                    {
                        //设置参数值
                        iRet = dev.VkCpSetFeatureEnum(feature, box.Text);
                        if (iRet != 0)
                        {
                            ShowErrorMsg(errorMsg, iRet);
                        }
                    }
                    else
                    {
                        ShowErrorMsg("不是枚举类型节点", -1);
                    }
                }
                else
                {
                    ShowErrorMsg("获取节点失败", iRet);
                }
            }
        }

        //int类型的参数设置
        private void setIntFeature(Camera dev, string feature, TextBox box, string errorMsg)
        {
            // Skipped when disabled; an empty box is skipped silently, without an error.
            if (!box.Enabled)
            {
                return;
            }

            //获取用户的选择值
            if (box.Text != string.Empty)
            {
                // The text must parse as an unsigned 64-bit integer; anything else, including a
                // negative number, is reported like a refused value.
                UInt64 value;
                // Example: "1280" parses and is written; "-8" or "12a" fails to parse, gives -1
                // and shows 0xFFFFFFFFFFFFFFFF.
                int iRet = UInt64.TryParse(box.Text, out value) ? dev.VkCpSetFeatureInt(feature, value) : -1;
                if (iRet != 0)
                {
                    ShowErrorMsg(errorMsg, iRet);
                }
            }
        }

        //Double类型的参数设置
        private void setDoubleFeature(Camera dev, string feature, TextBox box, string errorMsg)
        {
            // Skipped when disabled; an empty box is skipped silently.
            if (!box.Enabled)
            {
                return;
            }

            //获取用户的选择值
            if (box.Text != string.Empty)
            {
                double value;
                // A failed parse gives -1, so bad text is reported the same way as a refused
                // value.
                int iRet = double.TryParse(box.Text, out value) ? dev.VkCpSetFeatureDouble(feature, value) : -1;
                if (iRet != 0)
                {
                    ShowErrorMsg(errorMsg, iRet);
                }
            }
        }

        private void triModeCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            UpdateTriggerSourceEnable();
        }

        /// <summary>
        /// Only the literal "HardwareTrigger" enables the source box; no selection or any other
        /// mode disables it.
        /// </summary>
        private void UpdateTriggerSourceEnable()
        {
            if (triModeCombo.SelectedItem == null)
            {
                triSourceCombo.Enabled = false;
                return;
            }

            // Trailing NULs are trimmed so an item holding NUL padding still matches the literal.
            string trModeStr = triModeCombo.SelectedItem.ToString().TrimEnd('\0');
            bool isHardwareTrigger = (trModeStr == "HardwareTrigger");
            triSourceCombo.Enabled = isHardwareTrigger;
        }

        private void roiEnableCheck_CheckedChanged(object sender, EventArgs e)
        {
            // Toggling the checkbox enables or disables the four ROI boxes at once, without a
            // camera round trip.
            UpdateROIEnable();
        }

        /// <summary>
        /// While grabbing this changes nothing, leaving UpdateUI's disabled state in place.
        /// Otherwise the four boxes follow the checkbox: checked means editable, unchecked means
        /// grayed out and skipped by setIntFeature.
        /// </summary>
        private void UpdateROIEnable()
        {
            //当前为采集状态时是不可修改的
            if (null == _currentCamera || _currentCamera.VkCpIsGrabbing() == false)
            {
                //ROI_Enable设置使能时，下面的四个选项可以直接更改
                //ROI_Enable设置失能时，下面的四个选项变为灰色不可更改
                bool bROIEnabled = roiEnableCheck.Checked;
                offsetXText.Enabled = bROIEnabled;
                offsetYText.Enabled = bROIEnabled;
                widthText.Enabled = bROIEnabled;
                heightText.Enabled = bROIEnabled;
            }
        }

        /// <summary>
        /// Copied into unmanaged blocks with StructureToPtr and read back in the callbacks with
        /// PtrToStructure.
        /// </summary>
        private struct tmpContext
        {
            /// <summary>
            /// The camera field is marshalled as an IUnknown interface pointer, and the callbacks
            /// read it back to compare with _currentCamera.
            /// </summary>
            [MarshalAs(UnmanagedType.IUnknown)]
            public Camera camera;
            /// <summary>
            /// Holds this form's window handle, which Form.FromHandle turns back into the form.
            /// </summary>
            public IntPtr form;
        }

        private void OnImageProcessed(object sender, ImageReceivedEventArgs e)
        {
            // 确保在主线程更新UI
            if (InvokeRequired)
            {
                // Reposts itself with the same arguments onto the UI thread, so the display and
                // counter updates below always run there.
                BeginInvoke(new Action<object, ImageReceivedEventArgs>(OnImageProcessed), sender, e);
                return;
            }

            // 显示处理后的图像（使用统一的显示方式）
            DisplayImage(e.ProcessedBitmap);

            // 更新统计信息（使用统一的统计方式）
            UpdateStatistics(e.ImageStats);
        }

        /// <summary>
        /// A null bitmap leaves the previous image on screen.
        /// </summary>
        private void DisplayImage(Bitmap bitmap)
        {
            if (bitmap != null && pictureBox != null)
            {
                // 清理旧图像
                if (pictureBox.Image != null)
                {
                    System.Drawing.Image oldImage = pictureBox.Image;
                    // The old image is detached from the picture box before it is disposed; the
                    // new bitmap stays owned by the picture box until it is replaced.
                    pictureBox.Image = null;
                    oldImage.Dispose();
                }

                // 显示新图像
                pictureBox.Image = bitmap;
            }
        }

        private void UpdateStatistics(STATISTICS stats)
        {
            // When called from OnImageProcessed this is already on the UI thread and the check
            // passes straight through.
            if (imgLabelTip.InvokeRequired)
            {
                imgLabelTip.BeginInvoke(new Action(() => UpdateStatistics(stats)));
                return;
            }

            if (imgLabelTip != null)
            {
                imgLabelTip.Text = string.Format(tipText,
                    stats.imagesCount, stats.imagesErrCount,
                    stats.imagesLostCount, stats.segmentsLostCount, stats.segmentsResendCount);
            }
        }

        /// <summary>
        /// The five placeholders follow the argument order used in UpdateStatistics and in the
        /// constructor's initial zero fill.
        /// </summary>
        private const string tipText = "接收帧:{0}, 错误帧:{1}, 丢失帧:{2}, 丢失包:{3}, 重传包:{4}";
    }
}
