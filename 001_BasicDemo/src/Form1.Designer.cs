namespace BasicDemo
{
    partial class Form1
    {
        private System.ComponentModel.IContainer components = null;

        private void InitializeComponent()
        {
            this.imgLabelTip = new System.Windows.Forms.Label();
            this.devStatusTip = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.imgSaveGrp = new System.Windows.Forms.GroupBox();
            this.saveTifBtn = new System.Windows.Forms.Button();
            this.savePngBtn = new System.Windows.Forms.Button();
            this.saveJpegBtn = new System.Windows.Forms.Button();
            this.saveBmpBtn = new System.Windows.Forms.Button();
            this.saveRawBtn = new System.Windows.Forms.Button();
            this.devListBox = new System.Windows.Forms.ComboBox();
            this.paramConfigGrp = new System.Windows.Forms.GroupBox();
            this.setParamBtn = new System.Windows.Forms.Button();
            this.frameRateText = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.loadConfigFileBtn = new System.Windows.Forms.Button();
            this.saveConfigFileBtn = new System.Windows.Forms.Button();
            this.gainText = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.getParamBtn = new System.Windows.Forms.Button();
            this.pixelFormatCombo = new System.Windows.Forms.ComboBox();
            this.lable5 = new System.Windows.Forms.Label();
            this.exposureText = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.imgCaptureGrp = new System.Windows.Forms.GroupBox();
            this.stopGrabBtn = new System.Windows.Forms.Button();
            this.startGrabBtn = new System.Windows.Forms.Button();
            this.pictureBox = new System.Windows.Forms.PictureBox();
            this.devControlGrp = new System.Windows.Forms.GroupBox();
            this.enumBtn = new System.Windows.Forms.Button();
            this.disconnectBtn = new System.Windows.Forms.Button();
            this.connectBtn = new System.Windows.Forms.Button();
            this.imgSaveGrp.SuspendLayout();
            this.paramConfigGrp.SuspendLayout();
            this.imgCaptureGrp.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).BeginInit();
            this.devControlGrp.SuspendLayout();
            this.SuspendLayout();
            // 
            // imgLabelTip
            // 
            this.imgLabelTip.AutoSize = true;
            this.imgLabelTip.Location = new System.Drawing.Point(351, 551);
            this.imgLabelTip.Name = "imgLabelTip";
            this.imgLabelTip.Size = new System.Drawing.Size(0, 12);
            this.imgLabelTip.TabIndex = 26;
            // 
            // devStatusTip
            // 
            this.devStatusTip.AutoSize = true;
            this.devStatusTip.Location = new System.Drawing.Point(8, 551);
            this.devStatusTip.Name = "devStatusTip";
            this.devStatusTip.Size = new System.Drawing.Size(0, 12);
            this.devStatusTip.TabIndex = 25;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(8, 9);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(53, 12);
            this.label3.TabIndex = 24;
            this.label3.Text = "相机列表";
            // 
            // imgSaveGrp
            // 
            this.imgSaveGrp.Controls.Add(this.saveTifBtn);
            this.imgSaveGrp.Controls.Add(this.savePngBtn);
            this.imgSaveGrp.Controls.Add(this.saveJpegBtn);
            this.imgSaveGrp.Controls.Add(this.saveBmpBtn);
            this.imgSaveGrp.Controls.Add(this.saveRawBtn);
            this.imgSaveGrp.Location = new System.Drawing.Point(666, 177);
            this.imgSaveGrp.Name = "imgSaveGrp";
            this.imgSaveGrp.Size = new System.Drawing.Size(258, 133);
            this.imgSaveGrp.TabIndex = 23;
            this.imgSaveGrp.TabStop = false;
            this.imgSaveGrp.Text = "图像保存";
            // 
            // saveTifBtn
            // 
            this.saveTifBtn.Location = new System.Drawing.Point(10, 90);
            this.saveTifBtn.Name = "saveTifBtn";
            this.saveTifBtn.Size = new System.Drawing.Size(111, 30);
            this.saveTifBtn.TabIndex = 4;
            this.saveTifBtn.Text = "保存tif";
            this.saveTifBtn.UseVisualStyleBackColor = true;
            this.saveTifBtn.Click += new System.EventHandler(this.saveTifBtn_Click);
            // 
            // savePngBtn
            // 
            this.savePngBtn.Location = new System.Drawing.Point(138, 90);
            this.savePngBtn.Name = "savePngBtn";
            this.savePngBtn.Size = new System.Drawing.Size(111, 30);
            this.savePngBtn.TabIndex = 3;
            this.savePngBtn.Text = "保存png";
            this.savePngBtn.UseVisualStyleBackColor = true;
            this.savePngBtn.Click += new System.EventHandler(this.savePngBtn_Click);
            // 
            // saveJpegBtn
            // 
            this.saveJpegBtn.Location = new System.Drawing.Point(138, 54);
            this.saveJpegBtn.Name = "saveJpegBtn";
            this.saveJpegBtn.Size = new System.Drawing.Size(111, 30);
            this.saveJpegBtn.TabIndex = 2;
            this.saveJpegBtn.Text = "保存jpeg";
            this.saveJpegBtn.UseVisualStyleBackColor = true;
            this.saveJpegBtn.Click += new System.EventHandler(this.saveJpegBtn_Click);
            // 
            // saveBmpBtn
            // 
            this.saveBmpBtn.Location = new System.Drawing.Point(10, 54);
            this.saveBmpBtn.Name = "saveBmpBtn";
            this.saveBmpBtn.Size = new System.Drawing.Size(111, 30);
            this.saveBmpBtn.TabIndex = 1;
            this.saveBmpBtn.Text = "保存bmp";
            this.saveBmpBtn.UseVisualStyleBackColor = true;
            this.saveBmpBtn.Click += new System.EventHandler(this.saveBmpBtn_Click);
            // 
            // saveRawBtn
            // 
            this.saveRawBtn.Location = new System.Drawing.Point(10, 18);
            this.saveRawBtn.Name = "saveRawBtn";
            this.saveRawBtn.Size = new System.Drawing.Size(239, 30);
            this.saveRawBtn.TabIndex = 0;
            this.saveRawBtn.Text = "保存raw";
            this.saveRawBtn.UseVisualStyleBackColor = true;
            this.saveRawBtn.Click += new System.EventHandler(this.saveRawBtn_Click);
            // 
            // devListBox
            // 
            this.devListBox.FormattingEnabled = true;
            this.devListBox.Location = new System.Drawing.Point(69, 6);
            this.devListBox.Name = "devListBox";
            this.devListBox.Size = new System.Drawing.Size(581, 20);
            this.devListBox.TabIndex = 22;
            this.devListBox.SelectedIndexChanged += new System.EventHandler(this.devListBox_SelectedIndexChanged);
            // 
            // paramConfigGrp
            // 
            this.paramConfigGrp.Controls.Add(this.setParamBtn);
            this.paramConfigGrp.Controls.Add(this.frameRateText);
            this.paramConfigGrp.Controls.Add(this.label4);
            this.paramConfigGrp.Controls.Add(this.loadConfigFileBtn);
            this.paramConfigGrp.Controls.Add(this.saveConfigFileBtn);
            this.paramConfigGrp.Controls.Add(this.gainText);
            this.paramConfigGrp.Controls.Add(this.label2);
            this.paramConfigGrp.Controls.Add(this.getParamBtn);
            this.paramConfigGrp.Controls.Add(this.pixelFormatCombo);
            this.paramConfigGrp.Controls.Add(this.lable5);
            this.paramConfigGrp.Controls.Add(this.exposureText);
            this.paramConfigGrp.Controls.Add(this.label1);
            this.paramConfigGrp.Location = new System.Drawing.Point(666, 316);
            this.paramConfigGrp.Name = "paramConfigGrp";
            this.paramConfigGrp.Size = new System.Drawing.Size(258, 241);
            this.paramConfigGrp.TabIndex = 21;
            this.paramConfigGrp.TabStop = false;
            this.paramConfigGrp.Text = "参数配置";
            // 
            // setParamBtn
            // 
            this.setParamBtn.Location = new System.Drawing.Point(138, 131);
            this.setParamBtn.Name = "setParamBtn";
            this.setParamBtn.Size = new System.Drawing.Size(111, 30);
            this.setParamBtn.TabIndex = 23;
            this.setParamBtn.Text = "参数设置";
            this.setParamBtn.UseVisualStyleBackColor = true;
            this.setParamBtn.Click += new System.EventHandler(this.setParamBtn_Click);
            // 
            // frameRateText
            // 
            this.frameRateText.Location = new System.Drawing.Point(115, 71);
            this.frameRateText.Name = "frameRateText";
            this.frameRateText.Size = new System.Drawing.Size(134, 21);
            this.frameRateText.TabIndex = 22;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(10, 74);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(29, 12);
            this.label4.TabIndex = 21;
            this.label4.Text = "帧率";
            // 
            // loadConfigFileBtn
            // 
            this.loadConfigFileBtn.Location = new System.Drawing.Point(138, 198);
            this.loadConfigFileBtn.Name = "loadConfigFileBtn";
            this.loadConfigFileBtn.Size = new System.Drawing.Size(111, 30);
            this.loadConfigFileBtn.TabIndex = 20;
            this.loadConfigFileBtn.Text = "配置参数加载";
            this.loadConfigFileBtn.UseVisualStyleBackColor = true;
            this.loadConfigFileBtn.Click += new System.EventHandler(this.loadConfigFileBtn_Click);
            // 
            // saveConfigFileBtn
            // 
            this.saveConfigFileBtn.Location = new System.Drawing.Point(10, 198);
            this.saveConfigFileBtn.Name = "saveConfigFileBtn";
            this.saveConfigFileBtn.Size = new System.Drawing.Size(111, 30);
            this.saveConfigFileBtn.TabIndex = 5;
            this.saveConfigFileBtn.Text = "配置参数保存";
            this.saveConfigFileBtn.UseVisualStyleBackColor = true;
            this.saveConfigFileBtn.Click += new System.EventHandler(this.saveConfigFileBtn_Click);
            // 
            // gainText
            // 
            this.gainText.Location = new System.Drawing.Point(115, 44);
            this.gainText.Name = "gainText";
            this.gainText.Size = new System.Drawing.Size(134, 21);
            this.gainText.TabIndex = 13;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(10, 47);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(29, 12);
            this.label2.TabIndex = 12;
            this.label2.Text = "增益";
            // 
            // getParamBtn
            // 
            this.getParamBtn.Location = new System.Drawing.Point(10, 131);
            this.getParamBtn.Name = "getParamBtn";
            this.getParamBtn.Size = new System.Drawing.Size(111, 30);
            this.getParamBtn.TabIndex = 10;
            this.getParamBtn.Text = "参数获取";
            this.getParamBtn.UseVisualStyleBackColor = true;
            this.getParamBtn.Click += new System.EventHandler(this.getParamBtn_Click);
            // 
            // pixelFormatCombo
            // 
            this.pixelFormatCombo.FormattingEnabled = true;
            this.pixelFormatCombo.Location = new System.Drawing.Point(115, 98);
            this.pixelFormatCombo.Name = "pixelFormatCombo";
            this.pixelFormatCombo.Size = new System.Drawing.Size(134, 20);
            this.pixelFormatCombo.TabIndex = 9;
            // 
            // lable5
            // 
            this.lable5.AutoSize = true;
            this.lable5.Location = new System.Drawing.Point(10, 101);
            this.lable5.Name = "lable5";
            this.lable5.Size = new System.Drawing.Size(53, 12);
            this.lable5.TabIndex = 8;
            this.lable5.Text = "像素格式";
            // 
            // exposureText
            // 
            this.exposureText.Location = new System.Drawing.Point(115, 17);
            this.exposureText.Name = "exposureText";
            this.exposureText.Size = new System.Drawing.Size(134, 21);
            this.exposureText.TabIndex = 1;
            this.exposureText.Text = " ";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(10, 20);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(53, 12);
            this.label1.TabIndex = 0;
            this.label1.Text = "曝光时间";
            // 
            // imgCaptureGrp
            // 
            this.imgCaptureGrp.Controls.Add(this.stopGrabBtn);
            this.imgCaptureGrp.Controls.Add(this.startGrabBtn);
            this.imgCaptureGrp.Location = new System.Drawing.Point(666, 109);
            this.imgCaptureGrp.Name = "imgCaptureGrp";
            this.imgCaptureGrp.Size = new System.Drawing.Size(258, 62);
            this.imgCaptureGrp.TabIndex = 20;
            this.imgCaptureGrp.TabStop = false;
            this.imgCaptureGrp.Text = "图像采集";
            // 
            // stopGrabBtn
            // 
            this.stopGrabBtn.Location = new System.Drawing.Point(138, 19);
            this.stopGrabBtn.Name = "stopGrabBtn";
            this.stopGrabBtn.Size = new System.Drawing.Size(111, 30);
            this.stopGrabBtn.TabIndex = 4;
            this.stopGrabBtn.Text = "停止采集";
            this.stopGrabBtn.UseVisualStyleBackColor = true;
            this.stopGrabBtn.Click += new System.EventHandler(this.stopGrabBtn_Click);
            // 
            // startGrabBtn
            // 
            this.startGrabBtn.Location = new System.Drawing.Point(10, 19);
            this.startGrabBtn.Name = "startGrabBtn";
            this.startGrabBtn.Size = new System.Drawing.Size(111, 30);
            this.startGrabBtn.TabIndex = 2;
            this.startGrabBtn.Text = "开始采集";
            this.startGrabBtn.UseVisualStyleBackColor = true;
            this.startGrabBtn.Click += new System.EventHandler(this.startGrabBtn_Click);
            // 
            // pictureBox
            // 
            this.pictureBox.BackColor = System.Drawing.SystemColors.ControlDarkDark;
            this.pictureBox.Location = new System.Drawing.Point(10, 32);
            this.pictureBox.Name = "pictureBox";
            this.pictureBox.Size = new System.Drawing.Size(640, 512);
            this.pictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox.TabIndex = 19;
            this.pictureBox.TabStop = false;
            // 
            // devControlGrp
            // 
            this.devControlGrp.Controls.Add(this.enumBtn);
            this.devControlGrp.Controls.Add(this.disconnectBtn);
            this.devControlGrp.Controls.Add(this.connectBtn);
            this.devControlGrp.Location = new System.Drawing.Point(666, 6);
            this.devControlGrp.Name = "devControlGrp";
            this.devControlGrp.Size = new System.Drawing.Size(258, 97);
            this.devControlGrp.TabIndex = 18;
            this.devControlGrp.TabStop = false;
            this.devControlGrp.Text = "设备管理";
            // 
            // enumBtn
            // 
            this.enumBtn.Location = new System.Drawing.Point(10, 19);
            this.enumBtn.Name = "enumBtn";
            this.enumBtn.Size = new System.Drawing.Size(239, 30);
            this.enumBtn.TabIndex = 4;
            this.enumBtn.Text = "查找设备";
            this.enumBtn.UseVisualStyleBackColor = true;
            this.enumBtn.Click += new System.EventHandler(this.enumBtn_Click);
            // 
            // disconnectBtn
            // 
            this.disconnectBtn.Location = new System.Drawing.Point(138, 55);
            this.disconnectBtn.Name = "disconnectBtn";
            this.disconnectBtn.Size = new System.Drawing.Size(111, 30);
            this.disconnectBtn.TabIndex = 2;
            this.disconnectBtn.Text = "断开相机";
            this.disconnectBtn.UseVisualStyleBackColor = true;
            this.disconnectBtn.Click += new System.EventHandler(this.disconnectBtn_Click);
            // 
            // connectBtn
            // 
            this.connectBtn.Location = new System.Drawing.Point(10, 55);
            this.connectBtn.Name = "connectBtn";
            this.connectBtn.Size = new System.Drawing.Size(111, 30);
            this.connectBtn.TabIndex = 1;
            this.connectBtn.Text = "连接相机";
            this.connectBtn.UseVisualStyleBackColor = true;
            this.connectBtn.Click += new System.EventHandler(this.connectBtn_Click);
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(935, 569);
            this.Controls.Add(this.imgLabelTip);
            this.Controls.Add(this.devStatusTip);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.imgSaveGrp);
            this.Controls.Add(this.devListBox);
            this.Controls.Add(this.paramConfigGrp);
            this.Controls.Add(this.imgCaptureGrp);
            this.Controls.Add(this.pictureBox);
            this.Controls.Add(this.devControlGrp);
            this.Name = "Form1";
            this.Text = "Form1";
            this.imgSaveGrp.ResumeLayout(false);
            this.paramConfigGrp.ResumeLayout(false);
            this.paramConfigGrp.PerformLayout();
            this.imgCaptureGrp.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).EndInit();
            this.devControlGrp.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Label imgLabelTip;
        private System.Windows.Forms.Label devStatusTip;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.GroupBox imgSaveGrp;
        private System.Windows.Forms.Button saveTifBtn;
        private System.Windows.Forms.Button savePngBtn;
        private System.Windows.Forms.Button saveJpegBtn;
        private System.Windows.Forms.Button saveBmpBtn;
        private System.Windows.Forms.Button saveRawBtn;
        private System.Windows.Forms.ComboBox devListBox;
        private System.Windows.Forms.GroupBox paramConfigGrp;
        private System.Windows.Forms.Button setParamBtn;
        private System.Windows.Forms.TextBox frameRateText;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Button loadConfigFileBtn;
        private System.Windows.Forms.Button saveConfigFileBtn;
        private System.Windows.Forms.TextBox gainText;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button getParamBtn;
        private System.Windows.Forms.ComboBox pixelFormatCombo;
        private System.Windows.Forms.Label lable5;
        private System.Windows.Forms.TextBox exposureText;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.GroupBox imgCaptureGrp;
        private System.Windows.Forms.Button stopGrabBtn;
        private System.Windows.Forms.Button startGrabBtn;
        private System.Windows.Forms.PictureBox pictureBox;
        private System.Windows.Forms.GroupBox devControlGrp;
        private System.Windows.Forms.Button enumBtn;
        private System.Windows.Forms.Button disconnectBtn;
        private System.Windows.Forms.Button connectBtn;
    }
}
