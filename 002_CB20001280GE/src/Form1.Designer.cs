namespace CB2000_1280GE
{
    partial class Form1
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.paramConfigGrp = new System.Windows.Forms.GroupBox();
            this.roiEnableCheck = new System.Windows.Forms.CheckBox();
            this.pixelFormatCombo = new System.Windows.Forms.ComboBox();
            this.label10 = new System.Windows.Forms.Label();
            this.heightText = new System.Windows.Forms.TextBox();
            this.label9 = new System.Windows.Forms.Label();
            this.widthText = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.loadConfigFileBtn = new System.Windows.Forms.Button();
            this.saveConfigFileBtn = new System.Windows.Forms.Button();
            this.offsetYText = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.flipModeCombo = new System.Windows.Forms.ComboBox();
            this.lable5 = new System.Windows.Forms.Label();
            this.offsetXText = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.setParamBtn = new System.Windows.Forms.Button();
            this.getParamBtn = new System.Windows.Forms.Button();
            this.imgCaptureGrp = new System.Windows.Forms.GroupBox();
            this.acqFrameCntText = new System.Windows.Forms.TextBox();
            this.acqModeCombo = new System.Windows.Forms.ComboBox();
            this.multiFrameBtn = new System.Windows.Forms.Button();
            this.label7 = new System.Windows.Forms.Label();
            this.label8 = new System.Windows.Forms.Label();
            this.stopGrabBtn = new System.Windows.Forms.Button();
            this.startGrabBtn = new System.Windows.Forms.Button();
            this.devControlGrp = new System.Windows.Forms.GroupBox();
            this.enumBtn = new System.Windows.Forms.Button();
            this.disconnectBtn = new System.Windows.Forms.Button();
            this.connectBtn = new System.Windows.Forms.Button();
            this.imgLabelTip = new System.Windows.Forms.Label();
            this.devStatusTip = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.devListBox = new System.Windows.Forms.ComboBox();
            this.pictureBox = new System.Windows.Forms.PictureBox();
            this.triModeCombo = new System.Windows.Forms.ComboBox();
            this.label5 = new System.Windows.Forms.Label();
            this.triSourceCombo = new System.Windows.Forms.ComboBox();
            this.label6 = new System.Windows.Forms.Label();
            this.triSoftwareBtn = new System.Windows.Forms.Button();
            this.triggerCtrlGrp = new System.Windows.Forms.GroupBox();
            this.paramConfigGrp.SuspendLayout();
            this.imgCaptureGrp.SuspendLayout();
            this.devControlGrp.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).BeginInit();
            this.triggerCtrlGrp.SuspendLayout();
            this.SuspendLayout();
            // 
            // paramConfigGrp
            // 
            this.paramConfigGrp.Controls.Add(this.roiEnableCheck);
            this.paramConfigGrp.Controls.Add(this.pixelFormatCombo);
            this.paramConfigGrp.Controls.Add(this.label10);
            this.paramConfigGrp.Controls.Add(this.heightText);
            this.paramConfigGrp.Controls.Add(this.label9);
            this.paramConfigGrp.Controls.Add(this.widthText);
            this.paramConfigGrp.Controls.Add(this.label4);
            this.paramConfigGrp.Controls.Add(this.loadConfigFileBtn);
            this.paramConfigGrp.Controls.Add(this.saveConfigFileBtn);
            this.paramConfigGrp.Controls.Add(this.offsetYText);
            this.paramConfigGrp.Controls.Add(this.label2);
            this.paramConfigGrp.Controls.Add(this.flipModeCombo);
            this.paramConfigGrp.Controls.Add(this.lable5);
            this.paramConfigGrp.Controls.Add(this.offsetXText);
            this.paramConfigGrp.Controls.Add(this.label1);
            this.paramConfigGrp.Location = new System.Drawing.Point(670, 349);
            this.paramConfigGrp.Name = "paramConfigGrp";
            this.paramConfigGrp.Size = new System.Drawing.Size(258, 231);
            this.paramConfigGrp.TabIndex = 26;
            this.paramConfigGrp.TabStop = false;
            this.paramConfigGrp.Text = "参数配置";
            // 
            // roiEnableCheck
            // 
            this.roiEnableCheck.AutoSize = true;
            this.roiEnableCheck.Location = new System.Drawing.Point(165, 124);
            this.roiEnableCheck.Name = "roiEnableCheck";
            this.roiEnableCheck.Size = new System.Drawing.Size(84, 16);
            this.roiEnableCheck.TabIndex = 28;
            this.roiEnableCheck.Text = "ROI Enable";
            this.roiEnableCheck.UseVisualStyleBackColor = true;
            this.roiEnableCheck.CheckedChanged += new System.EventHandler(this.roiEnableCheck_CheckedChanged);
            // 
            // pixelFormatCombo
            // 
            this.pixelFormatCombo.FormattingEnabled = true;
            this.pixelFormatCombo.Location = new System.Drawing.Point(115, 172);
            this.pixelFormatCombo.Name = "pixelFormatCombo";
            this.pixelFormatCombo.Size = new System.Drawing.Size(134, 20);
            this.pixelFormatCombo.TabIndex = 26;
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(13, 175);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(77, 12);
            this.label10.TabIndex = 25;
            this.label10.Text = "Pixel Format";
            // 
            // heightText
            // 
            this.heightText.Location = new System.Drawing.Point(115, 97);
            this.heightText.Name = "heightText";
            this.heightText.Size = new System.Drawing.Size(134, 21);
            this.heightText.TabIndex = 24;
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(13, 100);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(41, 12);
            this.label9.TabIndex = 23;
            this.label9.Text = "Height";
            // 
            // widthText
            // 
            this.widthText.Location = new System.Drawing.Point(115, 70);
            this.widthText.Name = "widthText";
            this.widthText.Size = new System.Drawing.Size(134, 21);
            this.widthText.TabIndex = 22;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(13, 73);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(35, 12);
            this.label4.TabIndex = 21;
            this.label4.Text = "Width";
            // 
            // loadConfigFileBtn
            // 
            this.loadConfigFileBtn.Location = new System.Drawing.Point(138, 199);
            this.loadConfigFileBtn.Name = "loadConfigFileBtn";
            this.loadConfigFileBtn.Size = new System.Drawing.Size(111, 25);
            this.loadConfigFileBtn.TabIndex = 20;
            this.loadConfigFileBtn.Text = "配置参数加载";
            this.loadConfigFileBtn.UseVisualStyleBackColor = true;
            this.loadConfigFileBtn.Click += new System.EventHandler(this.loadConfigFileBtn_Click);
            // 
            // saveConfigFileBtn
            // 
            this.saveConfigFileBtn.Location = new System.Drawing.Point(10, 199);
            this.saveConfigFileBtn.Name = "saveConfigFileBtn";
            this.saveConfigFileBtn.Size = new System.Drawing.Size(111, 25);
            this.saveConfigFileBtn.TabIndex = 5;
            this.saveConfigFileBtn.Text = "配置参数保存";
            this.saveConfigFileBtn.UseVisualStyleBackColor = true;
            this.saveConfigFileBtn.Click += new System.EventHandler(this.saveConfigFileBtn_Click);
            // 
            // offsetYText
            // 
            this.offsetYText.Location = new System.Drawing.Point(115, 43);
            this.offsetYText.Name = "offsetYText";
            this.offsetYText.Size = new System.Drawing.Size(134, 21);
            this.offsetYText.TabIndex = 13;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(13, 46);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(53, 12);
            this.label2.TabIndex = 12;
            this.label2.Text = "Offset Y";
            // 
            // flipModeCombo
            // 
            this.flipModeCombo.FormattingEnabled = true;
            this.flipModeCombo.Location = new System.Drawing.Point(115, 146);
            this.flipModeCombo.Name = "flipModeCombo";
            this.flipModeCombo.Size = new System.Drawing.Size(134, 20);
            this.flipModeCombo.TabIndex = 9;
            // 
            // lable5
            // 
            this.lable5.AutoSize = true;
            this.lable5.Location = new System.Drawing.Point(13, 149);
            this.lable5.Name = "lable5";
            this.lable5.Size = new System.Drawing.Size(59, 12);
            this.lable5.TabIndex = 8;
            this.lable5.Text = "Flip Mode";
            // 
            // offsetXText
            // 
            this.offsetXText.Location = new System.Drawing.Point(115, 16);
            this.offsetXText.Name = "offsetXText";
            this.offsetXText.Size = new System.Drawing.Size(134, 21);
            this.offsetXText.TabIndex = 1;
            this.offsetXText.Text = " ";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(13, 19);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(53, 12);
            this.label1.TabIndex = 0;
            this.label1.Text = "Offset X";
            // 
            // setParamBtn
            // 
            this.setParamBtn.Location = new System.Drawing.Point(808, 586);
            this.setParamBtn.Name = "setParamBtn";
            this.setParamBtn.Size = new System.Drawing.Size(111, 30);
            this.setParamBtn.TabIndex = 23;
            this.setParamBtn.Text = "参数设置";
            this.setParamBtn.UseVisualStyleBackColor = true;
            this.setParamBtn.Click += new System.EventHandler(this.setParamBtn_Click);
            // 
            // getParamBtn
            // 
            this.getParamBtn.Location = new System.Drawing.Point(680, 586);
            this.getParamBtn.Name = "getParamBtn";
            this.getParamBtn.Size = new System.Drawing.Size(111, 30);
            this.getParamBtn.TabIndex = 10;
            this.getParamBtn.Text = "参数获取";
            this.getParamBtn.UseVisualStyleBackColor = true;
            this.getParamBtn.Click += new System.EventHandler(this.getParamBtn_Click);
            // 
            // imgCaptureGrp
            // 
            this.imgCaptureGrp.Controls.Add(this.acqFrameCntText);
            this.imgCaptureGrp.Controls.Add(this.acqModeCombo);
            this.imgCaptureGrp.Controls.Add(this.multiFrameBtn);
            this.imgCaptureGrp.Controls.Add(this.label7);
            this.imgCaptureGrp.Controls.Add(this.label8);
            this.imgCaptureGrp.Controls.Add(this.stopGrabBtn);
            this.imgCaptureGrp.Controls.Add(this.startGrabBtn);
            this.imgCaptureGrp.Location = new System.Drawing.Point(670, 99);
            this.imgCaptureGrp.Name = "imgCaptureGrp";
            this.imgCaptureGrp.Size = new System.Drawing.Size(258, 136);
            this.imgCaptureGrp.TabIndex = 25;
            this.imgCaptureGrp.TabStop = false;
            this.imgCaptureGrp.Text = "图像采集";
            // 
            // acqFrameCntText
            // 
            this.acqFrameCntText.Location = new System.Drawing.Point(162, 78);
            this.acqFrameCntText.Name = "acqFrameCntText";
            this.acqFrameCntText.Size = new System.Drawing.Size(87, 21);
            this.acqFrameCntText.TabIndex = 20;
            this.acqFrameCntText.Text = " ";
            // 
            // acqModeCombo
            // 
            this.acqModeCombo.FormattingEnabled = true;
            this.acqModeCombo.Location = new System.Drawing.Point(162, 53);
            this.acqModeCombo.Name = "acqModeCombo";
            this.acqModeCombo.Size = new System.Drawing.Size(87, 20);
            this.acqModeCombo.TabIndex = 16;
            // 
            // multiFrameBtn
            // 
            this.multiFrameBtn.Location = new System.Drawing.Point(10, 105);
            this.multiFrameBtn.Name = "multiFrameBtn";
            this.multiFrameBtn.Size = new System.Drawing.Size(239, 25);
            this.multiFrameBtn.TabIndex = 19;
            this.multiFrameBtn.Text = "MultiFrame Acquisition Command";
            this.multiFrameBtn.UseVisualStyleBackColor = true;
            this.multiFrameBtn.Click += new System.EventHandler(this.multiFrameBtn_Click);
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(13, 56);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(101, 12);
            this.label7.TabIndex = 15;
            this.label7.Text = "Acquisition Mode";
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(13, 82);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(143, 12);
            this.label8.TabIndex = 17;
            this.label8.Text = "Acquisition Frame Count";
            // 
            // stopGrabBtn
            // 
            this.stopGrabBtn.Location = new System.Drawing.Point(138, 19);
            this.stopGrabBtn.Name = "stopGrabBtn";
            this.stopGrabBtn.Size = new System.Drawing.Size(111, 25);
            this.stopGrabBtn.TabIndex = 4;
            this.stopGrabBtn.Text = "停止采集";
            this.stopGrabBtn.UseVisualStyleBackColor = true;
            this.stopGrabBtn.Click += new System.EventHandler(this.stopGrabBtn_Click);
            // 
            // startGrabBtn
            // 
            this.startGrabBtn.Location = new System.Drawing.Point(10, 19);
            this.startGrabBtn.Name = "startGrabBtn";
            this.startGrabBtn.Size = new System.Drawing.Size(111, 25);
            this.startGrabBtn.TabIndex = 2;
            this.startGrabBtn.Text = "开始采集";
            this.startGrabBtn.UseVisualStyleBackColor = true;
            this.startGrabBtn.Click += new System.EventHandler(this.startGrabBtn_Click);
            // 
            // devControlGrp
            // 
            this.devControlGrp.Controls.Add(this.enumBtn);
            this.devControlGrp.Controls.Add(this.disconnectBtn);
            this.devControlGrp.Controls.Add(this.connectBtn);
            this.devControlGrp.Location = new System.Drawing.Point(670, 9);
            this.devControlGrp.Name = "devControlGrp";
            this.devControlGrp.Size = new System.Drawing.Size(258, 84);
            this.devControlGrp.TabIndex = 24;
            this.devControlGrp.TabStop = false;
            this.devControlGrp.Text = "设备管理";
            // 
            // enumBtn
            // 
            this.enumBtn.Location = new System.Drawing.Point(10, 19);
            this.enumBtn.Name = "enumBtn";
            this.enumBtn.Size = new System.Drawing.Size(239, 25);
            this.enumBtn.TabIndex = 4;
            this.enumBtn.Text = "查找设备";
            this.enumBtn.UseVisualStyleBackColor = true;
            this.enumBtn.Click += new System.EventHandler(this.enumBtn_Click);
            // 
            // disconnectBtn
            // 
            this.disconnectBtn.Location = new System.Drawing.Point(138, 50);
            this.disconnectBtn.Name = "disconnectBtn";
            this.disconnectBtn.Size = new System.Drawing.Size(111, 25);
            this.disconnectBtn.TabIndex = 2;
            this.disconnectBtn.Text = "断开相机";
            this.disconnectBtn.UseVisualStyleBackColor = true;
            this.disconnectBtn.Click += new System.EventHandler(this.disconnectBtn_Click);
            // 
            // connectBtn
            // 
            this.connectBtn.Location = new System.Drawing.Point(10, 50);
            this.connectBtn.Name = "connectBtn";
            this.connectBtn.Size = new System.Drawing.Size(111, 25);
            this.connectBtn.TabIndex = 1;
            this.connectBtn.Text = "连接相机";
            this.connectBtn.UseVisualStyleBackColor = true;
            this.connectBtn.Click += new System.EventHandler(this.connectBtn_Click);
            // 
            // imgLabelTip
            // 
            this.imgLabelTip.AutoSize = true;
            this.imgLabelTip.Location = new System.Drawing.Point(12, 595);
            this.imgLabelTip.Name = "imgLabelTip";
            this.imgLabelTip.Size = new System.Drawing.Size(0, 12);
            this.imgLabelTip.TabIndex = 32;
            // 
            // devStatusTip
            // 
            this.devStatusTip.AutoSize = true;
            this.devStatusTip.Location = new System.Drawing.Point(12, 568);
            this.devStatusTip.Name = "devStatusTip";
            this.devStatusTip.Size = new System.Drawing.Size(0, 12);
            this.devStatusTip.TabIndex = 31;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(8, 20);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(53, 12);
            this.label3.TabIndex = 30;
            this.label3.Text = "相机列表";
            // 
            // devListBox
            // 
            this.devListBox.FormattingEnabled = true;
            this.devListBox.Location = new System.Drawing.Point(69, 17);
            this.devListBox.Name = "devListBox";
            this.devListBox.Size = new System.Drawing.Size(581, 20);
            this.devListBox.TabIndex = 29;
            this.devListBox.SelectedIndexChanged += new System.EventHandler(this.devListBox_SelectedIndexChanged);
            // 
            // pictureBox
            // 
            this.pictureBox.BackColor = System.Drawing.SystemColors.ControlDarkDark;
            this.pictureBox.Location = new System.Drawing.Point(10, 43);
            this.pictureBox.Name = "pictureBox";
            this.pictureBox.Size = new System.Drawing.Size(640, 512);
            this.pictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox.TabIndex = 28;
            this.pictureBox.TabStop = false;
            // 
            // triModeCombo
            // 
            this.triModeCombo.FormattingEnabled = true;
            this.triModeCombo.Location = new System.Drawing.Point(115, 20);
            this.triModeCombo.Name = "triModeCombo";
            this.triModeCombo.Size = new System.Drawing.Size(134, 20);
            this.triModeCombo.TabIndex = 11;
            this.triModeCombo.SelectedIndexChanged += new System.EventHandler(this.triModeCombo_SelectedIndexChanged);
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(13, 23);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(77, 12);
            this.label5.TabIndex = 10;
            this.label5.Text = "Trigger Mode";
            // 
            // triSourceCombo
            // 
            this.triSourceCombo.FormattingEnabled = true;
            this.triSourceCombo.Location = new System.Drawing.Point(115, 46);
            this.triSourceCombo.Name = "triSourceCombo";
            this.triSourceCombo.Size = new System.Drawing.Size(134, 20);
            this.triSourceCombo.TabIndex = 13;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(13, 49);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(89, 12);
            this.label6.TabIndex = 12;
            this.label6.Text = "Trigger Source";
            // 
            // triSoftwareBtn
            // 
            this.triSoftwareBtn.Location = new System.Drawing.Point(10, 72);
            this.triSoftwareBtn.Name = "triSoftwareBtn";
            this.triSoftwareBtn.Size = new System.Drawing.Size(239, 25);
            this.triSoftwareBtn.TabIndex = 14;
            this.triSoftwareBtn.Text = "Trigger Software";
            this.triSoftwareBtn.UseVisualStyleBackColor = true;
            this.triSoftwareBtn.Click += new System.EventHandler(this.triSoftwareBtn_Click);
            // 
            // triggerCtrlGrp
            // 
            this.triggerCtrlGrp.Controls.Add(this.triModeCombo);
            this.triggerCtrlGrp.Controls.Add(this.triSoftwareBtn);
            this.triggerCtrlGrp.Controls.Add(this.label5);
            this.triggerCtrlGrp.Controls.Add(this.triSourceCombo);
            this.triggerCtrlGrp.Controls.Add(this.label6);
            this.triggerCtrlGrp.Location = new System.Drawing.Point(670, 241);
            this.triggerCtrlGrp.Name = "triggerCtrlGrp";
            this.triggerCtrlGrp.Size = new System.Drawing.Size(257, 102);
            this.triggerCtrlGrp.TabIndex = 33;
            this.triggerCtrlGrp.TabStop = false;
            this.triggerCtrlGrp.Text = "触发控制";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(943, 624);
            this.Controls.Add(this.setParamBtn);
            this.Controls.Add(this.triggerCtrlGrp);
            this.Controls.Add(this.imgLabelTip);
            this.Controls.Add(this.devStatusTip);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.devListBox);
            this.Controls.Add(this.pictureBox);
            this.Controls.Add(this.getParamBtn);
            this.Controls.Add(this.paramConfigGrp);
            this.Controls.Add(this.imgCaptureGrp);
            this.Controls.Add(this.devControlGrp);
            this.Name = "Form1";
            this.Text = "Form1";
            this.paramConfigGrp.ResumeLayout(false);
            this.paramConfigGrp.PerformLayout();
            this.imgCaptureGrp.ResumeLayout(false);
            this.imgCaptureGrp.PerformLayout();
            this.devControlGrp.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).EndInit();
            this.triggerCtrlGrp.ResumeLayout(false);
            this.triggerCtrlGrp.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.GroupBox paramConfigGrp;
        private System.Windows.Forms.Button setParamBtn;
        private System.Windows.Forms.TextBox widthText;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Button loadConfigFileBtn;
        private System.Windows.Forms.Button saveConfigFileBtn;
        private System.Windows.Forms.TextBox offsetYText;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button getParamBtn;
        private System.Windows.Forms.ComboBox flipModeCombo;
        private System.Windows.Forms.Label lable5;
        private System.Windows.Forms.TextBox offsetXText;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.GroupBox imgCaptureGrp;
        private System.Windows.Forms.Button triSoftwareBtn;
        private System.Windows.Forms.ComboBox triSourceCombo;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.ComboBox triModeCombo;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Button stopGrabBtn;
        private System.Windows.Forms.Button startGrabBtn;
        private System.Windows.Forms.GroupBox devControlGrp;
        private System.Windows.Forms.Button enumBtn;
        private System.Windows.Forms.Button disconnectBtn;
        private System.Windows.Forms.Button connectBtn;
        private System.Windows.Forms.Label imgLabelTip;
        private System.Windows.Forms.Label devStatusTip;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.ComboBox devListBox;
        private System.Windows.Forms.PictureBox pictureBox;
        private System.Windows.Forms.ComboBox pixelFormatCombo;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.TextBox heightText;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.ComboBox acqModeCombo;
        private System.Windows.Forms.Button multiFrameBtn;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.GroupBox triggerCtrlGrp;
        private System.Windows.Forms.CheckBox roiEnableCheck;
        private System.Windows.Forms.TextBox acqFrameCntText;
    }
}
