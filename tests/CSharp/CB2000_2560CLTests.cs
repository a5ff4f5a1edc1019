/*
 * Drives the CB2000_2560CL demo form through its private handlers with the Ui helpers, checking
 * enumeration, card and camera connect and disconnect, parameter round trips, free-run and
 * triggered grabbing, loss of the card, and the error boxes raised by bad input. The constructor
 * shows and enumerates a fresh form for every test. Tests that change parameters set them back
 * before they end, to AreaScan, Mono, width 1024 and triggers off. Tests run one at a time because
 * the assembly turns off parallel runs.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using CB2000_2560CL;
using Xunit;
using static VisionKitDemos.Tests.Ui;

namespace VisionKitDemos.Tests
{
    public class CB2000_2560CLTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so each test gets its own form.
        /// </summary>
        private readonly Form1 form = new Form1();

        public CB2000_2560CLTests()
        {
            form.Show();
            // Enumerating here fills sgListBox and camListBox, which ConnectCamera's index 2
            // depends on.
            Click(form, "enumBtn_Click");
        }

        public void Dispose()
        {
            // Cleared here as well, so a test that fails before resetting the variable cannot make
            // the device drop in later tests.
            Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", null);
            form.Close();
            form.Dispose();
        }

        /// <summary>
        /// The tests match the start of this label, a frame count followed by a comma.
        /// </summary>
        private string Status => Get<Label>(form, "imgLabelTip").Text;

        private void ConnectCamera()
        {
            // Index 2 is "CameraLink camera 0", the camera behind the card, after the two GigE
            // cameras.
            Get<ComboBox>(form, "camListBox").SelectedIndex = 2;
            Click(form, "camConnectBtn_Click");
        }

        [Fact]
        public void EnumerateSortsTheCardFromTheCameras()
        {
            // Only the CameraLink card appears in the card list, while the camera list puts the
            // GigE cameras first.
            Assert.Equal(new object[] { "CameraLink card 0" }, Get<ComboBox>(form, "sgListBox").Items.Cast<object>());
            Assert.Equal(new object[] { "GigE camera 0", "GigE camera 1", "CameraLink camera 0" }, Get<ComboBox>(form, "camListBox").Items.Cast<object>());
        }

        [Fact]
        public void CardConnectGrabsFramesAndStops()
        {
            Click(form, "sgConnectBtn_Click");
            Assert.Equal("Connected", Get<Label>(form, "sgStatusTip").Text);
            // The width is read from the card on connect; 1024 is the baseline that the other
            // tests restore.
            Assert.Equal("1024", Get<TextBox>(form, "horizontalEdit").Text);
            Click(form, "startGrabBtn_Click");
            Assert.Equal("Acquiring Images", Get<Label>(form, "sgStatusTip").Text);
            // Waits until an image is shown and the count starts with 2.
            Assert.True(WaitFor(() => Get<PictureBox>(form, "pictureBox").Image != null && Status.StartsWith("接收帧:2")));
            Click(form, "stopGrabBtn_Click");
            Click(form, "sgDisconnectBtn_Click");
            Assert.Equal("Disconnected", Get<Label>(form, "sgStatusTip").Text);
        }

        [Fact]
        public void CardParametersAndTheLineTriggerGroup()
        {
            Click(form, "sgConnectBtn_Click");
            // The line trigger group is enabled only while the scan type is LineScan.
            Assert.False(Get<GroupBox>(form, "lineTriggerGrp").Enabled);
            Choose(form, "camScanTypeBox", "LineScan");
            Assert.True(Get<GroupBox>(form, "lineTriggerGrp").Enabled);
            Get<TextBox>(form, "horizontalEdit").Text = "512";
            Choose(form, "camColorTypeBox", "BayerRG");
            // An empty list means that setting the parameters opened no error box.
            Assert.Empty(Boxes(() => Click(form, "sgSetParamBtn_Click")));
            Click(form, "sgGetParamBtn_Click");
            Assert.Equal("512", Get<TextBox>(form, "horizontalEdit").Text);
            // Choose picks entries with FindString, which matches by prefix, so only the start of
            // the entry text is checked.
            Assert.StartsWith("LineScan", Get<ComboBox>(form, "camScanTypeBox").Text);

            Click(form, "startGrabBtn_Click");
            Assert.True(WaitFor(() => Get<PictureBox>(form, "pictureBox").Image != null));
            // A BayerRG colour type gives a 24-bit RGB picture instead of a mono one.
            Assert.Equal(System.Drawing.Imaging.PixelFormat.Format24bppRgb, Get<PictureBox>(form, "pictureBox").Image.PixelFormat);
            Click(form, "stopGrabBtn_Click");

            Choose(form, "camScanTypeBox", "AreaScan");
            Choose(form, "camColorTypeBox", "Mono");
            Get<TextBox>(form, "horizontalEdit").Text = "1024";
            Click(form, "sgSetParamBtn_Click");
        }

        [Fact]
        public void FrameSoftwareTriggerSendsOneFrame()
        {
            Click(form, "sgConnectBtn_Click");
            Choose(form, "frameTriggerEnableBox", "On");
            Choose(form, "frameTriggerSourceBox", "Software");
            Click(form, "sgSetParamBtn_Click");
            Click(form, "startGrabBtn_Click");
            // WaitFor(() => false, 300) only pumps messages for 300 ms, leaving time for any frame
            // that should not arrive.
            WaitFor(() => false, 300);
            // The comma pins the count to exactly 0, not 0 followed by more digits.
            Assert.StartsWith("接收帧:0,", Status);
            Click(form, "frameTriggerSoftwareBtn_Click");
            Assert.True(WaitFor(() => Status.StartsWith("接收帧:1,")));
            Click(form, "stopGrabBtn_Click");
            Choose(form, "frameTriggerEnableBox", "Off");
            Click(form, "sgSetParamBtn_Click");
        }

        [Fact]
        public void CameraParametersAndMultiFrameThroughTheCard()
        {
            Click(form, "sgConnectBtn_Click");
            ConnectCamera();
            Assert.Equal("Connected", Get<Label>(form, "camStatusTip").Text);
            Assert.Equal("640", Get<TextBox>(form, "widthText").Text);
            Assert.Equal("10", Get<TextBox>(form, "frameRateEdit").Text);

            Get<TextBox>(form, "acqFrameCntText").Text = "3";
            Choose(form, "triModeCombo", "SoftwareTrigger");
            Assert.Empty(Boxes(() => Click(form, "camSetParamBtn_Click")));
            Assert.Equal("3", Get<TextBox>(form, "acqFrameCntText").Text);

            Click(form, "startGrabBtn_Click");
            WaitFor(() => false, 300);
            Assert.StartsWith("接收帧:0,", Status);
            // Multi-frame sends the 3 frames set in acqFrameCntText; the single software trigger
            // at 118 then brings the total to 4.
            Click(form, "multiFrameBtn_Click");
            Assert.True(WaitFor(() => Status.StartsWith("接收帧:3,")));
            Click(form, "triSoftwareBtn_Click");
            Assert.True(WaitFor(() => Status.StartsWith("接收帧:4,")));
            Click(form, "stopGrabBtn_Click");

            Choose(form, "triModeCombo", "Off");
            Get<TextBox>(form, "acqFrameCntText").Text = "5";
            Click(form, "camSetParamBtn_Click");
            Click(form, "camDisconnectBtn_Click");
            Assert.Equal("Disconnected", Get<Label>(form, "camStatusTip").Text);
        }

        [Fact]
        public void LostCardShowsItsBoxAndClearsTheCardList()
        {
            Click(form, "sgConnectBtn_Click");
            // Set after connecting. The grab is then expected to end with the disconnect box,
            // which Boxes collects during its 1500 ms wait.
            Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", "2");
            var boxes = Boxes(() => Click(form, "startGrabBtn_Click"), 1500);
            Assert.Contains("相机连接断开: Error = 0xFFFFFFFFFFFFFFFF", boxes);
            // After the loss the card list is emptied and the form drops its CurrentCamera.
            Assert.Empty(Get<ComboBox>(form, "sgListBox").Items);
            Assert.Equal("Disconnected", Get<Label>(form, "sgStatusTip").Text);
            Assert.Null(form.CurrentCamera);
        }

        [Fact]
        public void UnchosenListsAndBadTextAreReportedAndTheCameraKeepsItsOwnContext()
        {
            Click(form, "sgConnectBtn_Click");
            ConnectCamera();
            Get<ComboBox>(form, "camScanTypeBox").SelectedIndex = -1;
            Get<TextBox>(form, "frameTriggerRateEdit").Text = "fast";
            // The unselected scan type raises no box; only the bad rate text is reported. The scan
            // type then reads back as AreaScan.
            Assert.Equal(new[] { "设置Internal Frame Trigger Actual Freq (Hz)失败: Error = 0xFFFFFFFFFFFFFFFF" }, Boxes(() => Click(form, "sgSetParamBtn_Click")));
            Assert.Equal("AreaScan", Get<ComboBox>(form, "camScanTypeBox").Text);

            Get<ComboBox>(form, "triModeCombo").SelectedIndex = -1;
            ComboBox pixelFormat = Get<ComboBox>(form, "pixelFormatCombo");
            pixelFormat.SelectedIndex = -1;
            pixelFormat.Text = "Mono16";
            Get<TextBox>(form, "expoEdit").Text = "-5";
            // The unselected trigger mode raises no box. The typed "Mono16" and the negative
            // exposure each give one box, in that order.
            Assert.Equal(new[] { "设置PixelFormat失败: Error = 0xFFFFFFFFFA000006", "设置Exposure Time失败: Error = 0xFFFFFFFFFFFFFFFF" }, Boxes(() => Click(form, "camSetParamBtn_Click")));

            Click(form, "camDisconnectBtn_Click");
            // Disconnecting the camera leaves the form's card context pointer set.
            Assert.NotEqual(IntPtr.Zero, Get<IntPtr>(form, "_connectContextPtr"));
        }
    }
}
