/*
 * Wraps the LibScap native calls that open a capture card and a camera on it, set the camera's
 * acquisition mode, exposure, gain, ROI and sequencer features, and start or stop streaming into a
 * caller-supplied callback. The constructor runs scap_init, and OpenCam must then succeed, because
 * it stores the camera handle h_scap that every other method passes to LibScap. A typical order is
 * OpenCam, one of the trigger-mode setters, one of the two start methods, then StopGrabbing and
 * CloseCam. The exposure_cxp flag is shared state: the trigger-mode setters write it, and
 * SetExposureTime reads it to pick which exposure feature to write.
 */
using System;
using System.Windows.Forms;
using System.Text;


namespace CxpCapDemo
{
    public class CxpCapClass
    {
        // 成员变量
        IntPtr h_scap = IntPtr.Zero;
        /// <summary>
        /// Holds the delegate handed to scap_start_capture, so the delegate stays reachable, and is
        /// not garbage-collected, for as long as this object lives while native code may still call
        /// it.
        /// </summary>
        LibScap.scap_callback capture_callback;
        /// <summary>
        /// Chooses the exposure feature in SetExposureTime: true writes the device-level
        /// DeviceExposureTime, and false (the default for a bool field) writes the camera-level
        /// ExposureTime.
        /// </summary>
        bool exposure_cxp;
        // 成员变量
        public long m_width = 1920;
        /// <summary>
        /// Starts at 1080; like m_width it is refreshed only by GetRoi, not by SetRoi.
        /// </summary>
        public long m_height = 1080;
        /// <summary>
        /// 构造函数
        /// </summary>
        /// <returns></returns>
        public CxpCapClass()
        {
            // Runs once per instance, before OpenCam creates any card.
            LibScap.scap_init();
        }
        /// <summary>
        /// 打开相机
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public bool OpenCam(uint card_index, uint camera_index)
        {
            // Creates the card handle first; the camera handle is created from it further down.
            IntPtr h_card = LibScap.scap_create_card(card_index);
            if (h_card == IntPtr.Zero)
            {
                Console.WriteLine("Open capture card failed, press any key to exit!");
                // The button the user presses is not read; the method returns false whatever the
                // choice.
                MessageBox.Show("打开采集卡失败", "ERROR", MessageBoxButtons.AbortRetryIgnore);
                return false;
            }

            // These interface-level features are written on the card before scap_create_by_camera:
            // the firmware mode, the device selected by camera_index, and automatic CXP link
            // configuration.
            LibScap.scap_set_string(h_card, LibScap.scap_level.scap_interface, "FirmwareMode", "AAAA");
            LibScap.scap_set_integer(h_card, LibScap.scap_level.scap_interface, "DeviceSelector",
                                        camera_index);
            LibScap.scap_set_string(h_card, LibScap.scap_level.scap_interface,
                                        "CxpLinkConfiguration", "Auto");

            // 获取设备基础信息 
            var dev_info = new LibScap.gentl_dev_info { };
            // The device info is only logged; if the pre-read fails, opening still goes on.
            if (LibScap.scap_preread_device_info(h_card, camera_index, ref dev_info))
                Console.WriteLine("get dev_id is {0}\n", dev_info.DeviceID);

            // 根据采集卡数据使用相应采集卡数据流创建相机

            h_scap = LibScap.scap_create_by_camera(h_card, camera_index);
            // On failure the last error text is fetched and logged, the card handle is closed, and
            // false is returned, so h_scap stays IntPtr.Zero.
            if (h_scap == IntPtr.Zero)
            {
                // The size passed by ref matches the StringBuilder capacity of 1024 characters.
                ulong size = 1024; StringBuilder info = new StringBuilder(1024);
                var ret = LibScap.scap_get_last_error_info(info, ref size);
                Console.WriteLine("scap_create_by_camera error is {0}, info:{1}\n", ret, info);
                Console.WriteLine("Open camera failed, press any key to exit!");
                LibScap.scap_close_card(h_card);
                MessageBox.Show("打开相机失败,可尝试切换链接速率", "ERROR", MessageBoxButtons.AbortRetryIgnore);
                return false;
            }
            // Reaching this line means h_scap holds a live camera handle for all later calls.
            return true;
        }
        /// <summary>
        /// 关闭相机
        /// </summary>
        public void CloseCam()
        {
            // Resetting the handle to IntPtr.Zero lets SetCameraByFile's null check see that the
            // camera is closed.
            LibScap.scap_close_by_card(h_scap);
            h_scap = IntPtr.Zero;
        }
        /// <summary>
        /// 开始取流运行状态
        /// </summary>
        /// <param name="grab_callback"></param> 回调函数
        /// <param name="buf_num"> 通道数量 </param>
        /// <returns></returns>
        public bool start_run_param(LibScap.scap_callback grab_callback, uint buf_num)
        {
            // 设置外参 
            double DeviceFramePeriod_value = 1000.0 * 10;
            // With the factors written out, the frame period is 10000.0 and the exposure is
            // 1000.0; the same pair is used by start_click_param.
            double DeviceExposureTime_value = 100.0 * 10;
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_device,
                                "DeviceFramePeriod", DeviceFramePeriod_value);
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_device,
                                "DeviceExposureTime", DeviceExposureTime_value);
            // The pulse count is 0 here and 1 in start_click_param; this value is the main
            // difference between the two start paths.
            LibScap.scap_set_integer(h_scap, LibScap.scap_level.scap_device,
                                "DevicePulseNumber", 0);

