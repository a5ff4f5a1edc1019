/*
 * Tests the CB2000_1280GE Form1. The constructor shows the form and clicks enumerate and then
 * connect without waiting, so every fact starts connected. The facts check the trigger,
 * acquisition, flip and ROI controls and frame counting through the imgLabelTip text that Status
 * reads. Tests that change trigger mode, ROI or flip set them back before ending. Dispose clears
 * VISIONKIT_STUB_DROP_AFTER so a drop set by the lost-connection test does not reach later
 * instances.
 */
using System;
using System.Windows.Forms;
using CB2000_1280GE;
using Xunit;
using static VisionKitDemos.Tests.Ui;

namespace VisionKitDemos.Tests
{
    public class CB2000_1280GETests : IDisposable
    {
        private readonly Form1 form = new Form1();

        public CB2000_1280GETests()
        {
            form.Show();
            Click(form, "enumBtn_Click");
            Click(form, "connectBtn_Click");
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", null);
            form.Close();
            form.Dispose();
        }

        private string Status => Get<Label>(form, "imgLabelTip").Text;

        [Fact]
        public void EnumerateListsTheGigECamerasAndConnectFillsEveryFeature()
        {
            Assert.Equal(2, Get<ComboBox>(form, "devListBox").Items.Count);
            Assert.StartsWith("Continuous", Get<ComboBox>(form, "acqModeCombo").Text);
            Assert.StartsWith("Off", Get<ComboBox>(form, "triModeCombo").Text);
            // These are the values the form shows right after connect. Other tests restore width
            // 640, ROI off, flip None and trigger Off so this stays true.
            Assert.Equal(3, Get<ComboBox>(form, "triSourceCombo").Items.Count);
            Assert.Equal(4, Get<ComboBox>(form, "flipModeCombo").Items.Count);
            Assert.Equal("5", Get<TextBox>(form, "acqFrameCntText").Text);
            Assert.Equal("640", Get<TextBox>(form, "widthText").Text);
            Assert.Equal("480", Get<TextBox>(form, "heightText").Text);
            Assert.False(Get<CheckBox>(form, "roiEnableCheck").Checked);
        }

        [Fact]
        public void TriggerSourceFollowsHardwareTriggerAndRoiBoxesFollowRoiEnable()
        {
            Choose(form, "triModeCombo", "HardwareTrigger");
            // triSourceCombo is enabled only while the trigger mode is HardwareTrigger.
            Assert.True(Get<ComboBox>(form, "triSourceCombo").Enabled);
            Choose(form, "triModeCombo", "SoftwareTrigger");
            Assert.False(Get<ComboBox>(form, "triSourceCombo").Enabled);

            Get<CheckBox>(form, "roiEnableCheck").Checked = true;
            Assert.True(Get<TextBox>(form, "offsetXText").Enabled);
            Click(form, "startGrabBtn_Click");
            // The ROI boxes must follow the check box even while grabbing, which is why the check
            // is cleared after startGrabBtn_Click.
            Get<CheckBox>(form, "roiEnableCheck").Checked = false;
            Assert.False(Get<TextBox>(form, "offsetXText").Enabled);
            Click(form, "stopGrabBtn_Click");
        }

        [Fact]
        public void SetWritesTheRoiAndReadsItBack()
        {
            Get<CheckBox>(form, "roiEnableCheck").Checked = true;
            Get<TextBox>(form, "widthText").Text = "320";
            Get<TextBox>(form, "offsetXText").Text = "64";
            Choose(form, "flipModeCombo", "Vertical");
            // With ROI enabled, width 320, offset 64 and Vertical flip must be accepted without
            // any string and read back unchanged.
            Assert.Empty(Boxes(() => Click(form, "setParamBtn_Click")));
            Assert.Equal("320", Get<TextBox>(form, "widthText").Text);
            Assert.Equal("64", Get<TextBox>(form, "offsetXText").Text);
            Assert.StartsWith("Vertical", Get<ComboBox>(form, "flipModeCombo").Text);
            Assert.True(Get<CheckBox>(form, "roiEnableCheck").Checked);

            // Width and offset are written back while ROI is still checked. ROI is then unchecked
            // and set once more.
            Get<TextBox>(form, "widthText").Text = "640";
            Get<TextBox>(form, "offsetXText").Text = "0";
            Choose(form, "flipModeCombo", "None");
            Click(form, "setParamBtn_Click");
            Get<CheckBox>(form, "roiEnableCheck").Checked = false;
            Click(form, "setParamBtn_Click");
        }

        [Fact]
        public void SoftwareTriggerAndMultiFrameSendFramesWhileTheTriggerIsOn()
        {
            Choose(form, "triModeCombo", "SoftwareTrigger");
            Click(form, "setParamBtn_Click");
            Click(form, "startGrabBtn_Click");
            // The condition is never true, so this waits the full time. A stray frame would then
            // show up before the count is checked to be 0.
            WaitFor(() => false, 300);
            Assert.StartsWith("接收帧:0,", Status);

            Click(form, "triSoftwareBtn_Click");
            Assert.True(WaitFor(() => Status.StartsWith("接收帧:1,")));
            Click(form, "multiFrameBtn_Click");
            // One software trigger gives frame 1, and the multi-frame button adds five more
            // (acqFrameCntText is 5 after connect): 1 + 5 = 6.
            Assert.True(WaitFor(() => Status.StartsWith("接收帧:6,")));
            Assert.NotNull(Get<PictureBox>(form, "pictureBox").Image);

            Click(form, "stopGrabBtn_Click");
            Choose(form, "triModeCombo", "Off");
            Click(form, "setParamBtn_Click");
        }

        [Fact]
        public void LostConnectionShowsItsBoxAndClearsTheList()
        {
            // Set before grabbing so the connection drops during acquisition. The expected result
            // is the disconnect string, an empty list and no camera.
            Environment.SetEnvironmentVariable("VISIONKIT_STUB_DROP_AFTER", "2");
            var boxes = Boxes(() => Click(form, "startGrabBtn_Click"), 1500);
            Assert.Contains("相机连接断开: Error = 0xFFFFFFFFFFFFFFFF", boxes);
            Assert.Empty(Get<ComboBox>(form, "devListBox").Items);
            Assert.Null(form.CurrentCamera);
        }
    }
}
