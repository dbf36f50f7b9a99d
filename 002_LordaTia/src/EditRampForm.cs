using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace LordaTia
{
    /// <summary>
    /// Defines a colour ramp template: the colours in order, from which a gradient is built. OK
    /// needs at least two colours.
    /// </summary>
    public class EditRampForm : System.Windows.Forms.Form
    {
        private List<Color> colors = new List<Color>();

        private System.Windows.Forms.ListBox lbColors;
        private System.Windows.Forms.Button bAdd;
        private System.Windows.Forms.Button bRemove;
        private System.Windows.Forms.PictureBox pbPreview;
        private System.Windows.Forms.Button bOK;
        private System.Windows.Forms.Button bCancel;
        private System.Windows.Forms.ColorDialog colorDialog;

        public EditRampForm()
        {
            InitializeComponent();
            UpdatePreview();
        }

        public Color[] Ramp
        {
            get { return colors.ToArray(); }
        }

        private void UpdatePreview()
        {
            if (pbPreview.Image != null)
                pbPreview.Image.Dispose();
            pbPreview.Image = null;
            if (colors.Count >= 2)
                pbPreview.Image = new ColorRamp(colors.ToArray(), 40).Paint(pbPreview.ClientSize.Width, pbPreview.ClientSize.Height);
            bOK.Enabled = colors.Count >= 2;
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.lbColors = new System.Windows.Forms.ListBox();
            this.bAdd = new System.Windows.Forms.Button();
            this.bRemove = new System.Windows.Forms.Button();
            this.pbPreview = new System.Windows.Forms.PictureBox();
            this.bOK = new System.Windows.Forms.Button();
            this.bCancel = new System.Windows.Forms.Button();
            this.colorDialog = new System.Windows.Forms.ColorDialog();
            ((System.ComponentModel.ISupportInitialize)(this.pbPreview)).BeginInit();
            this.SuspendLayout();
            // 
            // lbColors
            // 
            this.lbColors.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.lbColors.ItemHeight = 20;
            this.lbColors.Location = new System.Drawing.Point(12, 12);
            this.lbColors.Name = "lbColors";
            this.lbColors.Size = new System.Drawing.Size(150, 164);
            this.lbColors.TabIndex = 0;
            this.lbColors.DrawItem += new System.Windows.Forms.DrawItemEventHandler(this.lbColors_DrawItem);
            // 
            // bAdd
            // 
            this.bAdd.Location = new System.Drawing.Point(168, 12);
            this.bAdd.Name = "bAdd";
            this.bAdd.Size = new System.Drawing.Size(75, 23);
            this.bAdd.TabIndex = 1;
            this.bAdd.Text = "Add...";
            this.bAdd.UseVisualStyleBackColor = true;
            this.bAdd.Click += new System.EventHandler(this.bAdd_Click);
            // 
            // bRemove
            // 
            this.bRemove.Location = new System.Drawing.Point(168, 41);
            this.bRemove.Name = "bRemove";
            this.bRemove.Size = new System.Drawing.Size(75, 23);
            this.bRemove.TabIndex = 2;
            this.bRemove.Text = "Remove";
            this.bRemove.UseVisualStyleBackColor = true;
            this.bRemove.Click += new System.EventHandler(this.bRemove_Click);
            // 
            // pbPreview
            // 
            this.pbPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.pbPreview.Location = new System.Drawing.Point(12, 186);
            this.pbPreview.Name = "pbPreview";
            this.pbPreview.Size = new System.Drawing.Size(231, 24);
            this.pbPreview.TabIndex = 3;
            this.pbPreview.TabStop = false;
            // 
            // bOK
            // 
            this.bOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.bOK.Location = new System.Drawing.Point(87, 220);
            this.bOK.Name = "bOK";
            this.bOK.Size = new System.Drawing.Size(75, 23);
            this.bOK.TabIndex = 4;
            this.bOK.Text = "OK";
            this.bOK.UseVisualStyleBackColor = true;
            // 
            // bCancel
            // 
            this.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.bCancel.Location = new System.Drawing.Point(168, 220);
            this.bCancel.Name = "bCancel";
            this.bCancel.Size = new System.Drawing.Size(75, 23);
            this.bCancel.TabIndex = 5;
            this.bCancel.Text = "Cancel";
            this.bCancel.UseVisualStyleBackColor = true;
            // 
            // EditRampForm
            // 
            this.AcceptButton = this.bOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.bCancel;
            this.ClientSize = new System.Drawing.Size(255, 255);
            this.Controls.Add(this.bCancel);
            this.Controls.Add(this.bOK);
            this.Controls.Add(this.pbPreview);
            this.Controls.Add(this.bRemove);
            this.Controls.Add(this.bAdd);
            this.Controls.Add(this.lbColors);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "EditRampForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "New Ramp";
            ((System.ComponentModel.ISupportInitialize)(this.pbPreview)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

        private void lbColors_DrawItem(object sender, DrawItemEventArgs e)
        {
            e.DrawBackground();
            if (e.Index >= 0)
            {
                Rectangle r = Rectangle.Inflate(e.Bounds, -3, -3);
                using (SolidBrush brush = new SolidBrush(colors[e.Index]))
                    e.Graphics.FillRectangle(brush, r);
                e.Graphics.DrawRectangle(Pens.Black, r);
            }
            e.DrawFocusRectangle();
        }

        private void bAdd_Click(object sender, EventArgs e)
        {
            if (colorDialog.ShowDialog() == DialogResult.OK)
            {
                colors.Add(colorDialog.Color);
                lbColors.Items.Add(colors.Count - 1);
                UpdatePreview();
            }
        }

        private void bRemove_Click(object sender, EventArgs e)
        {
            int i = lbColors.SelectedIndex;
            if (i < 0)
                return;
            colors.RemoveAt(i);
            // Items are drawn by position, so the last one goes and the rest repaint.
            lbColors.Items.RemoveAt(lbColors.Items.Count - 1);
            lbColors.Invalidate();
            UpdatePreview();
        }
    }
}