            // 该方法是产生回调函数地址
            capture_callback = grab_callback.Invoke;
            // 开始取流 回调函数paras ignore，调用scap_set_stream_paras设置生效
            return LibScap.scap_start_capture(h_scap, capture_callback, h_scap, buf_num, ulong.MaxValue, true);
        }
        /// <summary>
        /// 开始取流单次状态
        /// </summary>
        /// <param name="grab_callback"></param> 回调函数
        /// <param name="buf_num"> 通道数量 </param>
        /// <returns></returns>
        public bool start_click_param(LibScap.scap_callback grab_callback, uint buf_num)
        {
            // Sets the same exposure and frame-period values as start_run_param, but first
            // switches the device trigger to Software, so frames are triggered through
            // SendSoftwareExecute.
            double DeviceExposureTime_value = 100.0 * 10;
            double DeviceFramePeriod_value = 1000.0 * 10;
            //设置软件触发
            LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_device,
                                "DeviceTriggerMode", "Software");
            //设置曝光时间, 帧间隔
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_device,
                                "DeviceFramePeriod", DeviceFramePeriod_value);
            // Writes the exposure after the frame period, in the same order start_run_param uses.
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_device,
                                "DeviceExposureTime", DeviceExposureTime_value);
            //设置内部pulse数量
            LibScap.scap_set_integer(h_scap, LibScap.scap_level.scap_device,
                                "DevicePulseNumber", 1);
            // 该方法是产生回调函数地址
            capture_callback = grab_callback.Invoke;
            // 开始取流 回调函数paras ignore，调用scap_set_stream_paras设置生效
            return LibScap.scap_start_capture(h_scap, capture_callback, h_scap, buf_num, ulong.MaxValue, true);
        }
        /// <summary>
        /// 停掉相机
        /// </summary>
        public void StopGrabbing()
        {
            // Stops streaming only; the handle stays open, so capture can be started again or
            // CloseCam called afterwards.
            LibScap.scap_stop_capture(h_scap);
        }
        /// <summary>
        /// 设置曝光值
        /// </summary>
        /// <param name="value"></param>
        public void SetExposureTime(double value)
        {
            // Errors are only logged; nothing is returned or thrown, so a caller cannot tell
            // whether the value was accepted.
            bool ret;
            // exposure_cxp is written only by SetFreerun and SetSoftwareTrigger, so the feature
            // chosen here depends on the mode set last.
            if (exposure_cxp == true)
                ret = LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_device,
                                          "DeviceExposureTime", value);//cxp
            else
                ret = LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_camera,
                                         "ExposureTime", value);        //g/x
            // On failure the native last-error code and text are written to the console.
            if (!ret)
            {
                ulong size = 1024;
                StringBuilder info = new StringBuilder(1024);
                Int32 retreason = LibScap.scap_get_last_error_info(info, ref size);
                // ret is always false at this point, so this line prints only the failed status.
                Console.WriteLine("scap_get_float ExposureTime return:{0}\n", ret);
                Console.WriteLine("scap_get_float error is {0}, info:{1}\n",
                                        retreason, info);
            }
        }
        /// <summary>
        /// 设置增益
        /// </summary>
        /// <param name="value"></param>
        public void SetGain(double value)
        {
            // The GainSelector result is overwritten by the Gain result, so only the Gain write
            // decides whether an error is logged.
            bool ret;
            // Selecting AnalogAll before writing Gain makes the gain write target that selector;
            // swapping the two calls would change which gain is set.
            string devFactorStr = "AnalogAll";
            ret = LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                      "GainSelector", devFactorStr);
            // 设置增益
            ret = LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_camera,
                                           "Gain", value);
            // The status is printed on success as well as on failure.
            Console.WriteLine("scap_set_float Gain return:{0}\n", ret);
            if (!ret)
            {
                ulong size = 1024;
                StringBuilder info = new StringBuilder(1024);
                Int32 retreason = LibScap.scap_get_last_error_info(info, ref size);
                Console.WriteLine("scap_get_float Gain return:{0}\n", ret);
                Console.WriteLine("scap_get_float error is {0}, info:{1}\n",
                                        retreason, info);
            }
        }
        /// <summary>
        /// 获取增益
        /// </summary>
        /// <returns></returns>
        public bool GetGain(ref double value)
        {
            // Uses the same selector-then-feature order as SetGain; the read value comes back
            // through the ref parameter.
            bool ret;
            string devFactorStr = "AnalogAll";
            ret = LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                      "GainSelector", devFactorStr);
            // 获取增益
            ret = LibScap.scap_get_float(h_scap, LibScap.scap_level.scap_camera,
                                            "Gain", ref value);
            if (!ret)
            {
                ulong size = 1024;
                StringBuilder info = new StringBuilder(1024);
                Int32 retreason = LibScap.scap_get_last_error_info(info, ref size);
                Console.WriteLine("scap_get_float Gain return:{0}\n", ret);
                Console.WriteLine("scap_get_float error is {0}, info:{1}\n",
                                        retreason, info);
            }
            // Returns only the status of the Gain read, not of the selector write.
            return ret;
        }
        /// <summary>
        /// 连续采集模式函数
        /// </summary>
        public void SetFreerun()
        {
            // The TriggerMode result is ignored; exposure_cxp is cleared only when the camera
            // accepts ExposureMode Timed.
            LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                            "TriggerMode", "Off");
            // If the camera rejects Timed, exposure_cxp keeps its earlier value.
            if (LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                            "ExposureMode", "Timed"))
                exposure_cxp = false;
        }

        /// <summary>
        /// 软件触发采集模式函数
        /// </summary>
        public void SetSoftwareTrigger()
        {
            // Turns the camera trigger on; the source is chosen next, and both steps come before
            // the exposure mode.
            LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                            "TriggerMode", "On");
            // Tries LinkTrigger0 first and falls back to CXPin only when the camera rejects that
            // value.
            if (!LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                "TriggerSource", "LinkTrigger0"))
                LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                "TriggerSource", "CXPin");
            //软件下发曝光给相机
            if (LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                            "ExposureMode", "Timed"))
                exposure_cxp = false;
        }

        /// <summary>
        /// 外部硬件触发采集模式函数
        /// mode==0 采集卡io触发；mode==1 相机io触发
        /// </summary>
        public void SetExternTrigger(int mode)
        {

            // Only modes 0 and 1 are handled; any other value leaves every setting unchanged.
            if (mode == 0)
            {
                //触发IO输入命令
                LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                "TriggerMode", "On");
                // Same source choice with fallback as in SetSoftwareTrigger.
                if (!LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                    "TriggerSource", "LinkTrigger0"))
                    LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                    "TriggerSource", "CXPin");
                //从采集卡取IO硬触发信号    
                LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_device,
                                    "DeviceTriggerMode", "Hardware");
                // Names the card input line the hardware trigger is taken from, followed by a
                // glitch filter time of 1.0.
                LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_device,
                                "CardioInMask", "IIN11");
                //去毛刺时间
                LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_device,
                                    "CardioGlitchTime", 1.0);
            }
            else if (mode == 1)
            {
                // In mode 1 the trigger source is fixed at Line0, with no fallback.
                LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                "TriggerMode", "On");
                LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                                "TriggerSource", "Line0");

                // Turns off the card-side trigger, so only the camera line drives acquisition in
                // this mode.
                LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_device,
                            "DeviceTriggerMode", "NULL");//关闭采集卡
            }
        }
        //发送软件触发信号,仅在外触发DeivceTriggerMode=Software模式下有效
        public void SendSoftwareExecute()
        {
            // Issues the DeviceTriggerStart command once per call, giving one software trigger
            // each time.
            LibScap.scap_set_command(h_scap, LibScap.scap_level.scap_device,
                                    "DeviceTriggerStart");
        }
        /// <summary>
        /// 设置ROI
        /// </summary>
        public void SetRoi()
        {
            // ROI 设置：奇数递增2
            uint width = 1920;
            // Writes a fixed 1920 by 1080 ROI and leaves m_width and m_height unchanged; call
            // GetRoi to refresh them.
            LibScap.scap_set_integer(h_scap, LibScap.scap_level.scap_camera,
                                                    "Width", width);
            // ROI 设置：偶数递增2
            uint height = 1080;
            LibScap.scap_set_integer(h_scap, LibScap.scap_level.scap_camera,
                                                    "Height", height);
        }

        /// <summary>
        /// 获取ROI
        /// </summary>
        public void GetRoi()
        {
            // ROI 设置：奇数递增2
            LibScap.scap_get_integer(h_scap, LibScap.scap_level.scap_camera,
                                                                "Width", ref m_width);
            // ROI 设置：偶数递增2
            LibScap.scap_get_integer(h_scap, LibScap.scap_level.scap_camera,
                                                                "Height", ref m_height);
        }

        /// <summary>
        /// Writes SequencerMode, reads the set count and selector into param, then writes exposure,
        /// gain and three white-balance ratios.
        /// </summary>
        public void MultiSetCameraFeature(LibScap.SequencerControlParam param)
        {
            // 示例三通道：开启 SequencerMode
            LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera, "SequencerMode", param.SequencerMode);
            // These two lines read values into param and do not write them to the camera.
            LibScap.scap_get_integer(h_scap, LibScap.scap_level.scap_camera, "SequencerSetCount", ref param.SequencerSetCount);
            LibScap.scap_get_integer(h_scap, LibScap.scap_level.scap_camera, "SequencerSetSelector", ref param.SequencerSetSelector);
            // 设置时间触发通道的曝光等时间戳触发参数
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_camera,
                                    "SequencerExposureTime", param.SequencerExposureTime);
            //// 设置时间触发通道的增益、白平衡等触发参数
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_camera,
                                    "SequencerGainRaw", param.SequencerGainRaw);
            // Each ratio write follows its colour selector (Red, Green, then Blue); reordering the
            // pairs would store a ratio under the wrong colour.
            LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                    "SequencerBalanceRatioselector", "Red");
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_camera,
                                    "SequencerBalanceRatio", param.SequencerBalanceRatio_R);
            LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                    "SequencerBalanceRatioselector", "Green");
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_camera,
                                    "SequencerBalanceRatio", param.SequencerBalanceRatio_G);
            LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera,
                                    "SequencerBalanceRatioselector", "Blue");
            LibScap.scap_set_float(h_scap, LibScap.scap_level.scap_camera,
                                    "SequencerBalanceRatio", param.SequencerBalanceRatio_B);
        }
        /// <summary>
        /// Sets a camera-level string feature by name and ignores the result.
        /// </summary>
        public void SetCameraFeature(string pFeature, string value)
        {
            LibScap.scap_set_string(h_scap, LibScap.scap_level.scap_camera, pFeature, value);
        }
        public string GetCameraFeature(string pFeature)
        {
            // The buffer holds 64 characters, and size is passed by ref to match that capacity.
            ulong size = 64;
            StringBuilder pValue = new StringBuilder(64);
            bool status = LibScap.scap_get_string(h_scap, LibScap.scap_level.scap_camera, pFeature, pValue, ref size);
            string value = pValue.ToString();
            // A failed read returns null rather than whatever text is in the buffer.
            if (status == false)
                return null;
            return value;
        }
        /// <summary>
        /// 从文件读取并设置相机参数
        /// </summary>
        /// <param name="file_name"></param>
        public bool SetCameraByFile(string file_name)
        {
            // The only method here that checks the handle before use; it returns false when
            // OpenCam has not succeeded or CloseCam has run.
            if (h_scap == IntPtr.Zero)
            {
                MessageBox.Show("h_scap为NULL，请检查是否打开相机，是否把返回值成功赋值给成员变量h_scap", "ERROR", MessageBoxButtons.AbortRetryIgnore);
                return false;
            }
            // Returns the status of loading camera-level features from the file.
            return LibScap.scap_set_param_by_file(h_scap, LibScap.scap_level.scap_camera, file_name);
        }
    }
}
