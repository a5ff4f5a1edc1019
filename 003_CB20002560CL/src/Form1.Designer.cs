using System.Drawing;
using System.Windows.Forms;

namespace CB2000_2560CL
{
    partial class Form1
    {
        /// <summary>
        ///  Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        ///  Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        ///  Required method for Designer support - do not modify
        ///  the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            imgLabelTip = new Label();
            camStatusTip = new Label();
            sgStatusTip = new Label();
            label18 = new Label();
            label17 = new Label();
            devTabCtrl = new TabControl();
            sgPage = new TabPage();
            sgParamConfigGrp = new GroupBox();
            sgConfigLoadBtn = new Button();
            sgConfigSaveBtn = new Button();
            sgSetParamBtn = new Button();
            sgGetParamBtn = new Button();
            tabControl1 = new TabControl();
            tabPage1 = new TabPage();
            verticalEdit = new TextBox();
            label9 = new Label();
            horizontalEdit = new TextBox();
            label8 = new Label();
            tapGeometryBox = new ComboBox();
            label7 = new Label();
            camScanTypeBox = new ComboBox();
            label6 = new Label();
            camPixelDepthBox = new ComboBox();
            label5 = new Label();
            camColorTypeBox = new ComboBox();
            label4 = new Label();
            camLinkConfigBox = new ComboBox();
            label3 = new Label();
            tabPage2 = new TabPage();
            frameTriggerGrp = new GroupBox();
            frameTriggerSoftwareBtn = new Button();
            frameTriggerSourceBox = new ComboBox();
            label14 = new Label();
            frameTriggerEnableBox = new ComboBox();
            label15 = new Label();
            frameTriggerRateEdit = new TextBox();
            label16 = new Label();
            lineTriggerGrp = new GroupBox();
            lineTriggerSoftwareBtn = new Button();
            lineTriggerSourceBox = new ComboBox();
            label13 = new Label();
            lineTriggerEnableBox = new ComboBox();
            label12 = new Label();
            lineTriggerRateEdit = new TextBox();
            label11 = new Label();
            CC1Box = new ComboBox();
            label10 = new Label();
            imgSaveGrp = new GroupBox();
            savePngBtn = new Button();
            saveTifBtn = new Button();
            saveJpegBtn = new Button();
            saveBmpBtn = new Button();
            saveRawBtn = new Button();
            imgCaptureGrp = new GroupBox();
            stopGrabBtn = new Button();
            startGrabBtn = new Button();
            camPage = new TabPage();
            triggerCtrlGrp = new GroupBox();
            triModeCombo = new ComboBox();
            triSoftwareBtn = new Button();
            label27 = new Label();
            triSourceCombo = new ComboBox();
            label28 = new Label();
            groupBox3 = new GroupBox();
            acqFrameCntText = new TextBox();
            acqModeCombo = new ComboBox();
            multiFrameBtn = new Button();
            label29 = new Label();
            label30 = new Label();
            camParamConfigGrp = new GroupBox();
            flipModeCombo = new ComboBox();
            lable5 = new Label();
            roiEnableCheck = new CheckBox();
            heightText = new TextBox();
            label19 = new Label();
            widthText = new TextBox();
            label20 = new Label();
            offsetYText = new TextBox();
            label21 = new Label();
            offsetXText = new TextBox();
            label26 = new Label();
            camConfigLoadBtn = new Button();
            camConfigSaveBtn = new Button();
            pixelFormatCombo = new ComboBox();
            label25 = new Label();
            frameRateEdit = new TextBox();
            label24 = new Label();
            gainEdit = new TextBox();
            label23 = new Label();
            expoEdit = new TextBox();
            label22 = new Label();
            camGetParamBtn = new Button();
            camSetParamBtn = new Button();
            devControlGrp = new GroupBox();
            camDisconnectBtn = new Button();
            camConnectBtn = new Button();
            enumBtn = new Button();
            sgDisconnectBtn = new Button();
            sgConnectBtn = new Button();
            label2 = new Label();
            label1 = new Label();
            camListBox = new ComboBox();
            sgListBox = new ComboBox();
            pictureBox = new PictureBox();
            devTabCtrl.SuspendLayout();
            sgPage.SuspendLayout();
            sgParamConfigGrp.SuspendLayout();
            tabControl1.SuspendLayout();
            tabPage1.SuspendLayout();
            tabPage2.SuspendLayout();
            frameTriggerGrp.SuspendLayout();
            lineTriggerGrp.SuspendLayout();
            imgSaveGrp.SuspendLayout();
            imgCaptureGrp.SuspendLayout();
            camPage.SuspendLayout();
            triggerCtrlGrp.SuspendLayout();
            groupBox3.SuspendLayout();
            camParamConfigGrp.SuspendLayout();
            devControlGrp.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)pictureBox).BeginInit();
            SuspendLayout();
            // 
            // imgLabelTip
            // 
            imgLabelTip.AutoSize = true;
            imgLabelTip.Location = new Point(317, 604);
            imgLabelTip.Name = "imgLabelTip";
            imgLabelTip.Size = new Size(47, 12);
            imgLabelTip.TabIndex = 15;
            imgLabelTip.Text = "label21";
            // 
            // camStatusTip
            // 
            camStatusTip.AutoSize = true;
            camStatusTip.Location = new Point(78, 622);
            camStatusTip.Name = "camStatusTip";
            camStatusTip.Size = new Size(47, 12);
            camStatusTip.TabIndex = 14;
            camStatusTip.Text = "label20";
            // 
            // sgStatusTip
            // 
            sgStatusTip.AutoSize = true;
            sgStatusTip.Location = new Point(78, 604);
            sgStatusTip.Name = "sgStatusTip";
            sgStatusTip.Size = new Size(47, 12);
            sgStatusTip.TabIndex = 13;
            sgStatusTip.Text = "label19";
            // 
            // label18
            // 
            label18.AutoSize = true;
            label18.Location = new Point(5, 622);
            label18.Name = "label18";
            label18.Size = new Size(53, 12);
            label18.TabIndex = 12;
            label18.Text = "相机状态";
            // 
            // label17
            // 
            label17.AutoSize = true;
            label17.Location = new Point(5, 604);
            label17.Name = "label17";
            label17.Size = new Size(65, 12);
            label17.TabIndex = 11;
            label17.Text = "采集卡状态";
            // 
            // devTabCtrl
            // 
            devTabCtrl.Controls.Add(sgPage);
            devTabCtrl.Controls.Add(camPage);
            devTabCtrl.Location = new Point(653, 3);
            devTabCtrl.Name = "devTabCtrl";
            devTabCtrl.SelectedIndex = 0;
            devTabCtrl.Size = new Size(319, 629);
            devTabCtrl.TabIndex = 10;
            // 
            // sgPage
            // 
            sgPage.Controls.Add(sgParamConfigGrp);
            sgPage.Controls.Add(imgSaveGrp);
            sgPage.Controls.Add(imgCaptureGrp);
            sgPage.Location = new Point(4, 22);
            sgPage.Name = "sgPage";
            sgPage.Padding = new Padding(3);
            sgPage.Size = new Size(311, 603);
            sgPage.TabIndex = 0;
            sgPage.Text = "采集卡";
            sgPage.UseVisualStyleBackColor = true;
            // 
            // sgParamConfigGrp
            // 
            sgParamConfigGrp.Controls.Add(sgConfigLoadBtn);
            sgParamConfigGrp.Controls.Add(sgConfigSaveBtn);
            sgParamConfigGrp.Controls.Add(sgSetParamBtn);
            sgParamConfigGrp.Controls.Add(sgGetParamBtn);
            sgParamConfigGrp.Controls.Add(tabControl1);
            sgParamConfigGrp.Location = new Point(7, 182);
            sgParamConfigGrp.Name = "sgParamConfigGrp";
            sgParamConfigGrp.Size = new Size(298, 415);
            sgParamConfigGrp.TabIndex = 2;
            sgParamConfigGrp.TabStop = false;
            sgParamConfigGrp.Text = "参数配置";
            // 
            // sgConfigLoadBtn
            // 
            sgConfigLoadBtn.Location = new Point(155, 384);
            sgConfigLoadBtn.Name = "sgConfigLoadBtn";
            sgConfigLoadBtn.Size = new Size(137, 23);
            sgConfigLoadBtn.TabIndex = 9;
            sgConfigLoadBtn.Text = "配置参数加载";
            sgConfigLoadBtn.UseVisualStyleBackColor = true;
            sgConfigLoadBtn.Click += sgConfigLoadBtn_Click;
            // 
            // sgConfigSaveBtn
            // 
            sgConfigSaveBtn.Location = new Point(7, 384);
            sgConfigSaveBtn.Name = "sgConfigSaveBtn";
            sgConfigSaveBtn.Size = new Size(137, 23);
            sgConfigSaveBtn.TabIndex = 8;
            sgConfigSaveBtn.Text = "配置参数保存";
            sgConfigSaveBtn.UseVisualStyleBackColor = true;
            sgConfigSaveBtn.Click += sgConfigSaveBtn_Click;
            // 
            // sgSetParamBtn
            // 
            sgSetParamBtn.Location = new Point(155, 355);
            sgSetParamBtn.Name = "sgSetParamBtn";
            sgSetParamBtn.Size = new Size(137, 23);
            sgSetParamBtn.TabIndex = 7;
            sgSetParamBtn.Text = "参数设置";
            sgSetParamBtn.UseVisualStyleBackColor = true;
            sgSetParamBtn.Click += sgSetParamBtn_Click;
            // 
            // sgGetParamBtn
            // 
            sgGetParamBtn.Location = new Point(7, 355);
            sgGetParamBtn.Name = "sgGetParamBtn";
            sgGetParamBtn.Size = new Size(137, 23);
            sgGetParamBtn.TabIndex = 6;
            sgGetParamBtn.Text = "参数获取";
            sgGetParamBtn.UseVisualStyleBackColor = true;
            sgGetParamBtn.Click += sgGetParamBtn_Click;
            // 
            // tabControl1
            // 
            tabControl1.Controls.Add(tabPage1);
            tabControl1.Controls.Add(tabPage2);
            tabControl1.Location = new Point(7, 21);
            tabControl1.Name = "tabControl1";
            tabControl1.SelectedIndex = 0;
            tabControl1.Size = new Size(285, 328);
            tabControl1.TabIndex = 0;
            // 
            // tabPage1
            // 
            tabPage1.Controls.Add(verticalEdit);
            tabPage1.Controls.Add(label9);
            tabPage1.Controls.Add(horizontalEdit);
            tabPage1.Controls.Add(label8);
            tabPage1.Controls.Add(tapGeometryBox);
            tabPage1.Controls.Add(label7);
            tabPage1.Controls.Add(camScanTypeBox);
            tabPage1.Controls.Add(label6);
            tabPage1.Controls.Add(camPixelDepthBox);
            tabPage1.Controls.Add(label5);
            tabPage1.Controls.Add(camColorTypeBox);
            tabPage1.Controls.Add(label4);
            tabPage1.Controls.Add(camLinkConfigBox);
            tabPage1.Controls.Add(label3);
            tabPage1.Location = new Point(4, 22);
            tabPage1.Name = "tabPage1";
            tabPage1.Padding = new Padding(3);
            tabPage1.Size = new Size(277, 302);
            tabPage1.TabIndex = 0;
            tabPage1.Text = "Basic Grab";
            tabPage1.UseVisualStyleBackColor = true;
            // 
            // verticalEdit
            // 
            verticalEdit.Location = new Point(142, 264);
            verticalEdit.Name = "verticalEdit";
            verticalEdit.Size = new Size(129, 21);
            verticalEdit.TabIndex = 21;
            // 
            // label9
            // 
            label9.AutoSize = true;
            label9.Location = new Point(6, 268);
            label9.Name = "label9";
            label9.Size = new Size(95, 12);
            label9.TabIndex = 20;
            label9.Text = "Vertical Active";
            // 
            // horizontalEdit
            // 
            horizontalEdit.Location = new Point(142, 221);
            horizontalEdit.Name = "horizontalEdit";
            horizontalEdit.Size = new Size(129, 21);
            horizontalEdit.TabIndex = 19;
            // 
            // label8
            // 
            label8.AutoSize = true;
            label8.Location = new Point(6, 225);
            label8.Name = "label8";
            label8.Size = new Size(107, 12);
            label8.TabIndex = 18;
            label8.Text = "Horizontal Active";
            // 
            // tapGeometryBox
            // 
            tapGeometryBox.FormattingEnabled = true;
            tapGeometryBox.Location = new Point(142, 179);
            tapGeometryBox.Name = "tapGeometryBox";
            tapGeometryBox.Size = new Size(129, 20);
            tapGeometryBox.TabIndex = 17;
            // 
            // label7
            // 
            label7.AutoSize = true;
            label7.Location = new Point(6, 183);
            label7.Name = "label7";
            label7.Size = new Size(119, 12);
            label7.TabIndex = 16;
            label7.Text = "Device Tap Geometry";
            // 
            // camScanTypeBox
            // 
            camScanTypeBox.FormattingEnabled = true;
            camScanTypeBox.Location = new Point(142, 137);
            camScanTypeBox.Name = "camScanTypeBox";
            camScanTypeBox.Size = new Size(129, 20);
            camScanTypeBox.TabIndex = 15;
            camScanTypeBox.SelectedIndexChanged += camScanTypeBox_SelectedIndexChanged;
            // 
            // label6
            // 
            label6.AutoSize = true;
            label6.Location = new Point(6, 141);
            label6.Name = "label6";
            label6.Size = new Size(101, 12);
            label6.TabIndex = 14;
            label6.Text = "Camera Scan Type";
            // 
            // camPixelDepthBox
            // 
            camPixelDepthBox.FormattingEnabled = true;
            camPixelDepthBox.Location = new Point(142, 95);
            camPixelDepthBox.Name = "camPixelDepthBox";
            camPixelDepthBox.Size = new Size(129, 20);
            camPixelDepthBox.TabIndex = 13;
            // 
            // label5
            // 
            label5.AutoSize = true;
            label5.Location = new Point(6, 99);
            label5.Name = "label5";
            label5.Size = new Size(113, 12);
            label5.TabIndex = 12;
            label5.Text = "Camera Pixel Depth";
            // 
            // camColorTypeBox
            // 
            camColorTypeBox.FormattingEnabled = true;
            camColorTypeBox.Location = new Point(142, 53);
            camColorTypeBox.Name = "camColorTypeBox";
            camColorTypeBox.Size = new Size(129, 20);
            camColorTypeBox.TabIndex = 11;
            // 
            // label4
            // 
            label4.AutoSize = true;
            label4.Location = new Point(6, 57);
            label4.Name = "label4";
            label4.Size = new Size(107, 12);
            label4.TabIndex = 10;
            label4.Text = "Camera Color Type";
            // 
            // camLinkConfigBox
            // 
            camLinkConfigBox.FormattingEnabled = true;
            camLinkConfigBox.Location = new Point(142, 11);
            camLinkConfigBox.Name = "camLinkConfigBox";
            camLinkConfigBox.Size = new Size(129, 20);
            camLinkConfigBox.TabIndex = 9;
            // 
            // label3
            // 
            label3.AutoSize = true;
            label3.Location = new Point(6, 15);
            label3.Name = "label3";
            label3.Size = new Size(113, 12);
            label3.TabIndex = 4;
            label3.Text = "Camera Link Config";
            // 
            // tabPage2
            // 
            tabPage2.Controls.Add(frameTriggerGrp);
            tabPage2.Controls.Add(lineTriggerGrp);
            tabPage2.Controls.Add(CC1Box);
            tabPage2.Controls.Add(label10);
            tabPage2.Location = new Point(4, 22);
            tabPage2.Name = "tabPage2";
            tabPage2.Padding = new Padding(3);
            tabPage2.Size = new Size(277, 302);
            tabPage2.TabIndex = 1;
            tabPage2.Text = "External Trigger";
            tabPage2.UseVisualStyleBackColor = true;
            // 
            // frameTriggerGrp
            // 
            frameTriggerGrp.Controls.Add(frameTriggerSoftwareBtn);
            frameTriggerGrp.Controls.Add(frameTriggerSourceBox);
            frameTriggerGrp.Controls.Add(label14);
            frameTriggerGrp.Controls.Add(frameTriggerEnableBox);
            frameTriggerGrp.Controls.Add(label15);
            frameTriggerGrp.Controls.Add(frameTriggerRateEdit);
            frameTriggerGrp.Controls.Add(label16);
            frameTriggerGrp.Location = new Point(7, 166);
            frameTriggerGrp.Name = "frameTriggerGrp";
            frameTriggerGrp.Size = new Size(264, 126);
            frameTriggerGrp.TabIndex = 27;
            frameTriggerGrp.TabStop = false;
            frameTriggerGrp.Text = "帧触发配置";
            // 
            // frameTriggerSoftwareBtn
            // 
            frameTriggerSoftwareBtn.Location = new Point(8, 97);
            frameTriggerSoftwareBtn.Name = "frameTriggerSoftwareBtn";
            frameTriggerSoftwareBtn.Size = new Size(250, 23);
            frameTriggerSoftwareBtn.TabIndex = 26;
            frameTriggerSoftwareBtn.Text = "帧软触发";
            frameTriggerSoftwareBtn.UseVisualStyleBackColor = true;
            frameTriggerSoftwareBtn.Click += frameTriggerSoftwareBtn_Click;
            // 
            // frameTriggerSourceBox
            // 
            frameTriggerSourceBox.FormattingEnabled = true;
            frameTriggerSourceBox.Location = new Point(137, 45);
            frameTriggerSourceBox.Name = "frameTriggerSourceBox";
            frameTriggerSourceBox.Size = new Size(121, 20);
            frameTriggerSourceBox.TabIndex = 25;
            // 
            // label14
            // 
            label14.AutoSize = true;
            label14.Location = new Point(6, 48);
            label14.Name = "label14";
            label14.Size = new Size(125, 12);
            label14.TabIndex = 24;
            label14.Text = "Frame Trigger Source";
            // 
            // frameTriggerEnableBox
            // 
            frameTriggerEnableBox.FormattingEnabled = true;
            frameTriggerEnableBox.Location = new Point(137, 20);
            frameTriggerEnableBox.Name = "frameTriggerEnableBox";
            frameTriggerEnableBox.Size = new Size(121, 20);
            frameTriggerEnableBox.TabIndex = 14;
            // 
            // label15
            // 
            label15.AutoSize = true;
            label15.Location = new Point(6, 23);
            label15.Name = "label15";
            label15.Size = new Size(125, 12);
            label15.TabIndex = 13;
            label15.Text = "Frame Trigger Enable";
            // 
            // frameTriggerRateEdit
            // 
            frameTriggerRateEdit.Location = new Point(173, 71);
            frameTriggerRateEdit.Name = "frameTriggerRateEdit";
            frameTriggerRateEdit.Size = new Size(85, 21);
            frameTriggerRateEdit.TabIndex = 23;
            // 
            // label16
            // 
            label16.AutoSize = true;
            label16.Location = new Point(6, 74);
            label16.Name = "label16";
            label16.Size = new Size(167, 12);
            label16.TabIndex = 22;
            label16.Text = "Frame Internal Trigger Rate";
            // 
            // lineTriggerGrp
            // 
            lineTriggerGrp.Controls.Add(lineTriggerSoftwareBtn);
            lineTriggerGrp.Controls.Add(lineTriggerSourceBox);
            lineTriggerGrp.Controls.Add(label13);
            lineTriggerGrp.Controls.Add(lineTriggerEnableBox);
            lineTriggerGrp.Controls.Add(label12);
            lineTriggerGrp.Controls.Add(lineTriggerRateEdit);
            lineTriggerGrp.Controls.Add(label11);
            lineTriggerGrp.Location = new Point(7, 33);
            lineTriggerGrp.Name = "lineTriggerGrp";
            lineTriggerGrp.Size = new Size(264, 126);
            lineTriggerGrp.TabIndex = 12;
            lineTriggerGrp.TabStop = false;
            lineTriggerGrp.Text = "行触发配置";
            // 
            // lineTriggerSoftwareBtn
            // 
            lineTriggerSoftwareBtn.Location = new Point(8, 97);
            lineTriggerSoftwareBtn.Name = "lineTriggerSoftwareBtn";
            lineTriggerSoftwareBtn.Size = new Size(250, 23);
            lineTriggerSoftwareBtn.TabIndex = 26;
            lineTriggerSoftwareBtn.Text = "行软触发";
            lineTriggerSoftwareBtn.UseVisualStyleBackColor = true;
            lineTriggerSoftwareBtn.Click += lineTriggerSoftwareBtn_Click;
            // 
            // lineTriggerSourceBox
            // 
            lineTriggerSourceBox.FormattingEnabled = true;
            lineTriggerSourceBox.Location = new Point(137, 45);
            lineTriggerSourceBox.Name = "lineTriggerSourceBox";
            lineTriggerSourceBox.Size = new Size(121, 20);
            lineTriggerSourceBox.TabIndex = 25;
            // 
            // label13
            // 
            label13.AutoSize = true;
            label13.Location = new Point(6, 48);
            label13.Name = "label13";
            label13.Size = new Size(119, 12);
            label13.TabIndex = 24;
            label13.Text = "Line Trigger Source";
            // 
            // lineTriggerEnableBox
            // 
            lineTriggerEnableBox.FormattingEnabled = true;
            lineTriggerEnableBox.Location = new Point(137, 20);
            lineTriggerEnableBox.Name = "lineTriggerEnableBox";
            lineTriggerEnableBox.Size = new Size(121, 20);
            lineTriggerEnableBox.TabIndex = 14;
            // 
            // label12
            // 
            label12.AutoSize = true;
            label12.Location = new Point(6, 23);
            label12.Name = "label12";
            label12.Size = new Size(119, 12);
            label12.TabIndex = 13;
            label12.Text = "Line Trigger Enable";
            // 
            // lineTriggerRateEdit
            // 
            lineTriggerRateEdit.Location = new Point(173, 71);
            lineTriggerRateEdit.Name = "lineTriggerRateEdit";
            lineTriggerRateEdit.Size = new Size(85, 21);
            lineTriggerRateEdit.TabIndex = 23;
            // 
            // label11
            // 
            label11.AutoSize = true;
            label11.Location = new Point(6, 74);
            label11.Name = "label11";
            label11.Size = new Size(161, 12);
            label11.TabIndex = 22;
            label11.Text = "Line Internal Trigger Rate";
            // 
            // CC1Box
            // 
            CC1Box.FormattingEnabled = true;
            CC1Box.Location = new Point(144, 8);
            CC1Box.Name = "CC1Box";
            CC1Box.Size = new Size(121, 20);
            CC1Box.TabIndex = 11;
            // 
            // label10
            // 
            label10.AutoSize = true;
            label10.Location = new Point(12, 12);
            label10.Name = "label10";
            label10.Size = new Size(23, 12);
            label10.TabIndex = 10;
            label10.Text = "CC1";
            // 
            // imgSaveGrp
            // 
            imgSaveGrp.Controls.Add(savePngBtn);
            imgSaveGrp.Controls.Add(saveTifBtn);
            imgSaveGrp.Controls.Add(saveJpegBtn);
            imgSaveGrp.Controls.Add(saveBmpBtn);
            imgSaveGrp.Controls.Add(saveRawBtn);
            imgSaveGrp.Location = new Point(7, 67);
            imgSaveGrp.Name = "imgSaveGrp";
            imgSaveGrp.Size = new Size(298, 109);
            imgSaveGrp.TabIndex = 1;
            imgSaveGrp.TabStop = false;
            imgSaveGrp.Text = "图像保存";
            // 
            // savePngBtn
            // 
            savePngBtn.Location = new Point(155, 78);
            savePngBtn.Name = "savePngBtn";
            savePngBtn.Size = new Size(137, 23);
            savePngBtn.TabIndex = 5;
            savePngBtn.Text = "保存png";
            savePngBtn.UseVisualStyleBackColor = true;
            savePngBtn.Click += savePngBtn_Click;
            // 
            // saveTifBtn
            // 
            saveTifBtn.Location = new Point(7, 78);
            saveTifBtn.Name = "saveTifBtn";
            saveTifBtn.Size = new Size(137, 23);
            saveTifBtn.TabIndex = 4;
            saveTifBtn.Text = "保存tif";
            saveTifBtn.UseVisualStyleBackColor = true;
            saveTifBtn.Click += saveTifBtn_Click;
            // 
            // saveJpegBtn
            // 
            saveJpegBtn.Location = new Point(155, 49);
            saveJpegBtn.Name = "saveJpegBtn";
            saveJpegBtn.Size = new Size(137, 23);
            saveJpegBtn.TabIndex = 3;
            saveJpegBtn.Text = "保存jpeg";
            saveJpegBtn.UseVisualStyleBackColor = true;
            saveJpegBtn.Click += saveJpegBtn_Click;
            // 
            // saveBmpBtn
            // 
            saveBmpBtn.Location = new Point(7, 49);
            saveBmpBtn.Name = "saveBmpBtn";
            saveBmpBtn.Size = new Size(137, 23);
            saveBmpBtn.TabIndex = 2;
            saveBmpBtn.Text = "保存bmp";
            saveBmpBtn.UseVisualStyleBackColor = true;
            saveBmpBtn.Click += saveBmpBtn_Click;
            // 
            // saveRawBtn
            // 
            saveRawBtn.Location = new Point(6, 20);
            saveRawBtn.Name = "saveRawBtn";
            saveRawBtn.Size = new Size(286, 23);
            saveRawBtn.TabIndex = 1;
            saveRawBtn.Text = "保存raw";
            saveRawBtn.UseVisualStyleBackColor = true;
            saveRawBtn.Click += saveRawBtn_Click;
            // 
            // imgCaptureGrp
            // 
            imgCaptureGrp.Controls.Add(stopGrabBtn);
            imgCaptureGrp.Controls.Add(startGrabBtn);
            imgCaptureGrp.Location = new Point(7, 7);
            imgCaptureGrp.Name = "imgCaptureGrp";
            imgCaptureGrp.Size = new Size(298, 54);
            imgCaptureGrp.TabIndex = 0;
            imgCaptureGrp.TabStop = false;
            imgCaptureGrp.Text = "图像采集";
            // 
            // stopGrabBtn
            // 
            stopGrabBtn.Location = new Point(155, 21);
            stopGrabBtn.Name = "stopGrabBtn";
            stopGrabBtn.Size = new Size(137, 23);
            stopGrabBtn.TabIndex = 1;
            stopGrabBtn.Text = "停止采集";
            stopGrabBtn.UseVisualStyleBackColor = true;
            stopGrabBtn.Click += stopGrabBtn_Click;
            // 
            // startGrabBtn
            // 
            startGrabBtn.Location = new Point(7, 21);
            startGrabBtn.Name = "startGrabBtn";
            startGrabBtn.Size = new Size(137, 23);
            startGrabBtn.TabIndex = 0;
            startGrabBtn.Text = "开始采集";
            startGrabBtn.UseVisualStyleBackColor = true;
            startGrabBtn.Click += startGrabBtn_Click;
            // 
            // camPage
            // 
            camPage.Controls.Add(triggerCtrlGrp);
            camPage.Controls.Add(groupBox3);
            camPage.Controls.Add(camParamConfigGrp);
            camPage.Controls.Add(camGetParamBtn);
            camPage.Controls.Add(camSetParamBtn);
            camPage.Location = new Point(4, 22);
            camPage.Name = "camPage";
            camPage.Padding = new Padding(3);
            camPage.Size = new Size(311, 603);
            camPage.TabIndex = 1;
            camPage.Text = "相机";
            camPage.UseVisualStyleBackColor = true;
            // 
            // triggerCtrlGrp
            // 
            triggerCtrlGrp.Controls.Add(triModeCombo);
            triggerCtrlGrp.Controls.Add(triSoftwareBtn);
            triggerCtrlGrp.Controls.Add(label27);
            triggerCtrlGrp.Controls.Add(triSourceCombo);
            triggerCtrlGrp.Controls.Add(label28);
            triggerCtrlGrp.Location = new Point(8, 112);
            triggerCtrlGrp.Name = "triggerCtrlGrp";
            triggerCtrlGrp.Size = new Size(293, 102);
            triggerCtrlGrp.TabIndex = 35;
            triggerCtrlGrp.TabStop = false;
            triggerCtrlGrp.Text = "触发控制";
            // 
            // triModeCombo
            // 
            triModeCombo.FormattingEnabled = true;
            triModeCombo.Location = new Point(142, 20);
            triModeCombo.Name = "triModeCombo";
            triModeCombo.Size = new Size(146, 20);
            triModeCombo.TabIndex = 11;
            triModeCombo.SelectedIndexChanged += triModeCombo_SelectedIndexChanged;
            // 
            // triSoftwareBtn
            // 
            triSoftwareBtn.Location = new Point(8, 72);
            triSoftwareBtn.Name = "triSoftwareBtn";
            triSoftwareBtn.Size = new Size(279, 23);
            triSoftwareBtn.TabIndex = 14;
            triSoftwareBtn.Text = "Trigger Software";
            triSoftwareBtn.UseVisualStyleBackColor = true;
            triSoftwareBtn.Click += triSoftwareBtn_Click;
            // 
            // label27
            // 
            label27.AutoSize = true;
            label27.Location = new Point(6, 23);
            label27.Name = "label27";
            label27.Size = new Size(77, 12);
            label27.TabIndex = 10;
            label27.Text = "Trigger Mode";
            // 
            // triSourceCombo
            // 
            triSourceCombo.FormattingEnabled = true;
            triSourceCombo.Location = new Point(142, 46);
            triSourceCombo.Name = "triSourceCombo";
            triSourceCombo.Size = new Size(146, 20);
            triSourceCombo.TabIndex = 13;
            // 
            // label28
            // 
            label28.AutoSize = true;
            label28.Location = new Point(6, 49);
            label28.Name = "label28";
            label28.Size = new Size(89, 12);
            label28.TabIndex = 12;
            label28.Text = "Trigger Source";
            // 
            // groupBox3
            // 
            groupBox3.Controls.Add(acqFrameCntText);
            groupBox3.Controls.Add(acqModeCombo);
            groupBox3.Controls.Add(multiFrameBtn);
            groupBox3.Controls.Add(label29);
            groupBox3.Controls.Add(label30);
            groupBox3.Location = new Point(8, 6);
            groupBox3.Name = "groupBox3";
            groupBox3.Size = new Size(294, 100);
            groupBox3.TabIndex = 34;
            groupBox3.TabStop = false;
            groupBox3.Text = "图像采集";
            // 
            // acqFrameCntText
            // 
            acqFrameCntText.Location = new Point(162, 41);
            acqFrameCntText.Name = "acqFrameCntText";
            acqFrameCntText.Size = new Size(126, 21);
            acqFrameCntText.TabIndex = 20;
            acqFrameCntText.Text = " ";
            // 
            // acqModeCombo
            // 
            acqModeCombo.FormattingEnabled = true;
            acqModeCombo.Location = new Point(162, 16);
            acqModeCombo.Name = "acqModeCombo";
            acqModeCombo.Size = new Size(126, 20);
            acqModeCombo.TabIndex = 16;
            // 
            // multiFrameBtn
            // 
            multiFrameBtn.Location = new Point(7, 68);
            multiFrameBtn.Name = "multiFrameBtn";
            multiFrameBtn.Size = new Size(280, 23);
            multiFrameBtn.TabIndex = 19;
            multiFrameBtn.Text = "MultiFrame Acquisition Command";
            multiFrameBtn.UseVisualStyleBackColor = true;
            multiFrameBtn.Click += multiFrameBtn_Click;
            // 
            // label29
            // 
            label29.AutoSize = true;
            label29.Location = new Point(6, 19);
            label29.Name = "label29";
            label29.Size = new Size(101, 12);
            label29.TabIndex = 15;
            label29.Text = "Acquisition Mode";
            // 
            // label30
            // 
            label30.AutoSize = true;
            label30.Location = new Point(6, 45);
            label30.Name = "label30";
            label30.Size = new Size(143, 12);
            label30.TabIndex = 17;
            label30.Text = "Acquisition Frame Count";
            // 
            // camParamConfigGrp
            // 
            camParamConfigGrp.Controls.Add(flipModeCombo);
            camParamConfigGrp.Controls.Add(lable5);
            camParamConfigGrp.Controls.Add(roiEnableCheck);
            camParamConfigGrp.Controls.Add(heightText);
            camParamConfigGrp.Controls.Add(label19);
            camParamConfigGrp.Controls.Add(widthText);
            camParamConfigGrp.Controls.Add(label20);
            camParamConfigGrp.Controls.Add(offsetYText);
            camParamConfigGrp.Controls.Add(label21);
            camParamConfigGrp.Controls.Add(offsetXText);
            camParamConfigGrp.Controls.Add(label26);
            camParamConfigGrp.Controls.Add(camConfigLoadBtn);
            camParamConfigGrp.Controls.Add(camConfigSaveBtn);
            camParamConfigGrp.Controls.Add(pixelFormatCombo);
            camParamConfigGrp.Controls.Add(label25);
            camParamConfigGrp.Controls.Add(frameRateEdit);
            camParamConfigGrp.Controls.Add(label24);
            camParamConfigGrp.Controls.Add(gainEdit);
            camParamConfigGrp.Controls.Add(label23);
            camParamConfigGrp.Controls.Add(expoEdit);
            camParamConfigGrp.Controls.Add(label22);
            camParamConfigGrp.Location = new Point(7, 220);
            camParamConfigGrp.Name = "camParamConfigGrp";
            camParamConfigGrp.Size = new Size(294, 321);
            camParamConfigGrp.TabIndex = 0;
            camParamConfigGrp.TabStop = false;
            camParamConfigGrp.Text = "参数配置";
            // 
            // flipModeCombo
            // 
            flipModeCombo.FormattingEnabled = true;
            flipModeCombo.Location = new Point(142, 259);
            flipModeCombo.Name = "flipModeCombo";
            flipModeCombo.Size = new Size(146, 20);
            flipModeCombo.TabIndex = 44;
            // 
            // lable5
            // 
            lable5.AutoSize = true;
            lable5.Location = new Point(6, 262);
            lable5.Name = "lable5";
            lable5.Size = new Size(59, 12);
            lable5.TabIndex = 43;
            lable5.Text = "Flip Mode";
            // 
            // roiEnableCheck
            // 
            roiEnableCheck.AutoSize = true;
            roiEnableCheck.Location = new Point(204, 126);
            roiEnableCheck.Name = "roiEnableCheck";
            roiEnableCheck.Size = new Size(84, 16);
            roiEnableCheck.TabIndex = 42;
            roiEnableCheck.Text = "ROI Enable";
            roiEnableCheck.UseVisualStyleBackColor = true;
            roiEnableCheck.CheckedChanged += roiEnableCheck_CheckedChanged;
            // 
            // heightText
            // 
            heightText.Location = new Point(142, 98);
            heightText.Name = "heightText";
            heightText.Size = new Size(146, 21);
            heightText.TabIndex = 41;
            // 
            // label19
            // 
            label19.AutoSize = true;
            label19.Location = new Point(5, 101);
            label19.Name = "label19";
            label19.Size = new Size(41, 12);
            label19.TabIndex = 40;
            label19.Text = "Height";
            // 
            // widthText
            // 
            widthText.Location = new Point(142, 70);
            widthText.Name = "widthText";
            widthText.Size = new Size(146, 21);
            widthText.TabIndex = 39;
            // 
            // label20
            // 
            label20.AutoSize = true;
            label20.Location = new Point(5, 73);
            label20.Name = "label20";
            label20.Size = new Size(35, 12);
            label20.TabIndex = 38;
            label20.Text = "Width";
            // 
            // offsetYText
            // 
            offsetYText.Location = new Point(142, 42);
            offsetYText.Name = "offsetYText";
            offsetYText.Size = new Size(146, 21);
            offsetYText.TabIndex = 37;
            // 
            // label21
            // 
            label21.AutoSize = true;
            label21.Location = new Point(6, 45);
            label21.Name = "label21";
            label21.Size = new Size(53, 12);
            label21.TabIndex = 36;
            label21.Text = "Offset Y";
            // 
            // offsetXText
            // 
            offsetXText.Location = new Point(142, 14);
            offsetXText.Name = "offsetXText";
            offsetXText.Size = new Size(146, 21);
            offsetXText.TabIndex = 35;
            offsetXText.Text = " ";
            // 
            // label26
            // 
            label26.AutoSize = true;
            label26.Location = new Point(6, 17);
            label26.Name = "label26";
            label26.Size = new Size(53, 12);
            label26.TabIndex = 34;
            label26.Text = "Offset X";
            // 
            // camConfigLoadBtn
            // 
            camConfigLoadBtn.Location = new Point(151, 287);
            camConfigLoadBtn.Name = "camConfigLoadBtn";
            camConfigLoadBtn.Size = new Size(137, 23);
            camConfigLoadBtn.TabIndex = 33;
            camConfigLoadBtn.Text = "配置参数加载";
            camConfigLoadBtn.UseVisualStyleBackColor = true;
            camConfigLoadBtn.Click += camConfigLoadBtn_Click;
            // 
            // camConfigSaveBtn
            // 
            camConfigSaveBtn.Location = new Point(8, 287);
            camConfigSaveBtn.Name = "camConfigSaveBtn";
            camConfigSaveBtn.Size = new Size(137, 23);
            camConfigSaveBtn.TabIndex = 32;
            camConfigSaveBtn.Text = "配置参数保存";
            camConfigSaveBtn.UseVisualStyleBackColor = true;
            camConfigSaveBtn.Click += camConfigSaveBtn_Click;
            // 
            // pixelFormatCombo
            // 
            pixelFormatCombo.FormattingEnabled = true;
            pixelFormatCombo.Location = new Point(142, 233);
            pixelFormatCombo.Name = "pixelFormatCombo";
            pixelFormatCombo.Size = new Size(146, 20);
            pixelFormatCombo.TabIndex = 27;
            // 
            // label25
            // 
            label25.AutoSize = true;
            label25.Location = new Point(6, 236);
            label25.Name = "label25";
            label25.Size = new Size(77, 12);
            label25.TabIndex = 26;
            label25.Text = "Pixel Format";
            // 
            // frameRateEdit
            // 
            frameRateEdit.Location = new Point(142, 205);
            frameRateEdit.Name = "frameRateEdit";
            frameRateEdit.Size = new Size(146, 21);
            frameRateEdit.TabIndex = 25;
            // 
            // label24
            // 
            label24.AutoSize = true;
            label24.Location = new Point(6, 208);
            label24.Name = "label24";
            label24.Size = new Size(65, 12);
            label24.TabIndex = 24;
            label24.Text = "Frame Rate";
            // 
            // gainEdit
            // 
            gainEdit.Location = new Point(142, 177);
            gainEdit.Name = "gainEdit";
            gainEdit.Size = new Size(146, 21);
            gainEdit.TabIndex = 23;
            // 
            // label23
            // 
            label23.AutoSize = true;
            label23.Location = new Point(6, 180);
            label23.Name = "label23";
            label23.Size = new Size(29, 12);
            label23.TabIndex = 22;
            label23.Text = "Gain";
            // 
            // expoEdit
            // 
            expoEdit.Location = new Point(142, 149);
            expoEdit.Name = "expoEdit";
            expoEdit.Size = new Size(146, 21);
            expoEdit.TabIndex = 21;
            // 
            // label22
            // 
            label22.AutoSize = true;
            label22.Location = new Point(6, 152);
            label22.Name = "label22";
            label22.Size = new Size(107, 12);
            label22.TabIndex = 20;
            label22.Text = "Exposure Time(us)";
            // 
            // camGetParamBtn
            // 
            camGetParamBtn.Location = new Point(16, 569);
            camGetParamBtn.Name = "camGetParamBtn";
            camGetParamBtn.Size = new Size(137, 28);
            camGetParamBtn.TabIndex = 30;
            camGetParamBtn.Text = "参数获取";
            camGetParamBtn.UseVisualStyleBackColor = true;
            camGetParamBtn.Click += camGetParamBtn_Click;
            // 
            // camSetParamBtn
            // 
            camSetParamBtn.Location = new Point(158, 569);
            camSetParamBtn.Name = "camSetParamBtn";
            camSetParamBtn.Size = new Size(137, 28);
            camSetParamBtn.TabIndex = 31;
            camSetParamBtn.Text = "参数设置";
            camSetParamBtn.UseVisualStyleBackColor = true;
            camSetParamBtn.Click += camSetParamBtn_Click;
            // 
            // devControlGrp
            // 
            devControlGrp.Controls.Add(camDisconnectBtn);
            devControlGrp.Controls.Add(camConnectBtn);
            devControlGrp.Controls.Add(enumBtn);
            devControlGrp.Controls.Add(sgDisconnectBtn);
            devControlGrp.Controls.Add(sgConnectBtn);
            devControlGrp.Controls.Add(label2);
            devControlGrp.Controls.Add(label1);
            devControlGrp.Controls.Add(camListBox);
            devControlGrp.Controls.Add(sgListBox);
            devControlGrp.Location = new Point(7, 3);
            devControlGrp.Name = "devControlGrp";
            devControlGrp.Size = new Size(640, 76);
            devControlGrp.TabIndex = 9;
            devControlGrp.TabStop = false;
            devControlGrp.Text = "设备管理";
            // 
            // camDisconnectBtn
            // 
            camDisconnectBtn.Location = new Point(427, 46);
            camDisconnectBtn.Name = "camDisconnectBtn";
            camDisconnectBtn.Size = new Size(107, 23);
            camDisconnectBtn.TabIndex = 8;
            camDisconnectBtn.Text = "断开相机";
            camDisconnectBtn.UseVisualStyleBackColor = true;
            camDisconnectBtn.Click += camDisconnectBtn_Click;
            // 
            // camConnectBtn
            // 
            camConnectBtn.Location = new Point(314, 46);
            camConnectBtn.Name = "camConnectBtn";
            camConnectBtn.Size = new Size(107, 23);
            camConnectBtn.TabIndex = 7;
            camConnectBtn.Text = "连接相机";
            camConnectBtn.UseVisualStyleBackColor = true;
            camConnectBtn.Click += camConnectBtn_Click;
            // 
            // enumBtn
            // 
            enumBtn.Location = new Point(553, 23);
            enumBtn.Name = "enumBtn";
            enumBtn.Size = new Size(81, 41);
            enumBtn.TabIndex = 6;
            enumBtn.Text = "查找设备";
            enumBtn.UseVisualStyleBackColor = true;
            enumBtn.Click += enumBtn_Click;
            // 
            // sgDisconnectBtn
            // 
            sgDisconnectBtn.Location = new Point(427, 17);
            sgDisconnectBtn.Name = "sgDisconnectBtn";
            sgDisconnectBtn.Size = new Size(107, 23);
            sgDisconnectBtn.TabIndex = 5;
            sgDisconnectBtn.Text = "断开采集卡";
            sgDisconnectBtn.UseVisualStyleBackColor = true;
            sgDisconnectBtn.Click += sgDisconnectBtn_Click;
            // 
            // sgConnectBtn
            // 
            sgConnectBtn.Location = new Point(314, 17);
            sgConnectBtn.Name = "sgConnectBtn";
            sgConnectBtn.Size = new Size(107, 23);
            sgConnectBtn.TabIndex = 4;
            sgConnectBtn.Text = "连接采集卡";
            sgConnectBtn.UseVisualStyleBackColor = true;
            sgConnectBtn.Click += sgConnectBtn_Click;
            // 
            // label2
            // 
            label2.AutoSize = true;
            label2.Location = new Point(7, 51);
            label2.Name = "label2";
            label2.Size = new Size(53, 12);
            label2.TabIndex = 3;
            label2.Text = "相机列表";
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Location = new Point(7, 22);
            label1.Name = "label1";
            label1.Size = new Size(65, 12);
            label1.TabIndex = 2;
            label1.Text = "采集卡列表";
            // 
            // camListBox
            // 
            camListBox.FormattingEnabled = true;
            camListBox.Location = new Point(88, 47);
            camListBox.Name = "camListBox";
            camListBox.Size = new Size(220, 20);
            camListBox.TabIndex = 1;
            camListBox.SelectedIndexChanged += camListBox_SelectedIndexChanged;
            // 
            // sgListBox
            // 
            sgListBox.FormattingEnabled = true;
            sgListBox.Location = new Point(88, 18);
            sgListBox.Name = "sgListBox";
            sgListBox.Size = new Size(220, 20);
            sgListBox.TabIndex = 0;
            sgListBox.SelectedIndexChanged += sgListBox_SelectedIndexChanged;
            // 
            // pictureBox
            // 
            pictureBox.BackColor = SystemColors.ControlDarkDark;
            pictureBox.Location = new Point(7, 85);
            pictureBox.Name = "pictureBox";
            pictureBox.Size = new Size(640, 512);
            pictureBox.SizeMode = PictureBoxSizeMode.Zoom;
            pictureBox.TabIndex = 8;
            pictureBox.TabStop = false;
            // 
            // Form1
            // 
            AutoScaleDimensions = new SizeF(6F, 12F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(977, 644);
            Controls.Add(imgLabelTip);
            Controls.Add(camStatusTip);
            Controls.Add(sgStatusTip);
            Controls.Add(label18);
            Controls.Add(label17);
            Controls.Add(devTabCtrl);
            Controls.Add(devControlGrp);
            Controls.Add(pictureBox);
            Name = "Form1";
            Text = "Form1";
            devTabCtrl.ResumeLayout(false);
            sgPage.ResumeLayout(false);
            sgParamConfigGrp.ResumeLayout(false);
            tabControl1.ResumeLayout(false);
            tabPage1.ResumeLayout(false);
            tabPage1.PerformLayout();
            tabPage2.ResumeLayout(false);
            tabPage2.PerformLayout();
            frameTriggerGrp.ResumeLayout(false);
            frameTriggerGrp.PerformLayout();
            lineTriggerGrp.ResumeLayout(false);
            lineTriggerGrp.PerformLayout();
            imgSaveGrp.ResumeLayout(false);
            imgCaptureGrp.ResumeLayout(false);
            camPage.ResumeLayout(false);
            triggerCtrlGrp.ResumeLayout(false);
            triggerCtrlGrp.PerformLayout();
            groupBox3.ResumeLayout(false);
            groupBox3.PerformLayout();
            camParamConfigGrp.ResumeLayout(false);
            camParamConfigGrp.PerformLayout();
            devControlGrp.ResumeLayout(false);
            devControlGrp.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)pictureBox).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion

        private Label imgLabelTip;
        private Label camStatusTip;
        private Label sgStatusTip;
        private Label label18;
        private Label label17;
        private TabControl devTabCtrl;
        private TabPage sgPage;
        private GroupBox sgParamConfigGrp;
        private Button sgConfigLoadBtn;
        private Button sgConfigSaveBtn;
        private Button sgSetParamBtn;
        private Button sgGetParamBtn;
        private TabControl tabControl1;
        private TabPage tabPage1;
        private TextBox verticalEdit;
        private Label label9;
        private TextBox horizontalEdit;
        private Label label8;
        private ComboBox tapGeometryBox;
        private Label label7;
        private ComboBox camScanTypeBox;
        private Label label6;
        private ComboBox camPixelDepthBox;
        private Label label5;
        private ComboBox camColorTypeBox;
        private Label label4;
        private ComboBox camLinkConfigBox;
        private Label label3;
        private TabPage tabPage2;
        private GroupBox frameTriggerGrp;
        private Button frameTriggerSoftwareBtn;
        private ComboBox frameTriggerSourceBox;
        private Label label14;
        private ComboBox frameTriggerEnableBox;
        private Label label15;
        private TextBox frameTriggerRateEdit;
        private Label label16;
        private GroupBox lineTriggerGrp;
        private Button lineTriggerSoftwareBtn;
        private ComboBox lineTriggerSourceBox;
        private Label label13;
        private ComboBox lineTriggerEnableBox;
        private Label label12;
        private TextBox lineTriggerRateEdit;
        private Label label11;
        private ComboBox CC1Box;
        private Label label10;
        private GroupBox imgSaveGrp;
        private Button savePngBtn;
        private Button saveTifBtn;
        private Button saveJpegBtn;
        private Button saveBmpBtn;
        private Button saveRawBtn;
        private GroupBox imgCaptureGrp;
        private Button stopGrabBtn;
        private Button startGrabBtn;
        private TabPage camPage;
        private GroupBox camParamConfigGrp;
        private Button camConfigLoadBtn;
        private Button camConfigSaveBtn;
        private Button camSetParamBtn;
        private Button camGetParamBtn;
        private ComboBox pixelFormatCombo;
        private Label label25;
        private TextBox frameRateEdit;
        private Label label24;
        private TextBox gainEdit;
        private Label label23;
        private TextBox expoEdit;
        private Label label22;
        private GroupBox devControlGrp;
        private Button camDisconnectBtn;
        private Button camConnectBtn;
        private Button enumBtn;
        private Button sgDisconnectBtn;
        private Button sgConnectBtn;
        private Label label2;
        private Label label1;
        private ComboBox camListBox;
        private ComboBox sgListBox;
        private PictureBox pictureBox;
        private GroupBox triggerCtrlGrp;
        private ComboBox triModeCombo;
        private Button triSoftwareBtn;
        private Label label27;
        private ComboBox triSourceCombo;
        private Label label28;
        private GroupBox groupBox3;
        private TextBox acqFrameCntText;
        private ComboBox acqModeCombo;
        private Button multiFrameBtn;
        private Label label29;
        private Label label30;
        private CheckBox roiEnableCheck;
        private TextBox heightText;
        private Label label19;
        private TextBox widthText;
        private Label label20;
        private TextBox offsetYText;
        private Label label21;
        private TextBox offsetXText;
        private Label label26;
        private ComboBox flipModeCombo;
        private Label lable5;
    }
}
