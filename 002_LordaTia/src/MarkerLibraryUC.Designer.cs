namespace LordaTia {
    partial class MarkerLibraryUC {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.ilImages = new System.Windows.Forms.ImageList(this.components);
            this.lvImages = new System.Windows.Forms.ListView();
            this.bAdd = new System.Windows.Forms.Button();
            this.bRemove = new System.Windows.Forms.Button();
            this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
            this.bAddFont = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // ilImages
            // 
            this.ilImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            this.ilImages.ImageSize = new System.Drawing.Size(48, 48);
            this.ilImages.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // lvImages
            // 
            this.lvImages.Activation = System.Windows.Forms.ItemActivation.OneClick;
            this.lvImages.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lvImages.BackColor = System.Drawing.SystemColors.Window;
            this.lvImages.HideSelection = false;
            this.lvImages.LabelWrap = false;
            this.lvImages.LargeImageList = this.ilImages;
            this.lvImages.Location = new System.Drawing.Point(0, 0);
            this.lvImages.Name = "lvImages";
            this.lvImages.Size = new System.Drawing.Size(500, 295);
            this.lvImages.TabIndex = 0;
            this.lvImages.UseCompatibleStateImageBehavior = false;
            this.lvImages.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.lvImages_ItemSelectionChanged);
            // 
            // bAdd
            // 
            this.bAdd.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.bAdd.Location = new System.Drawing.Point(0, 301);
            this.bAdd.Name = "bAdd";
            this.bAdd.Size = new System.Drawing.Size(75, 23);
            this.bAdd.TabIndex = 1;
            this.bAdd.Text = "Add Image";
            this.bAdd.UseVisualStyleBackColor = true;
            this.bAdd.Click += new System.EventHandler(this.bAdd_Click);
            // 
            // bRemove
            // 
            this.bRemove.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.bRemove.Location = new System.Drawing.Point(162, 301);
            this.bRemove.Name = "bRemove";
            this.bRemove.Size = new System.Drawing.Size(75, 23);
            this.bRemove.TabIndex = 2;
            this.bRemove.Text = "Remove";
            this.bRemove.UseVisualStyleBackColor = true;
            this.bRemove.Click += new System.EventHandler(this.bRemove_Click);
            // 
            // openFileDialog
            // 
            this.openFileDialog.Filter = "All picture files|*.bmp;*.jpg;*.jpeg;*.png|Bitmap files|*.bmp|JPEG|*.jpg;*.jpeg|PNG|*.png";
            // 
            // bAddFont
            // 
            this.bAddFont.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.bAddFont.Location = new System.Drawing.Point(81, 301);
            this.bAddFont.Name = "bAddFont";
            this.bAddFont.Size = new System.Drawing.Size(75, 23);
            this.bAddFont.TabIndex = 3;
            this.bAddFont.Text = "Add Symbol";
            this.bAddFont.UseVisualStyleBackColor = true;
            this.bAddFont.Click += new System.EventHandler(this.bAddFont_Click);
            // 
            // MarkerLibraryUC
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.bAddFont);
            this.Controls.Add(this.bRemove);
            this.Controls.Add(this.bAdd);
            this.Controls.Add(this.lvImages);
            this.Name = "MarkerLibraryUC";
            this.Size = new System.Drawing.Size(500, 324);
            this.VisibleChanged += new System.EventHandler(this.MarkerLibraryUC_VisibleChanged);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ImageList ilImages;
        private System.Windows.Forms.ListView lvImages;
        private System.Windows.Forms.Button bAdd;
        private System.Windows.Forms.Button bRemove;
        private System.Windows.Forms.OpenFileDialog openFileDialog;
        private System.Windows.Forms.Button bAddFont;
    }
}
