/*
 * Drives a capture card through LibScap from start to finish. It initialises the library, opens
 * card 0, sets and reads back the interface link configuration, and opens camera 0 on that card.
 * It reads the data stream info to choose how many buffers to announce, then runs ten capture
 * rounds. Each round resizes the image, starts capture with video_callback, sends a software
 * trigger and waits for a key before stopping. video_callback gets the camera handle as its
 * context and writes each frame to tiff, mim and raw files; use_camera_enc and set_bayer_to_rgb
 * are not called by CaptureProc.
 */
using System;
using System.Text;
using static LibScap;

namespace DeviceControlProj
{
    public class DeviceControl
    {
        // 收图函数
        private scap_callback capture_callback = null;
        /// <summary>
        /// p_cb_contex is the context value given to scap_start_capture, here the camera handle;
        /// h_buf identifies the buffer for scap_get_buf_info, and p_base and size give the frame
        /// bytes.
        /// </summary>
        private void video_callback(IntPtr p_cb_contex, IntPtr h_buf, IntPtr p_base, ulong size)
        {
            // Without a context there is no camera handle to query, so the frame is ignored.
            if(p_cb_contex == IntPtr.Zero)
            {
                return;
            }

            IntPtr h_cap = p_cb_contex;
            // A null data pointer means there is no frame to convert, so nothing is printed or
            // written.
            if (p_base != IntPtr.Zero)
            {
                Console.WriteLine("获取一帧数据， 地址：{0}, 长度: {1}\n", p_base, size);

                cxp_buf_info info = new cxp_buf_info();

                // 获取buf信息， 由用户来确定是否要获取buf信息
                if (scap_get_buf_info(h_cap, h_buf, ref info, true))
                {
                    Console.WriteLine("frame id:{0}", info.frame_id);
                    Console.WriteLine("tl type:{0}", info.tl_type);

                    /* 转化为文件操作， 根据具体情况确定需要调用的接口 */
                    // best convert raw to tiff
                    raw_to_file_param_t conv_param = new raw_to_file_param_t();
                    // One parameter struct is reused for all three conversions, and only
                    // conv_file_type changes between them; going by the file names, 1 is tiff, 2
                    // is mim and 0 is raw.
                    conv_param.pixelfmt = (uint)info.format;
                    conv_param.p_data = p_base;
                    conv_param.width = (uint)info.width;
                    conv_param.height = (uint)info.height;
                    conv_param.data_len = size;
                    conv_param.conv_file_type = 1u;
                    int ret = mw_conv_raw_to_file(ref conv_param, "D:\\my.tiff");

                    // Only this return value is checked, and it is reported with a message that
                    // the file exists; other results are not examined.
                    if (ret == -11003)
                    {
                        Console.WriteLine("my.tiff exist, you need change filename");
                    }

                    // best convert raw to mim
                    conv_param.conv_file_type = 2u;
                    ret = mw_conv_raw_to_file(ref conv_param, "D:\\my.mim");
                    if (ret == -11003)
                    {
                        Console.WriteLine("my.mim exist, you need change filename");
                    }

                    // best convert raw to raw
                    conv_param.conv_file_type = 0u;
                    ret = mw_conv_raw_to_file(ref conv_param, "D:\\my.raw");
                    if (ret == -11003)
                    {
                        Console.WriteLine("my.raw exist, you need change filename");
                    }
                }
            }
        }

        /// <summary>
        /// Writes and reads camera-level features by name; the results of the set calls are not
        /// checked.
        /// </summary>
        private void use_camera_enc(IntPtr h_cap0)
        {
            // 设置整型实体值
            scap_set_integer(h_cap0, scap_level.scap_camera, "Width", 1920);
            scap_set_integer(h_cap0, scap_level.scap_camera, "OffsetX", 128);

            long width = 0;
            scap_get_integer(h_cap0, scap_level.scap_camera, "Height", ref width);

            // 获取实体值
            long offsetx = 0;
            scap_get_integer(h_cap0, scap_level.scap_camera, "OffsetX", ref offsetx);

            // 设置float类型实体值
            scap_set_float(h_cap0, scap_level.scap_camera, "GainRaw", 2);

            // 获取实体值
            Double gain = 0;
            bool success = scap_get_float(h_cap0, scap_level.scap_camera, "GainRaw", ref gain);
            Console.WriteLine("camera[\"GainRaw\"] value : {0}", gain);

        }

