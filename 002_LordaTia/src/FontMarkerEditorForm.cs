/*
 * Builds a square marker bitmap from one character of a font. The chosen font is kept in
 * markerFont and the colour in the back colour of pColor. The character box, the size box and both
 * picker buttons all lead to UpdatePreview, which puts a new Marker bitmap in the preview. Marker
 * draws a new bitmap on every read, and the caller owns each one.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.Windows.Forms;

namespace LordaTia
{
    /// <summary>
    /// Makes a point marker from a character of a font: the glyph is drawn in the chosen colour,
    /// centred on a transparent square of the chosen size (at most 128 pixels).
    /// </summary>
    public class FontMarkerEditorForm : System.Windows.Forms.Form
    {
        private System.Drawing.Font markerFont;

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox tbFont;
        private System.Windows.Forms.Button bFont;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox tbCharacter;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Panel pColor;
        private System.Windows.Forms.Button bColor;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.NumericUpDown nudSize;
        private System.Windows.Forms.PictureBox pbPreview;
        private System.Windows.Forms.Button bOK;
        private System.Windows.Forms.Button bCancel;
        private System.Windows.Forms.FontDialog fontDialog;
        private System.Windows.Forms.ColorDialog colorDialog;

        public FontMarkerEditorForm()
        {
            InitializeComponent();
            // The marker starts in the form's own font, which InitializeComponent has just set to
            // Tahoma.
            markerFont = this.Font;
            tbFont.Text = markerFont.Name;
            // The events raised while the designer code set the character and size came before
            // markerFont was set, so the first preview is drawn here.
            UpdatePreview(null, null);
        }

        /// <summary>
        /// A new bitmap of the glyph on a transparent background.
        /// </summary>
        public Bitmap Marker
        {
            get
            {
                int size = (int)nudSize.Value;
                Bitmap bmp = new Bitmap(size, size, PixelFormat.Format32bppArgb);
                // The glyph's em size is 0.8 of the square in pixels, so size 32 gives a
                // 25.6-pixel glyph with a margin round it. The font's family and style are reused,
                // but not its point size.
                using (Graphics g = Graphics.FromImage(bmp))
                using (System.Drawing.Font font = new System.Drawing.Font(markerFont.FontFamily, size * 0.8f, markerFont.Style, GraphicsUnit.Pixel))
                using (SolidBrush brush = new SolidBrush(pColor.BackColor))
                using (StringFormat format = new StringFormat())
                {
                    // The bitmap is cleared to transparent, so only the glyph is opaque in the
                    // ARGB result.
                    g.Clear(Color.Transparent);
                    g.TextRenderingHint = TextRenderingHint.AntiAlias;
                    format.Alignment = StringAlignment.Center;
                    format.LineAlignment = StringAlignment.Center;
                    g.DrawString(tbCharacter.Text, font, brush, new RectangleF(0, 0, size, size), format);
                }
                return bmp;
            }
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.tbFont = new System.Windows.Forms.TextBox();
            this.bFont = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.tbCharacter = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.pColor = new System.Windows.Forms.Panel();
            this.bColor = new System.Windows.Forms.Button();
            this.label4 = new System.Windows.Forms.Label();
            this.nudSize = new System.Windows.Forms.NumericUpDown();
            this.pbPreview = new System.Windows.Forms.PictureBox();
            this.bOK = new System.Windows.Forms.Button();
            this.bCancel = new System.Windows.Forms.Button();
            this.fontDialog = new System.Windows.Forms.FontDialog();
            this.colorDialog = new System.Windows.Forms.ColorDialog();
            ((System.ComponentModel.ISupportInitialize)(this.nudSize)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbPreview)).BeginInit();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 15);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(33, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Font:";
            // 
            // tbFont
            // 
            this.tbFont.Location = new System.Drawing.Point(80, 12);
            this.tbFont.Name = "tbFont";
            this.tbFont.ReadOnly = true;
            this.tbFont.Size = new System.Drawing.Size(110, 21);
            this.tbFont.TabIndex = 1;
            // 
            // bFont
            // 
            this.bFont.Location = new System.Drawing.Point(196, 10);
            this.bFont.Name = "bFont";
            this.bFont.Size = new System.Drawing.Size(30, 23);
            this.bFont.TabIndex = 2;
            this.bFont.Text = "...";
            this.bFont.UseVisualStyleBackColor = true;
            this.bFont.Click += new System.EventHandler(this.bFont_Click);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 42);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(58, 13);
            this.label2.TabIndex = 3;
            this.label2.Text = "Character:";
            // 
            // tbCharacter
            // 
            this.tbCharacter.Location = new System.Drawing.Point(80, 39);
            this.tbCharacter.MaxLength = 1;
            this.tbCharacter.Name = "tbCharacter";
            this.tbCharacter.Size = new System.Drawing.Size(30, 21);
            this.tbCharacter.TabIndex = 4;
            this.tbCharacter.Text = "*";
            this.tbCharacter.TextChanged += new System.EventHandler(this.UpdatePreview);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(12, 69);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(36, 13);
            this.label3.TabIndex = 5;
            this.label3.Text = "Color:";
            // 
            // pColor
            // 
            this.pColor.BackColor = System.Drawing.Color.Black;
            this.pColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pColor.Location = new System.Drawing.Point(80, 66);
            this.pColor.Name = "pColor";
            this.pColor.Size = new System.Drawing.Size(60, 20);
            this.pColor.TabIndex = 6;
            // 
            // bColor
            // 
            this.bColor.Location = new System.Drawing.Point(146, 64);
            this.bColor.Name = "bColor";
            this.bColor.Size = new System.Drawing.Size(30, 23);
            this.bColor.TabIndex = 7;
            this.bColor.Text = "...";
            this.bColor.UseVisualStyleBackColor = true;
            this.bColor.Click += new System.EventHandler(this.bColor_Click);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(12, 96);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(30, 13);
            this.label4.TabIndex = 8;
            this.label4.Text = "Size:";
            // 
            // nudSize
            // 
            this.nudSize.Location = new System.Drawing.Point(80, 93);
            this.nudSize.Maximum = new decimal(new int[] { 128, 0, 0, 0 });
            this.nudSize.Minimum = new decimal(new int[] { 8, 0, 0, 0 });
            this.nudSize.Name = "nudSize";
            this.nudSize.Size = new System.Drawing.Size(60, 21);
            this.nudSize.TabIndex = 9;
            this.nudSize.Value = new decimal(new int[] { 32, 0, 0, 0 });
            this.nudSize.ValueChanged += new System.EventHandler(this.UpdatePreview);
            // 
            // pbPreview
            // 
            this.pbPreview.BackColor = System.Drawing.Color.White;
            this.pbPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pbPreview.Location = new System.Drawing.Point(236, 10);
            this.pbPreview.Name = "pbPreview";
            this.pbPreview.Size = new System.Drawing.Size(130, 130);
            this.pbPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.pbPreview.TabIndex = 10;
            this.pbPreview.TabStop = false;
            // 
            // bOK
            // 
            this.bOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.bOK.Location = new System.Drawing.Point(210, 150);
            this.bOK.Name = "bOK";
            this.bOK.Size = new System.Drawing.Size(75, 23);
            this.bOK.TabIndex = 11;
            this.bOK.Text = "OK";
            this.bOK.UseVisualStyleBackColor = true;
            // 
            // bCancel
            // 
            this.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.bCancel.Location = new System.Drawing.Point(291, 150);
            this.bCancel.Name = "bCancel";
            this.bCancel.Size = new System.Drawing.Size(75, 23);
            this.bCancel.TabIndex = 12;
            this.bCancel.Text = "Cancel";
            this.bCancel.UseVisualStyleBackColor = true;
            // 
            // FontMarkerEditorForm
            // 
            this.AcceptButton = this.bOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.bCancel;
            this.ClientSize = new System.Drawing.Size(378, 185);
            this.Controls.Add(this.bCancel);
            this.Controls.Add(this.bOK);
            this.Controls.Add(this.pbPreview);
            this.Controls.Add(this.nudSize);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.bColor);
            this.Controls.Add(this.pColor);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.tbCharacter);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.bFont);
            this.Controls.Add(this.tbFont);
            this.Controls.Add(this.label1);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FontMarkerEditorForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Symbol Marker";
            ((System.ComponentModel.ISupportInitialize)(this.nudSize)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pbPreview)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private void UpdatePreview(object sender, EventArgs e)
        {
            // Called from InitializeComponent before the font is chosen.
            if (markerFont == null)
                return;
            // Each read of Marker makes a new bitmap, so the one shown before is disposed here.
            if (pbPreview.Image != null)
                pbPreview.Image.Dispose();
            pbPreview.Image = Marker;
        }

        private void bFont_Click(object sender, EventArgs e)
        {
            // The dialog opens on the current font, and a cancel leaves the font and the preview
            // as they were.
            fontDialog.Font = markerFont;
            if (fontDialog.ShowDialog() == DialogResult.OK)
            {
                markerFont = fontDialog.Font;
                tbFont.Text = markerFont.Name;
                UpdatePreview(null, null);
            }
        }

        private void bColor_Click(object sender, EventArgs e)
        {
            // The dialog opens on the current colour, and a cancel keeps it.
            colorDialog.Color = pColor.BackColor;
            if (colorDialog.ShowDialog() == DialogResult.OK)
            {
                pColor.BackColor = colorDialog.Color;
                UpdatePreview(null, null);
            }
        }
    }
}
