/*
 * Drives the BasicDemo Form1 through its private click handlers and checks control texts, the
 * form's public fields (CurrentCamera, m_saveImageLen, m_isSaving) and the string lists that Boxes
 * returns around an action. xUnit builds a new instance for every fact, so each test gets its own
 * shown form, and Dispose closes it. Dispose also clears the process-wide
 * VISIONKIT_STUB_DROP_AFTER variable, so a drop count set by one test cannot reach the next.
 * Connect waits until enumeration has really filled the list before connecting. Tests that change
 * camera settings set them back at the end.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using BasicDemo;
using VisionKitApi;
using Xunit;
using static VisionKitDemos.Tests.Ui;

namespace VisionKitDemos.Tests
{
    public class BasicDemoTests : IDisposable
    {
        private readonly Form1 form = new Form1();

        public BasicDemoTests()
        {
            form.Show();
        }

        public void Dispose()
        {
            // Environment variables are shared by the whole process, so this must be reset even
            // when the test that set it fails.
            Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", null);
            form.Close();
            form.Dispose();
        }

        private ComboBox DeviceList => Get<ComboBox>(form, "devListBox");

        private void Connect()
        {
            Click(form, "enumBtn_Click");
            // The list first holds the "正在枚举设备..." placeholder, so waiting for a different first
            // item makes connectBtn_Click see a real device entry.
            Assert.True(WaitFor(() => DeviceList.Items.Count > 0 && DeviceList.Items[0].ToString() != "正在枚举设备..."));
            Click(form, "connectBtn_Click");
        }

        [Fact]
        public void EnumerateListsEveryDevice()
        {
            Click(form, "enumBtn_Click");
            Assert.True(WaitFor(() => DeviceList.Items.Count == 4));
            Assert.Equal("GigE camera 0", DeviceList.Text);
        }

        [Fact]
        public void ReEnumeratingDropsTheReleasedCameraAndAFailedEnumerationCanBeRetried()
        {
            Connect();
            Click(form, "enumBtn_Click");
            // Re-enumerating while connected must release the camera at once: CurrentCamera is
            // null and the status reads Disconnected before the list refills.
            Assert.Null(form.CurrentCamera);
            Assert.Equal("Disconnected", Get<Label>(form, "devStatusTip").Text);
            Assert.True(WaitFor(() => DeviceList.Items.Count == 4));

            var manager = Get<CardManager>(form, "_cardMgr");
            // Setting the private _cardMgr field to null through reflection forces the next
            // enumeration to fail. The saved manager is written back at the end of the test.
            form.GetType().GetField("_cardMgr", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).SetValue(form, null);
            var boxes = Boxes(() => Click(form, "enumBtn_Click"), 500);
            Assert.Single(boxes);
            // A failed enumeration must give exactly one string, starting with "枚举失败: ", leave the
            // list empty and keep enumBtn enabled, so the user can retry.
            Assert.StartsWith("枚举失败: ", boxes[0]);
            Assert.Empty(DeviceList.Items);
            Assert.True(Get<Button>(form, "enumBtn").Enabled);
            form.GetType().GetField("_cardMgr", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).SetValue(form, manager);
        }

        [Fact]
        public void ConnectFillsTheParameters()
        {
            Connect();
            Assert.Equal("Connected", Get<Label>(form, "devStatusTip").Text);
            Assert.Equal("5000", Get<TextBox>(form, "exposureText").Text);
            Assert.Equal("10", Get<TextBox>(form, "frameRateText").Text);
            Assert.Equal(3, Get<ComboBox>(form, "pixelFormatCombo").Items.Count);

            Click(form, "disconnectBtn_Click");
            Assert.Equal("Disconnected", Get<Label>(form, "devStatusTip").Text);
        }

        [Fact]
        public void GrabShowsFramesAndCountsThem()
        {
            Connect();
            Click(form, "startGrabBtn_Click");
            Assert.Equal("Acquiring Images", Get<Label>(form, "devStatusTip").Text);
            PictureBox picture = Get<PictureBox>(form, "pictureBox");
            Assert.True(WaitFor(() => picture.Image != null && Get<Label>(form, "imgLabelTip").Text.StartsWith("接收帧:3")));
            Assert.Equal(new Size(640, 480), picture.Image.Size);

            Click(form, "stopGrabBtn_Click");
            Assert.Equal("Connected", Get<Label>(form, "devStatusTip").Text);
            // 640 * 480 = 307200, one byte for each pixel of the 640x480 frames checked above.
            Assert.True(form.m_saveImageLen == 640 * 480);
        }

        [Fact]
        public void SetParametersReadBackAndRefusalsShowTheCode()
        {
            Connect();
            Get<TextBox>(form, "exposureText").Text = "7000";
            Get<TextBox>(form, "gainText").Text = "20";
            ComboBox pixelFormat = Get<ComboBox>(form, "pixelFormatCombo");
            pixelFormat.SelectedIndex = 1;
            // An accepted set must produce no strings. The get that follows proves the values
            // reached the camera: 7000, 20, and index 1 reading back as Mono12.
            Assert.Empty(Boxes(() => Click(form, "setParamBtn_Click")));
            Click(form, "getParamBtn_Click");
            Assert.Equal("7000", Get<TextBox>(form, "exposureText").Text);
            Assert.Equal("20", Get<TextBox>(form, "gainText").Text);
            Assert.StartsWith("Mono12", pixelFormat.Text);

            Get<TextBox>(form, "exposureText").Text = "5";
            // Only the refused exposure produces a string. It carries the return code as 16 hex
            // digits.
            Assert.Equal(new[] { "设置曝光时间失败: Error = 0xFFFFFFFFFA000006" }, Boxes(() => Click(form, "setParamBtn_Click")));
            Get<TextBox>(form, "exposureText").Text = "70.5";
            Get<TextBox>(form, "gainText").Text = "30";
            pixelFormat.SelectedIndex = -1;
            pixelFormat.Text = "Mono16";
            // Both the exposure "70.5" and the typed "Mono16" fail, each with its own string, in
            // that order. The gain of 30 is still applied, as the read-back below shows.
            Assert.Equal(new[] { "设置曝光时间失败: Error = 0xFFFFFFFFFFFFFFFF", "设置像素格式失败: Error = 0xFFFFFFFFFA000006" }, Boxes(() => Click(form, "setParamBtn_Click")));
            Click(form, "getParamBtn_Click");
            Assert.Equal("30", Get<TextBox>(form, "gainText").Text);

            // Restores the exposure and pixel format seen after connect.
            Get<TextBox>(form, "exposureText").Text = "5000";
            pixelFormat.SelectedIndex = 0;
            Click(form, "setParamBtn_Click");
        }

        [Fact]
        public void LostConnectionShowsItsBoxAndClearsTheList()
        {
            Connect();
            Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", "3");
            // Dropping the connection while grabbing must raise the disconnect string, empty the
            // device list, show Disconnected and clear CurrentCamera.
            var boxes = Boxes(() => Click(form, "startGrabBtn_Click"), 1500);
            Assert.Contains("相机连接断开: Error = 0xFFFFFFFFFFFFFFFF", boxes);
            Assert.Empty(DeviceList.Items);
            Assert.Equal("Disconnected", Get<Label>(form, "devStatusTip").Text);
            Assert.Null(form.CurrentCamera);
        }

        [Fact]
        public void SavingWithoutAFrameIsRefused()
        {
            Connect();
            int ret = 0;
            // Saving before any frame is grabbed returns -1 and raises one string. m_isSaving must
            // also be cleared on this early return.
            var boxes = Boxes(() => ret = form.SaveImageToFile(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Png));
            Assert.Equal(-1, ret);
            Assert.Equal(new[] { "没有可用的图像数据: Error = 0xFFFFFFFFFFFFFFFF" }, boxes);
            Assert.False(form.m_isSaving);
        }

        [Fact]
        public void SuffixAndFilterFollowTheType()
        {
            Assert.Equal(".jpeg", Form1.SuffixToString(VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Jpeg));
            // A type that is not defined (99) falls back to ".dat".
            Assert.Equal(".dat", Form1.SuffixToString((VkImageIO.VkImageNative.SAVE_IMAGE_TYPE)99));
            Assert.Equal("TIF 文件|*.tif|所有文件|*.*", Call(form, "GenerateFileFilter", VkImageIO.VkImageNative.SAVE_IMAGE_TYPE.Image_Tif));
        }
    }
}