        /// <summary>
        /// IspOutputFormat is set only if enabling the Bayer ISP succeeded, so the method returns
        /// false if either step fails.
        /// </summary>
        private bool set_bayer_to_rgb(IntPtr h_cap0)
        {
            bool success = scap_set_string(h_cap0, scap_level.scap_device, "IspBayerEnable", "true");
            if (success)
            {
                success = scap_set_string(h_cap0, scap_level.scap_device, "IspOutputFormat", "BGR");
            }
            return success;
        }

        public void CaptureProc()
        {
            // init card index, so use handle to control camera
            scap_init();

            // scap_init must run before this; index 0 selects the first card.
            IntPtr h_capture_card0 = LibScap.scap_create_card(0);

            // 设置link speed
            scap_set_string(h_capture_card0, scap_level.scap_interface, "CxpLinkConfiguration", "Auto");

            // size tells the call how big the buffer is and must match the StringBuilder capacity
            // of 64.
            ulong size = 64;
            StringBuilder link_speed = new StringBuilder(64);
            bool success = LibScap.scap_get_string(h_capture_card0, scap_level.scap_interface, "CxpLinkConfiguration", link_speed, ref size);
            string str = link_speed.ToString();
            Console.WriteLine("Interface[\"CxpLinkConfiguration\"] value : {0}", str);

            // 使用采集卡句柄创建camera句柄
            IntPtr h_cap = scap_create_by_camera(h_capture_card0, 0);
            // On failure the card and the library are released before returning, in reverse order
            // of creation.
            if (h_cap == IntPtr.Zero)
            {
                Console.WriteLine("Open capture card failed, press any key to exit!");
                Console.ReadKey();
                scap_close_card(h_capture_card0);
                scap_done();
                return;
            }

            // 获取链接的info信息
            cxp_ds_info csds_info = new cxp_ds_info();
            scap_get_data_stream_info(h_cap, ref csds_info, true);

            // announce buffer count
            UInt32 count_of_announced_buffer = 16;
            // The count is never below 16: if announce_min is 24 it becomes 24, and if it is 8 it
            // stays 16.
            if (count_of_announced_buffer < (uint)csds_info.announce_min)
                count_of_announced_buffer = (uint)csds_info.announce_min;

            // 设置相机参数
            long width = 1920;
            long height = 1080;
            for (int i = 0; i < 10; i++)
            {
                // modify width, height for test
                scap_set_string(h_cap, scap_level.scap_camera, "OffsetX", "0");
                scap_set_string(h_cap, scap_level.scap_camera, "OffsetY", "16");

                // Each round grows both sides by 16, so i=3 gives 1968x1128 and the last round
                // gives 2064x1224.
                scap_set_integer(h_cap, scap_level.scap_camera, "Width", width + i * 16);
                scap_set_integer(h_cap, scap_level.scap_camera, "Height", height + i * 16);

                capture_callback = video_callback;
                // Passing h_cap as the context lets video_callback query buffer info; if start
                // fails, the error is printed but the round still triggers and waits.
                if (!LibScap.scap_start_capture(h_cap, capture_callback, h_cap, count_of_announced_buffer, 20, false))
                {
                    ulong buf_size = 1024;
                    StringBuilder str_info = new StringBuilder(1024);
                    // buf_size must match the StringBuilder capacity of 1024.
                    int error_no = LibScap.scap_get_last_error_info(str_info, ref buf_size);
                    Console.WriteLine("start error is {0}, info:{1}\n", error_no, str_info);
                }

                // 发送软触发
                scap_set_command(h_cap, scap_level.scap_device, "DeviceTriggerStart");

                Console.WriteLine("Press any key to stop capture!");

                // Frames reach video_callback on their own while this waits for a key.
                Console.ReadKey();

                scap_stop_capture(h_cap);
            }

            scap_stop_capture(h_cap);

            // Releases the camera, then the card, then the library.
            scap_close_by_camera(h_cap);
            scap_close_card(h_capture_card0);
            scap_done();
        }
    }
}
