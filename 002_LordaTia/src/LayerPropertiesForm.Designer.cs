namespace LordaTia
{
    partial class LayerPropertiesForm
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
            this.components = new System.ComponentModel.Container();
            this.bCancel = new System.Windows.Forms.Button();
            this.bOK = new System.Windows.Forms.Button();
            this.tcOptions = new System.Windows.Forms.TabControl();
            this.tabPageGeneral = new System.Windows.Forms.TabPage();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.label12 = new System.Windows.Forms.Label();
            this.label11 = new System.Windows.Forms.Label();
            this.lFacesCount = new System.Windows.Forms.Label();
            this.nudMaxFaces = new System.Windows.Forms.NumericUpDown();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.nudZScale = new System.Windows.Forms.NumericUpDown();
            this.cbZScale = new System.Windows.Forms.CheckBox();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.nudExtrusion = new System.Windows.Forms.NumericUpDown();
            this.cbExtrusion = new System.Windows.Forms.CheckBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.nudZFromLayerOffset = new System.Windows.Forms.NumericUpDown();
            this.lZFromLayerOffset = new System.Windows.Forms.Label();
            this.cbZFromLayer = new System.Windows.Forms.ComboBox();
            this.nudUserDefinedZ = new System.Windows.Forms.NumericUpDown();
            this.rbShapefile = new System.Windows.Forms.RadioButton();
            this.rbFromLayer = new System.Windows.Forms.RadioButton();
            this.rbUserDefined = new System.Windows.Forms.RadioButton();
            this.tpSymbology2 = new System.Windows.Forms.TabPage();
            this.tpExtrusionSymbology = new System.Windows.Forms.TabPage();
            this.colorDialog = new System.Windows.Forms.ColorDialog();
            this.bApply = new System.Windows.Forms.Button();
            this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
            this.toolTipError = new System.Windows.Forms.ToolTip(this.components);
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.rbZFromAttr = new System.Windows.Forms.RadioButton();
            this.cbZFromAttributeName = new System.Windows.Forms.ComboBox();
            this.symbologyControl = new SymbologyControl();
            this.symCtrlExtrusion = new SymbologyControl();
            this.tcOptions.SuspendLayout();
            this.tabPageGeneral.SuspendLayout();
            this.groupBox4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudMaxFaces)).BeginInit();
            this.groupBox3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudZScale)).BeginInit();
            this.groupBox2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudExtrusion)).BeginInit();
            this.groupBox1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudZFromLayerOffset)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudUserDefinedZ)).BeginInit();
            this.tpSymbology2.SuspendLayout();
            this.tpExtrusionSymbology.SuspendLayout();
            this.SuspendLayout();
            // 
            // bCancel
            // 
            this.bCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.bCancel.Location = new System.Drawing.Point(300, 461);
            this.bCancel.Name = "bCancel";
            this.bCancel.Size = new System.Drawing.Size(75, 23);
            this.bCancel.TabIndex = 2;
            this.bCancel.Text = "Cancel";
            this.bCancel.UseVisualStyleBackColor = true;
            // 
            // bOK
            // 
            this.bOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bOK.Location = new System.Drawing.Point(219, 461);
            this.bOK.Name = "bOK";
            this.bOK.Size = new System.Drawing.Size(75, 23);
            this.bOK.TabIndex = 1;
            this.bOK.Text = "OK";
            this.bOK.UseVisualStyleBackColor = true;
            this.bOK.Click += new System.EventHandler(this.bOK_Click);
            // 
            // tcOptions
            // 
            this.tcOptions.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.tcOptions.Controls.Add(this.tabPageGeneral);
            this.tcOptions.Controls.Add(this.tpSymbology2);
            this.tcOptions.Controls.Add(this.tpExtrusionSymbology);
            this.tcOptions.Location = new System.Drawing.Point(12, 12);
            this.tcOptions.Name = "tcOptions";
            this.tcOptions.SelectedIndex = 0;
            this.tcOptions.ShowToolTips = true;
            this.tcOptions.Size = new System.Drawing.Size(444, 443);
            this.tcOptions.TabIndex = 0;
            // 
            // tabPageGeneral
            // 
            this.tabPageGeneral.Controls.Add(this.groupBox4);
            this.tabPageGeneral.Controls.Add(this.groupBox3);
            this.tabPageGeneral.Controls.Add(this.groupBox2);
            this.tabPageGeneral.Controls.Add(this.groupBox1);
            this.helpProvider.SetHelpKeyword(this.tabPageGeneral, "General_Properties.html");
            this.helpProvider.SetHelpNavigator(this.tabPageGeneral, System.Windows.Forms.HelpNavigator.Topic);
            this.tabPageGeneral.Location = new System.Drawing.Point(4, 22);
            this.tabPageGeneral.Name = "tabPageGeneral";
            this.tabPageGeneral.Padding = new System.Windows.Forms.Padding(3);
            this.helpProvider.SetShowHelp(this.tabPageGeneral, true);
            this.tabPageGeneral.Size = new System.Drawing.Size(436, 417);
            this.tabPageGeneral.TabIndex = 1;
            this.tabPageGeneral.Text = "General";
            this.tabPageGeneral.UseVisualStyleBackColor = true;
            // 
            // groupBox4
            // 
            this.groupBox4.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox4.Controls.Add(this.label12);
            this.groupBox4.Controls.Add(this.label11);
            this.groupBox4.Controls.Add(this.lFacesCount);
            this.groupBox4.Controls.Add(this.nudMaxFaces);
            this.groupBox4.Location = new System.Drawing.Point(9, 243);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(424, 68);
            this.groupBox4.TabIndex = 3;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Resolution";
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(141, 42);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(18, 13);
            this.label12.TabIndex = 4;
            this.label12.Text = "%";
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(7, 42);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(57, 13);
            this.label11.TabIndex = 2;
            this.label11.Text = "Resolution";
            // 
            // lFacesCount
            // 
            this.lFacesCount.AutoSize = true;
            this.lFacesCount.Location = new System.Drawing.Point(7, 17);
            this.lFacesCount.Name = "lFacesCount";
            this.lFacesCount.Size = new System.Drawing.Size(368, 13);
            this.lFacesCount.TabIndex = 1;
            this.lFacesCount.Text = "Lower resolution improves performance, higher resolution improves quality.";
            // 
            // nudMaxFaces
            // 
            this.nudMaxFaces.Increment = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.nudMaxFaces.Location = new System.Drawing.Point(87, 40);
            this.nudMaxFaces.Minimum = new decimal(new int[] {
            10,
            0,
            0,
            0});
            this.nudMaxFaces.Name = "nudMaxFaces";
            this.nudMaxFaces.Size = new System.Drawing.Size(48, 21);
            this.nudMaxFaces.TabIndex = 3;
            this.nudMaxFaces.Value = new decimal(new int[] {
            100,
            0,
            0,
            0});
            // 
            // groupBox3
            // 
            this.groupBox3.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox3.Controls.Add(this.nudZScale);
            this.groupBox3.Controls.Add(this.cbZScale);
            this.groupBox3.Location = new System.Drawing.Point(9, 190);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(424, 47);
            this.groupBox3.TabIndex = 2;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = " Z Scale ";
            // 
            // nudZScale
            // 
            this.nudZScale.DecimalPlaces = 3;
            this.nudZScale.Increment = new decimal(new int[] {
            1,
            0,
            0,
            65536});
            this.nudZScale.Location = new System.Drawing.Point(87, 19);
            this.nudZScale.Maximum = new decimal(new int[] {
            20,
            0,
            0,
            0});
            this.nudZScale.Minimum = new decimal(new int[] {
            10,
            0,
            0,
            -2147483648});
            this.nudZScale.Name = "nudZScale";
            this.nudZScale.Size = new System.Drawing.Size(94, 21);
            this.nudZScale.TabIndex = 1;
            this.nudZScale.Value = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // cbZScale
            // 
            this.cbZScale.AutoSize = true;
            this.cbZScale.Location = new System.Drawing.Point(10, 20);
            this.cbZScale.Name = "cbZScale";
            this.cbZScale.Size = new System.Drawing.Size(60, 17);
            this.cbZScale.TabIndex = 0;
            this.cbZScale.Text = "Z Scale";
            this.cbZScale.UseVisualStyleBackColor = true;
            this.cbZScale.CheckedChanged += new System.EventHandler(this.rbZOptions_Click);
            // 
            // groupBox2
            // 
            this.groupBox2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox2.Controls.Add(this.nudExtrusion);
            this.groupBox2.Controls.Add(this.cbExtrusion);
            this.groupBox2.Location = new System.Drawing.Point(9, 137);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(424, 47);
            this.groupBox2.TabIndex = 1;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = " Extrusion ";
            // 
            // nudExtrusion
            // 
            this.nudExtrusion.DecimalPlaces = 3;
            this.nudExtrusion.Location = new System.Drawing.Point(87, 19);
            this.nudExtrusion.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.nudExtrusion.Minimum = new decimal(new int[] {
            1000,
            0,
            0,
            -2147483648});
            this.nudExtrusion.Name = "nudExtrusion";
            this.nudExtrusion.Size = new System.Drawing.Size(94, 21);
            this.nudExtrusion.TabIndex = 1;
            // 
            // cbExtrusion
            // 
            this.cbExtrusion.AutoSize = true;
            this.cbExtrusion.Location = new System.Drawing.Point(10, 20);
            this.cbExtrusion.Name = "cbExtrusion";
            this.cbExtrusion.Size = new System.Drawing.Size(71, 17);
            this.cbExtrusion.TabIndex = 0;
            this.cbExtrusion.Text = "Extrusion";
            this.cbExtrusion.UseVisualStyleBackColor = true;
            this.cbExtrusion.CheckedChanged += new System.EventHandler(this.rbZOptions_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox1.Controls.Add(this.cbZFromAttributeName);
            this.groupBox1.Controls.Add(this.rbZFromAttr);
            this.groupBox1.Controls.Add(this.nudZFromLayerOffset);
            this.groupBox1.Controls.Add(this.lZFromLayerOffset);
            this.groupBox1.Controls.Add(this.cbZFromLayer);
            this.groupBox1.Controls.Add(this.nudUserDefinedZ);
            this.groupBox1.Controls.Add(this.rbShapefile);
            this.groupBox1.Controls.Add(this.rbFromLayer);
            this.groupBox1.Controls.Add(this.rbUserDefined);
            this.groupBox1.Location = new System.Drawing.Point(6, 6);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(424, 125);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = " Z Values ";
            // 
            // nudZFromLayerOffset
            // 
            this.nudZFromLayerOffset.DecimalPlaces = 3;
            this.nudZFromLayerOffset.Location = new System.Drawing.Point(285, 43);
            this.nudZFromLayerOffset.Name = "nudZFromLayerOffset";
            this.nudZFromLayerOffset.Size = new System.Drawing.Size(68, 21);
            this.nudZFromLayerOffset.TabIndex = 6;
            // 
            // lZFromLayerOffset
            // 
            this.lZFromLayerOffset.AutoSize = true;
            this.lZFromLayerOffset.Location = new System.Drawing.Point(230, 45);
            this.lZFromLayerOffset.Name = "lZFromLayerOffset";
            this.lZFromLayerOffset.Size = new System.Drawing.Size(49, 13);
            this.lZFromLayerOffset.TabIndex = 5;
            this.lZFromLayerOffset.Text = "at offset";
            // 
            // cbZFromLayer
            // 
            this.cbZFromLayer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbZFromLayer.FormattingEnabled = true;
            this.cbZFromLayer.Location = new System.Drawing.Point(110, 42);
            this.cbZFromLayer.Name = "cbZFromLayer";
            this.cbZFromLayer.Size = new System.Drawing.Size(114, 21);
            this.cbZFromLayer.TabIndex = 4;
            // 
            // nudUserDefinedZ
            // 
            this.nudUserDefinedZ.DecimalPlaces = 3;
            this.nudUserDefinedZ.Location = new System.Drawing.Point(141, 20);
            this.nudUserDefinedZ.Maximum = new decimal(new int[] {
            10000,
            0,
            0,
            0});
            this.nudUserDefinedZ.Minimum = new decimal(new int[] {
            1000,
            0,
            0,
            -2147483648});
            this.nudUserDefinedZ.Name = "nudUserDefinedZ";
            this.nudUserDefinedZ.Size = new System.Drawing.Size(83, 21);
            this.nudUserDefinedZ.TabIndex = 3;
            // 
            // rbShapefile
            // 
            this.rbShapefile.AutoSize = true;
            this.rbShapefile.Enabled = false;
            this.rbShapefile.Location = new System.Drawing.Point(10, 66);
            this.rbShapefile.Name = "rbShapefile";
            this.rbShapefile.Size = new System.Drawing.Size(111, 17);
            this.rbShapefile.TabIndex = 2;
            this.rbShapefile.TabStop = true;
            this.rbShapefile.Text = "From original data";
            this.rbShapefile.UseVisualStyleBackColor = true;
            this.rbShapefile.Click += new System.EventHandler(this.rbZOptions_Click);
            // 
            // rbFromLayer
            // 
            this.rbFromLayer.AutoSize = true;
            this.rbFromLayer.Enabled = false;
            this.rbFromLayer.Location = new System.Drawing.Point(10, 43);
            this.rbFromLayer.Name = "rbFromLayer";
            this.rbFromLayer.Size = new System.Drawing.Size(94, 17);
            this.rbFromLayer.TabIndex = 1;
            this.rbFromLayer.TabStop = true;
            this.rbFromLayer.Text = "Drape to layer";
            this.rbFromLayer.UseVisualStyleBackColor = true;
            this.rbFromLayer.Click += new System.EventHandler(this.rbZOptions_Click);
            // 
            // rbUserDefined
            // 
            this.rbUserDefined.AutoSize = true;
            this.rbUserDefined.Location = new System.Drawing.Point(10, 19);
            this.rbUserDefined.Name = "rbUserDefined";
            this.rbUserDefined.Size = new System.Drawing.Size(125, 17);
            this.rbUserDefined.TabIndex = 0;
            this.rbUserDefined.TabStop = true;
            this.rbUserDefined.Text = "User-defined Z value";
            this.rbUserDefined.UseVisualStyleBackColor = true;
            this.rbUserDefined.Click += new System.EventHandler(this.rbZOptions_Click);
            // 
            // tpSymbology2
            // 
            this.tpSymbology2.Controls.Add(this.symbologyControl);
            this.tpSymbology2.Location = new System.Drawing.Point(4, 22);
            this.tpSymbology2.Name = "tpSymbology2";
            this.tpSymbology2.Padding = new System.Windows.Forms.Padding(3);
            this.tpSymbology2.Size = new System.Drawing.Size(436, 417);
            this.tpSymbology2.TabIndex = 3;
            this.tpSymbology2.Text = "Symbology";
            this.tpSymbology2.UseVisualStyleBackColor = true;
            // 
            // tpExtrusionSymbology
            // 
            this.tpExtrusionSymbology.Controls.Add(this.symCtrlExtrusion);
            this.tpExtrusionSymbology.Location = new System.Drawing.Point(4, 22);
            this.tpExtrusionSymbology.Name = "tpExtrusionSymbology";
            this.tpExtrusionSymbology.Padding = new System.Windows.Forms.Padding(3);
            this.tpExtrusionSymbology.Size = new System.Drawing.Size(436, 417);
            this.tpExtrusionSymbology.TabIndex = 4;
            this.tpExtrusionSymbology.Text = "Extrusion Symbology";
            this.tpExtrusionSymbology.UseVisualStyleBackColor = true;
            // 
            // bApply
            // 
            this.bApply.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bApply.Location = new System.Drawing.Point(381, 461);
            this.bApply.Name = "bApply";
            this.bApply.Size = new System.Drawing.Size(75, 23);
            this.bApply.TabIndex = 3;
            this.bApply.Text = "Apply";
            this.bApply.UseVisualStyleBackColor = true;
            this.bApply.Click += new System.EventHandler(this.bApply_Click);
            // 
            // openFileDialog
            // 
            this.openFileDialog.Filter = "All supported images|*.bmp;*.jpg;*.jpeg;*.png|Bitmap|*.bmp|JPEG|*.jpg;*.jpeg|PNG|*.png|All files|*.*";
            // 
            // toolTipError
            // 
            this.toolTipError.ShowAlways = true;
            this.toolTipError.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Error;
            this.toolTipError.ToolTipTitle = "Invalid Value";
            // 
            // helpProvider
            // 
            this.helpProvider.HelpNamespace = "FenlaNia.chm";
            // 
            // rbZFromAttr
            // 
            this.rbZFromAttr.AutoSize = true;
            this.rbZFromAttr.Enabled = false;
            this.rbZFromAttr.Location = new System.Drawing.Point(10, 89);
            this.rbZFromAttr.Name = "rbZFromAttr";
            this.rbZFromAttr.Size = new System.Drawing.Size(94, 17);
            this.rbZFromAttr.TabIndex = 7;
            this.rbZFromAttr.TabStop = true;
            this.rbZFromAttr.Text = "From attribute";
            this.rbZFromAttr.UseVisualStyleBackColor = true;
            this.rbZFromAttr.CheckedChanged += new System.EventHandler(this.rbZOptions_Click);
            // 
            // cbZFromAttributeName
            // 
            this.cbZFromAttributeName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbZFromAttributeName.FormattingEnabled = true;
            this.cbZFromAttributeName.Location = new System.Drawing.Point(110, 89);
            this.cbZFromAttributeName.Name = "cbZFromAttributeName";
            this.cbZFromAttributeName.Size = new System.Drawing.Size(114, 21);
            this.cbZFromAttributeName.TabIndex = 8;
            // 
            // symbologyControl
            // 
            this.symbologyControl.BackColor = System.Drawing.SystemColors.Window;
            this.symbologyControl.Dock = System.Windows.Forms.DockStyle.Fill;
            this.symbologyControl.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.symbologyControl.Location = new System.Drawing.Point(3, 3);
            this.symbologyControl.Name = "symbologyControl";
            this.symbologyControl.Size = new System.Drawing.Size(430, 411);
            this.symbologyControl.TabIndex = 0;
            // 
            // symCtrlExtrusion
            // 
            this.symCtrlExtrusion.BackColor = System.Drawing.SystemColors.Window;
            this.symCtrlExtrusion.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.symCtrlExtrusion.Location = new System.Drawing.Point(3, 3);
            this.symCtrlExtrusion.Name = "symCtrlExtrusion";
            this.symCtrlExtrusion.Size = new System.Drawing.Size(430, 392);
            this.symCtrlExtrusion.TabIndex = 0;
            // 
            // LayerPropertiesForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.bCancel;
            this.ClientSize = new System.Drawing.Size(468, 496);
            this.Controls.Add(this.bApply);
            this.Controls.Add(this.tcOptions);
            this.Controls.Add(this.bOK);
            this.Controls.Add(this.bCancel);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.helpProvider.SetHelpKeyword(this, "JALNETRA/JALNETRA_Layers.htm");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LayerPropertiesForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Layer Properties";
            this.tcOptions.ResumeLayout(false);
            this.tabPageGeneral.ResumeLayout(false);
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudMaxFaces)).EndInit();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudZScale)).EndInit();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudExtrusion)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudZFromLayerOffset)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.nudUserDefinedZ)).EndInit();
            this.tpSymbology2.ResumeLayout(false);
            this.tpExtrusionSymbology.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        private System.Windows.Forms.Button bCancel;
        private System.Windows.Forms.Button bOK;
        private System.Windows.Forms.TabControl tcOptions;
        private System.Windows.Forms.TabPage tabPageGeneral;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.RadioButton rbUserDefined;
        private System.Windows.Forms.RadioButton rbShapefile;
        private System.Windows.Forms.RadioButton rbFromLayer;
        private System.Windows.Forms.ComboBox cbZFromLayer;
        private System.Windows.Forms.NumericUpDown nudUserDefinedZ;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.NumericUpDown nudExtrusion;
        private System.Windows.Forms.CheckBox cbExtrusion;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.NumericUpDown nudZScale;
        private System.Windows.Forms.CheckBox cbZScale;
        private System.Windows.Forms.ColorDialog colorDialog;
        private System.Windows.Forms.Button bApply;
        private System.Windows.Forms.OpenFileDialog openFileDialog;
        private System.Windows.Forms.NumericUpDown nudZFromLayerOffset;
        private System.Windows.Forms.Label lZFromLayerOffset;
        private System.Windows.Forms.ToolTip toolTipError;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Label lFacesCount;
        private System.Windows.Forms.NumericUpDown nudMaxFaces;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.HelpProvider helpProvider;
        private System.Windows.Forms.TabPage tpSymbology2;
        private SymbologyControl symbologyControl;
        private System.Windows.Forms.TabPage tpExtrusionSymbology;
        private SymbologyControl symCtrlExtrusion;
        private System.Windows.Forms.ComboBox cbZFromAttributeName;
        private System.Windows.Forms.RadioButton rbZFromAttr;
    }
}
