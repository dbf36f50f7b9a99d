/*
 * Options dialog that loads the application Settings into its controls and writes them back and
 * saves them only when OK is pressed. The constructor copies the fill mode, background colours,
 * colour ramps and auto-simplify values into the controls and into private lists. The Select
 * buttons, the ramp Add and Delete buttons and the owner-drawn list box change only those copies.
 * Cancel carries DialogResult.Cancel, so it closes the form without touching Settings.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;

namespace LordaTia
{
    public class AppOptionsForm : System.Windows.Forms.Form
    {
        private System.Windows.Forms.Button bOK;
        private System.Windows.Forms.Button bCancel;
        private System.Windows.Forms.TabControl tabControl;
        private System.Windows.Forms.TabPage tpGeneral;
        private System.Windows.Forms.TabPage tpSymbology;
        private System.Windows.Forms.Button bSymAdd;
        private System.Windows.Forms.Button bSymDelete;
        private System.Windows.Forms.TabPage tpMarkers;
        private LordaTia.MarkerLibraryUC markerLibraryUC1;
        private System.Windows.Forms.ListBox lbColorRamps;
        private System.Windows.Forms.ColorDialog colorDialog;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.RadioButton rbFillModeWireFrame;
        private System.Windows.Forms.RadioButton rbFillModeSolid;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button bBackgroundMinimapSelect;
        private System.Windows.Forms.Button bBackgroundSurfaceSelect;
        private System.Windows.Forms.Panel pBackgroundMinimap;
        private System.Windows.Forms.Panel pBackgroundSurface;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Preview objects for the list box, kept at the same positions as the arrays in ramps and
        /// the items of lbColorRamps. Each list box item is just its own position, which DrawItem
        /// uses to find its preview here.
        /// </summary>
        private System.Collections.Generic.List<ColorRamp> colorRamps = new List<ColorRamp>();
  /// <summary>
  /// The auto-simplify group is hidden by the designer, yet its controls are still loaded from and
  /// written back to Settings.
  /// </summary>
  private GroupBox groupBox3;
  private RadioButton rbSimplifyOn;
  private RadioButton rbSimplifyOff;
  private NumericUpDown nudSimplifyTo;
  private Label label4;
  private Label label3;
  private HelpProvider helpProvider;
        /// <summary>
        /// Working copy of Settings.Ramps in a new list, so additions and deletions here change
        /// nothing in Settings until OK copies them back.
        /// </summary>
        private System.Collections.Generic.List<Color[]> ramps = new List<Color[]>();
        public AppOptionsForm() {
            InitializeComponent();

            if (Settings.DXFillMode == Microsoft.DirectX.Direct3D.FillMode.Solid) {
                rbFillModeSolid.Checked = true;
            }
            else {
                rbFillModeWireFrame.Checked = true;
            }

            this.pBackgroundSurface.BackColor = Settings.DXSurfaceBackgroundColor;
            this.pBackgroundMinimap.BackColor = Settings.DXMinimapBackgroundColor;

            // Order is kept, so with three ramps the items added are 0, 1 and 2, each being Count
            // - 1 just after its preview is appended.
            this.ramps.AddRange(Settings.Ramps);
            foreach (Color[] ramp in ramps) {
                colorRamps.Add(new ColorRamp(ramp, 40));
                lbColorRamps.Items.Add(colorRamps.Count - 1);
            }

            rbSimplifyOn.Checked = Settings.AutoSimplifyLayers;
            rbSimplifyOff.Checked = !Settings.AutoSimplifyLayers;
            // NumericUpDown throws ArgumentOutOfRangeException if the stored value lies outside
            // the designer range of 1000 to 1000000.
            nudSimplifyTo.Value = Settings.AutoSimplifyLayersFaces;
        }

        private void bOK_Click(object sender, System.EventArgs e) {
            if (rbFillModeSolid.Checked) {
                Settings.DXFillMode = Microsoft.DirectX.Direct3D.FillMode.Solid;
            }
            else {
                Settings.DXFillMode = Microsoft.DirectX.Direct3D.FillMode.WireFrame;
            }
            Settings.DXSurfaceBackgroundColor = this.pBackgroundSurface.BackColor;
            Settings.DXMinimapBackgroundColor = this.pBackgroundMinimap.BackColor;

            // Settings.Ramps is emptied and refilled in place rather than replaced, so any
            // reference to that list sees the new ramps.
            Settings.Ramps.Clear();
            Settings.Ramps.AddRange(ramps);

            Settings.AutoSimplifyLayers = this.rbSimplifyOn.Checked;
            Settings.AutoSimplifyLayersFaces = Convert.ToInt32(this.nudSimplifyTo.Value);

            // Settings are saved before DialogResult OK closes the modal dialog.
            Settings.SaveConfiguration();
            this.DialogResult = DialogResult.OK;

        }

        private void bSymAdd_Click(object sender, EventArgs e) {
            using (EditRampForm frm = new EditRampForm()) {
                if (frm.ShowDialog() == DialogResult.OK) {
                    // Added only when the editor returns OK; the preview, the colour array and the
                    // list box item are appended together so their positions stay equal.
                    colorRamps.Add(new ColorRamp(frm.Ramp, 40));
                    ramps.Add(frm.Ramp);
                    lbColorRamps.Items.Add(colorRamps.Count - 1);
                }
            }
        }

        private void bSymDelete_Click(object sender, EventArgs e) {
            // The last ramp is always kept: new layers and classified symbologies take their
            // colours from Settings.Ramps.
            if (lbColorRamps.SelectedIndex < 0 || lbColorRamps.Items.Count <= 1) {
                return;
            }
            if (MessageBox.Show("Do you really want to delete the selected ramp?", "Delele Ramp", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes) {
                // The list box item is removed last, because removing it changes SelectedIndex,
                // which the two earlier RemoveAt calls still read.
                this.colorRamps.RemoveAt(lbColorRamps.SelectedIndex);
                this.ramps.RemoveAt(lbColorRamps.SelectedIndex);
                lbColorRamps.Items.RemoveAt(lbColorRamps.SelectedIndex);
            }

        }

        private void lbColorRamps_DrawItem(object sender, DrawItemEventArgs e) {
            e.DrawBackground();
            // An empty list with the focus is drawn with index -1, which names no ramp.
            if (e.Index == -1) {
                return;
            }
            // Shrinks the item by 2 pixels on each side, so with ItemHeight 24 the ramp image is
            // 20 pixels high and 4 pixels narrower than the item.
            Rectangle rampBounds = Rectangle.Inflate(e.Bounds, -2, -2);
            Bitmap img = colorRamps[e.Index].Paint(rampBounds.Width, rampBounds.Height);
            e.Graphics.DrawImage(img, rampBounds.Location);
            e.Graphics.DrawRectangle(Pens.Black, rampBounds);
            // A new bitmap is painted on every draw, so it is disposed as soon as it has been
            // copied onto the list box.
            img.Dispose();
            e.DrawFocusRectangle();
        }

        private void bBackgroundSurfaceSelect_Click(object sender, EventArgs e) {
            // The dialog starts at the panel's current colour; the panel holds the pending choice
            // that bOK_Click reads, and cancelling the dialog leaves it as it was.
            colorDialog.Color = this.pBackgroundSurface.BackColor;
            if (colorDialog.ShowDialog() == DialogResult.OK) {
                this.pBackgroundSurface.BackColor = colorDialog.Color;
            }
        }

        private void bBackgroundMinimapSelect_Click(object sender, EventArgs e) {
            colorDialog.Color = this.pBackgroundMinimap.BackColor;
            if (colorDialog.ShowDialog() == DialogResult.OK) {
                this.pBackgroundMinimap.BackColor = colorDialog.Color;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing ) {
            // Managed components are disposed only on explicit disposal, not from a finalizer.
            if( disposing ) {
                if (components != null) {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.bOK = new System.Windows.Forms.Button();
            this.bCancel = new System.Windows.Forms.Button();
            this.tabControl = new System.Windows.Forms.TabControl();
            this.tpGeneral = new System.Windows.Forms.TabPage();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.nudSimplifyTo = new System.Windows.Forms.NumericUpDown();
            this.rbSimplifyOn = new System.Windows.Forms.RadioButton();
            this.rbSimplifyOff = new System.Windows.Forms.RadioButton();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.pBackgroundMinimap = new System.Windows.Forms.Panel();
            this.pBackgroundSurface = new System.Windows.Forms.Panel();
            this.bBackgroundMinimapSelect = new System.Windows.Forms.Button();
            this.bBackgroundSurfaceSelect = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.rbFillModeWireFrame = new System.Windows.Forms.RadioButton();
            this.rbFillModeSolid = new System.Windows.Forms.RadioButton();
            this.tpSymbology = new System.Windows.Forms.TabPage();
            this.lbColorRamps = new System.Windows.Forms.ListBox();
            this.bSymDelete = new System.Windows.Forms.Button();
            this.bSymAdd = new System.Windows.Forms.Button();
            this.tpMarkers = new System.Windows.Forms.TabPage();
            this.markerLibraryUC1 = new LordaTia.MarkerLibraryUC();
            this.colorDialog = new System.Windows.Forms.ColorDialog();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.tabControl.SuspendLayout();
            this.tpGeneral.SuspendLayout();
            this.groupBox3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudSimplifyTo)).BeginInit();
            this.groupBox2.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.tpSymbology.SuspendLayout();
            this.tpMarkers.SuspendLayout();
            this.SuspendLayout();
            // 
            // bOK
            // 
            this.bOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bOK.Location = new System.Drawing.Point(271, 415);
            this.bOK.Name = "bOK";
            this.bOK.Size = new System.Drawing.Size(75, 23);
            this.bOK.TabIndex = 21;
            this.bOK.Text = "OK";
            this.bOK.UseVisualStyleBackColor = true;
            this.bOK.Click += new System.EventHandler(this.bOK_Click);
            // 
            // bCancel
            // 
            this.bCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.bCancel.Location = new System.Drawing.Point(352, 415);
            this.bCancel.Name = "bCancel";
            this.bCancel.Size = new System.Drawing.Size(75, 23);
            this.bCancel.TabIndex = 20;
            this.bCancel.Text = "Cancel";
            this.bCancel.UseVisualStyleBackColor = true;
            // 
            // tabControl
            // 
            this.tabControl.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tabControl.Controls.Add(this.tpGeneral);
            this.tabControl.Controls.Add(this.tpSymbology);
            this.tabControl.Controls.Add(this.tpMarkers);
            this.tabControl.Location = new System.Drawing.Point(12, 12);
            this.tabControl.Name = "tabControl";
            this.tabControl.SelectedIndex = 0;
            this.tabControl.Size = new System.Drawing.Size(415, 397);
            this.tabControl.TabIndex = 22;
            // 
            // tpGeneral
            // 
            this.tpGeneral.Controls.Add(this.groupBox3);
            this.tpGeneral.Controls.Add(this.groupBox2);
            this.tpGeneral.Controls.Add(this.groupBox1);
            this.tpGeneral.Location = new System.Drawing.Point(4, 22);
            this.tpGeneral.Name = "tpGeneral";
            this.tpGeneral.Padding = new System.Windows.Forms.Padding(3);
            this.tpGeneral.Size = new System.Drawing.Size(407, 371);
            this.tpGeneral.TabIndex = 0;
            this.tpGeneral.Text = "General";
            this.tpGeneral.UseVisualStyleBackColor = true;
            // 
            // groupBox3
            // 
            this.groupBox3.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox3.Controls.Add(this.label4);
            this.groupBox3.Controls.Add(this.label3);
            this.groupBox3.Controls.Add(this.nudSimplifyTo);
            this.groupBox3.Controls.Add(this.rbSimplifyOn);
            this.groupBox3.Controls.Add(this.rbSimplifyOff);
            this.groupBox3.Location = new System.Drawing.Point(6, 175);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(395, 99);
            this.groupBox3.TabIndex = 2;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "Auto-simplify ";
            this.groupBox3.Visible = false;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(316, 74);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(48, 13);
            this.label4.TabIndex = 4;
            this.label4.Text = "triangles";
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(6, 17);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(383, 29);
            this.label3.TabIndex = 3;
            this.label3.Text = "Layers can be simplified on loading to improve performance at the cost of reduced" +
                " level of detail, and slower loading times.";
            // 
            // nudSimplifyTo
            // 
            this.nudSimplifyTo.Increment = new decimal(new int[] {
            10000,
            0,
            0,
            0});
            this.nudSimplifyTo.Location = new System.Drawing.Point(227, 72);
            this.nudSimplifyTo.Maximum = new decimal(new int[] {
            1000000,
            0,
            0,
            0});
            this.nudSimplifyTo.Minimum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            this.nudSimplifyTo.Name = "nudSimplifyTo";
            this.nudSimplifyTo.Size = new System.Drawing.Size(83, 21);
            this.nudSimplifyTo.TabIndex = 2;
            this.nudSimplifyTo.Value = new decimal(new int[] {
            1000,
            0,
            0,
            0});
            // 
            // rbSimplifyOn
            // 
            this.rbSimplifyOn.AutoSize = true;
            this.rbSimplifyOn.Location = new System.Drawing.Point(9, 72);
            this.rbSimplifyOn.Name = "rbSimplifyOn";
            this.rbSimplifyOn.Size = new System.Drawing.Size(215, 17);
            this.rbSimplifyOn.TabIndex = 1;
            this.rbSimplifyOn.TabStop = true;
            this.rbSimplifyOn.Text = "Automatically simplify layers larger than";
            this.rbSimplifyOn.UseVisualStyleBackColor = true;
            // 
            // rbSimplifyOff
            // 
            this.rbSimplifyOff.AutoSize = true;
            this.rbSimplifyOff.Checked = true;
            this.rbSimplifyOff.Location = new System.Drawing.Point(9, 49);
            this.rbSimplifyOff.Name = "rbSimplifyOff";
            this.rbSimplifyOff.Size = new System.Drawing.Size(127, 17);
            this.rbSimplifyOff.TabIndex = 0;
            this.rbSimplifyOff.TabStop = true;
            this.rbSimplifyOff.Text = "Do not simplify layers";
            this.rbSimplifyOff.UseVisualStyleBackColor = true;
            // 
            // groupBox2
            // 
            this.groupBox2.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox2.Controls.Add(this.pBackgroundMinimap);
            this.groupBox2.Controls.Add(this.pBackgroundSurface);
            this.groupBox2.Controls.Add(this.bBackgroundMinimapSelect);
            this.groupBox2.Controls.Add(this.bBackgroundSurfaceSelect);
            this.groupBox2.Controls.Add(this.label2);
            this.groupBox2.Controls.Add(this.label1);
            this.groupBox2.Location = new System.Drawing.Point(6, 84);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(395, 85);
            this.groupBox2.TabIndex = 1;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Backgrounds";
            // 
            // pBackgroundMinimap
            // 
            this.pBackgroundMinimap.Location = new System.Drawing.Point(56, 49);
            this.pBackgroundMinimap.Name = "pBackgroundMinimap";
            this.pBackgroundMinimap.Size = new System.Drawing.Size(60, 23);
            this.pBackgroundMinimap.TabIndex = 6;
            // 
            // pBackgroundSurface
            // 
            this.pBackgroundSurface.Location = new System.Drawing.Point(56, 20);
            this.pBackgroundSurface.Name = "pBackgroundSurface";
            this.pBackgroundSurface.Size = new System.Drawing.Size(60, 23);
            this.pBackgroundSurface.TabIndex = 5;
            // 
            // bBackgroundMinimapSelect
            // 
            this.bBackgroundMinimapSelect.Location = new System.Drawing.Point(122, 49);
            this.bBackgroundMinimapSelect.Name = "bBackgroundMinimapSelect";
            this.bBackgroundMinimapSelect.Size = new System.Drawing.Size(75, 23);
            this.bBackgroundMinimapSelect.TabIndex = 4;
            this.bBackgroundMinimapSelect.Text = "Select...";
            this.bBackgroundMinimapSelect.UseVisualStyleBackColor = true;
            this.bBackgroundMinimapSelect.Click += new System.EventHandler(this.bBackgroundMinimapSelect_Click);
            // 
            // bBackgroundSurfaceSelect
            // 
            this.bBackgroundSurfaceSelect.Location = new System.Drawing.Point(122, 20);
            this.bBackgroundSurfaceSelect.Name = "bBackgroundSurfaceSelect";
            this.bBackgroundSurfaceSelect.Size = new System.Drawing.Size(75, 23);
            this.bBackgroundSurfaceSelect.TabIndex = 3;
            this.bBackgroundSurfaceSelect.Text = "Select...";
            this.bBackgroundSurfaceSelect.UseVisualStyleBackColor = true;
            this.bBackgroundSurfaceSelect.Click += new System.EventHandler(this.bBackgroundSurfaceSelect_Click);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(6, 54);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(45, 13);
            this.label2.TabIndex = 2;
            this.label2.Text = "Minimap";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(6, 25);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(44, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Surface";
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBox1.Controls.Add(this.rbFillModeWireFrame);
            this.groupBox1.Controls.Add(this.rbFillModeSolid);
            this.groupBox1.Location = new System.Drawing.Point(6, 6);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(395, 72);
            this.groupBox1.TabIndex = 0;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Fill mode";
            // 
            // rbFillModeWireFrame
            // 
            this.rbFillModeWireFrame.AutoSize = true;
            this.rbFillModeWireFrame.Location = new System.Drawing.Point(9, 43);
            this.rbFillModeWireFrame.Name = "rbFillModeWireFrame";
            this.rbFillModeWireFrame.Size = new System.Drawing.Size(78, 17);
            this.rbFillModeWireFrame.TabIndex = 1;
            this.rbFillModeWireFrame.TabStop = true;
            this.rbFillModeWireFrame.Text = "Wire frame";
            this.rbFillModeWireFrame.UseVisualStyleBackColor = true;
            // 
            // rbFillModeSolid
            // 
            this.rbFillModeSolid.AutoSize = true;
            this.rbFillModeSolid.Checked = true;
            this.rbFillModeSolid.Location = new System.Drawing.Point(9, 20);
            this.rbFillModeSolid.Name = "rbFillModeSolid";
            this.rbFillModeSolid.Size = new System.Drawing.Size(47, 17);
            this.rbFillModeSolid.TabIndex = 0;
            this.rbFillModeSolid.TabStop = true;
            this.rbFillModeSolid.Text = "Solid";
            this.rbFillModeSolid.UseVisualStyleBackColor = true;
            // 
            // tpSymbology
            // 
            this.tpSymbology.Controls.Add(this.lbColorRamps);
            this.tpSymbology.Controls.Add(this.bSymDelete);
            this.tpSymbology.Controls.Add(this.bSymAdd);
            this.helpProvider.SetHelpKeyword(this.tpSymbology, "Ramps.html");
            this.helpProvider.SetHelpNavigator(this.tpSymbology, System.Windows.Forms.HelpNavigator.Topic);
            this.tpSymbology.Location = new System.Drawing.Point(4, 22);
            this.tpSymbology.Name = "tpSymbology";
            this.tpSymbology.Padding = new System.Windows.Forms.Padding(3);
            this.helpProvider.SetShowHelp(this.tpSymbology, true);
            this.tpSymbology.Size = new System.Drawing.Size(407, 371);
            this.tpSymbology.TabIndex = 1;
            this.tpSymbology.Text = "Ramps";
            this.tpSymbology.UseVisualStyleBackColor = true;
            // 
            // lbColorRamps
            // 
            this.lbColorRamps.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lbColorRamps.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
            this.lbColorRamps.FormattingEnabled = true;
            this.lbColorRamps.ItemHeight = 24;
            this.lbColorRamps.Location = new System.Drawing.Point(6, 6);
            this.lbColorRamps.Name = "lbColorRamps";
            this.lbColorRamps.Size = new System.Drawing.Size(395, 316);
            this.lbColorRamps.TabIndex = 6;
            this.lbColorRamps.DrawItem += new System.Windows.Forms.DrawItemEventHandler(this.lbColorRamps_DrawItem);
            // 
            // bSymDelete
            // 
            this.bSymDelete.Location = new System.Drawing.Point(97, 342);
            this.bSymDelete.Name = "bSymDelete";
            this.bSymDelete.Size = new System.Drawing.Size(86, 23);
            this.bSymDelete.TabIndex = 4;
            this.bSymDelete.Text = "Delete";
            this.bSymDelete.UseVisualStyleBackColor = true;
            this.bSymDelete.Click += new System.EventHandler(this.bSymDelete_Click);
            // 
            // bSymAdd
            // 
            this.bSymAdd.Location = new System.Drawing.Point(5, 341);
            this.bSymAdd.Name = "bSymAdd";
            this.bSymAdd.Size = new System.Drawing.Size(86, 23);
            this.bSymAdd.TabIndex = 1;
            this.bSymAdd.Text = "Add";
            this.bSymAdd.UseVisualStyleBackColor = true;
            this.bSymAdd.Click += new System.EventHandler(this.bSymAdd_Click);
            // 
            // tpMarkers
            // 
            this.tpMarkers.Controls.Add(this.markerLibraryUC1);
            this.helpProvider.SetHelpKeyword(this.tpMarkers, "Point_Markers.html");
            this.helpProvider.SetHelpNavigator(this.tpMarkers, System.Windows.Forms.HelpNavigator.Topic);
            this.tpMarkers.Location = new System.Drawing.Point(4, 22);
            this.tpMarkers.Name = "tpMarkers";
            this.tpMarkers.Padding = new System.Windows.Forms.Padding(3);
            this.helpProvider.SetShowHelp(this.tpMarkers, true);
            this.tpMarkers.Size = new System.Drawing.Size(407, 371);
            this.tpMarkers.TabIndex = 2;
            this.tpMarkers.Text = "Point Markers";
            this.tpMarkers.UseVisualStyleBackColor = true;
            // 
            // markerLibraryUC1
            // 
            this.markerLibraryUC1.Location = new System.Drawing.Point(3, 6);
            this.markerLibraryUC1.MultiSelect = true;
            this.markerLibraryUC1.Name = "markerLibraryUC1";
            this.markerLibraryUC1.SelectedIndex = -1;
            this.markerLibraryUC1.Size = new System.Drawing.Size(401, 358);
            this.markerLibraryUC1.TabIndex = 0;
            // 
            // colorDialog
            // 
            this.colorDialog.AnyColor = true;
            this.colorDialog.FullOpen = true;
            // 
            // helpProvider
            // 
            this.helpProvider.HelpNamespace = "FenlaNia.chm";
            // 
            // AppOptionsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(439, 450);
            this.Controls.Add(this.tabControl);
            this.Controls.Add(this.bOK);
            this.Controls.Add(this.bCancel);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.helpProvider.SetHelpKeyword(this, "JALNETRA/JALNETRA_Configure.htm");
            this.helpProvider.SetHelpNavigator(this, System.Windows.Forms.HelpNavigator.Topic);
            this.Name = "AppOptionsForm";
            this.helpProvider.SetShowHelp(this, true);
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Options";
            this.tabControl.ResumeLayout(false);
            this.tpGeneral.ResumeLayout(false);
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudSimplifyTo)).EndInit();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.tpSymbology.ResumeLayout(false);
            this.tpMarkers.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
