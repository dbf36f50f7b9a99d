/*
 * Lets the user lay out a route on a map bitmap, either by clicking points or by importing the
 * first polyline of a shapefile, and then drives the main form's observer along it. Each
 * checkpoint is kept at the same index in three collections: map pixel points, space vertices and
 * list view rows, and the add, delete and import handlers keep these in step. While running, a 40
 * ms move timer either applies queued heading steps or moves forward until the next checkpoint is
 * reached, then snaps to it and aims at the one after. Start/Pause toggles the timers. Stop resets
 * every piece of journey state and is also called on user close, on the last checkpoint and after
 * a refused recording. The Rec movie button opens the AVI file and back buffer before it starts
 * the journey; a second timer then grabs frames.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ET.ShapeFile;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
using AviFile;
using System.Drawing.Drawing2D;
using Point = System.Drawing.Point;
using Font = System.Drawing.Font;
namespace LordaTia
{
    public class JourneyForm : System.Windows.Forms.Form
    {
        #region Internal structures

        /// <summary>
        /// A checkpoint in space coordinates. OriginalZ keeps the height given at construction, so
        /// imported heights survive when Start overwrites Z with the Fly height or with imported
        /// height plus offset.
        /// </summary>
        struct Vertex
        {
            public float X;
            public float Y;
            public float Z;
            public float OriginalZ;

            public Vertex(float x, float y, float z)
            {
                X = x;
                Y = y;
                Z = z;
                OriginalZ = z;
            }

            public Microsoft.DirectX.Vector3 ToVector3()
            {
                return new Microsoft.DirectX.Vector3(X, Y, Z);
            }
        }
        #endregion

        #region Fields

        /// <summary>
        /// Ground distance, in space units, below which the observer counts as having reached the
        /// next checkpoint.
        /// </summary>
        private const float distanceEpsilon = 10.0f;

        /// <summary>
        /// Drawn in the map's top-left corner while a movie is being recorded.
        /// </summary>
        private const string RecordingLabel = "Recoding video.  Performance is reduced.";
            
        private MainForm mainForm;
        private Bitmap map;
        /// <summary>
        /// Pixel positions in pbMap, used only for drawing; index i matches vectorCheckpoints[i]
        /// and list view row i.
        /// </summary>
        private List<Point> mapCheckpoints;
        /// <summary>
        /// Space positions that the observer actually travels to; Z is filled in at Start according
        /// to the selected height mode.
        /// </summary>
        private List<Vertex> vectorCheckpoints;
        /// <summary>
        /// Set by a successful import; it blocks adding points by clicking and keeps Delete last
        /// disabled, so an imported route can only be cleared as a whole.
        /// </summary>
        private bool dataImported;

        /// <summary>
        /// True only while the move timer runs; a paused journey has running false but inJourney
        /// true.
        /// </summary>
        private bool running;
        /// <summary>
        /// Stays true from the first Start until Stop, so a paused journey keeps its list view
        /// icons.
        /// </summary>
        private bool inJourney;

        private bool recordingMovie;

        private bool turning;
        /// <summary>
        /// Heading values that timerMove_Tick applies one per tick; turningIndex starts at -1
        /// because the tick increments it before use.
        /// </summary>
        private float[] turningSteps;
        private int turningIndex = -1;

        /// <summary>
        /// Non-null only while recording resources are open; Stop tests it to decide whether to
        /// release the buffer and close the AVI file.
        /// </summary>
        private Microsoft.DirectX.Direct3D.Surface backbuffer;
        private AviManager aviMan;
        /// <summary>
        /// Created on the first video tick, because the stream is built from its first frame.
        /// </summary>
        private VideoStream vidStream;

        /// <summary>
        /// -1 before the first tick of a journey; afterwards it is the index of the last checkpoint
        /// reached, and index + 1 is the current target.
        /// </summary>
        private int currentCheckpointIndex = -1;
        /// <summary>
        /// Previous tick's ground distance to the target; a larger new distance means the observer
        /// overshot the target.
        /// </summary>
        private float lastDistanceToNextCheckpoint = float.MaxValue;

        /// <summary>
        /// Colours cycled one step per video tick to make the recording message pulse;
        /// RecordingLabelGradientPosition must stay below RecordingLabelGradientLength.
        /// </summary>
        private Color[] RecordingLabelGradient;
        private int RecordingLabelGradientLength = 20;
        private int RecordingLabelGradientPosition;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.ListView lvCheckpoints;
        private System.Windows.Forms.Button bStartPause;
        private System.Windows.Forms.Button bDeleteLast;
        private System.Windows.Forms.Button bDeleteAll;
        private PaintBox pbMap;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader chPosition;
        private System.Windows.Forms.Timer timerMove;
        private System.Windows.Forms.Button bStop;
        private System.Windows.Forms.Panel pOptions;
        private System.Windows.Forms.RadioButton rbUseImported;
        private System.Windows.Forms.NumericUpDown nudOffsetHeight;
        private System.Windows.Forms.Label lOffsetHeight;
        private System.Windows.Forms.RadioButton rbFly;
        private System.Windows.Forms.RadioButton rbWalk;
        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Button bImport;
        private System.Windows.Forms.OpenFileDialog ofdShapefile;
        private System.Windows.Forms.Button bRecMovie;
        private System.Windows.Forms.SaveFileDialog sfdMovie;
        private System.Windows.Forms.Timer timerVideo;

        #endregion

        #region Constructors and destructors

        /// <summary>
        /// mainForm must be assigned before rbWalkFly_Click runs, because the Fly branch reads
        /// mainForm.SurfaceMaxZ to set the default height.
        /// </summary>
        public JourneyForm(MainForm mainForm)
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();

            this.mainForm = mainForm;
            mapCheckpoints = new List<Point>();
            vectorCheckpoints = new List<Vertex>();

            // Called directly with null arguments to load the label, range and value of the option
            // checked in the designer, which is Fly.
            rbWalkFly_Click(null, null);
            this.ofdShapefile.InitialDirectory = Settings.DefaultFolderProjects;
            this.sfdMovie.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);

            // Overrides the designer's 400 ms, so a frame is grabbed about every 320 ms.
            this.timerVideo.Interval = 320;

            // Builds 20 colours running black to red to black, one for each value of the gradient
            // position.
            this.RecordingLabelGradient = Toolbox.CreateGradient(new System.Drawing.Color[]
                {
                    System.Drawing.Color.Black,
                    System.Drawing.Color.Red,
                    System.Drawing.Color.Black
                }, this.RecordingLabelGradientLength);

        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
      
        #endregion

        #region Windows Form Designer generated code

        /// <summary>
        /// Designer-built layout; beyond placing controls it wires the buttons, the map box, the
        /// radio buttons and both timers to the handlers below and sets the move timer to 40 ms.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(JourneyForm));
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.lvCheckpoints = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.chPosition = new System.Windows.Forms.ColumnHeader();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.bStartPause = new System.Windows.Forms.Button();
            this.bDeleteLast = new System.Windows.Forms.Button();
            this.bDeleteAll = new System.Windows.Forms.Button();
            this.timerMove = new System.Windows.Forms.Timer(this.components);
            this.bStop = new System.Windows.Forms.Button();
            this.pOptions = new System.Windows.Forms.Panel();
            this.rbUseImported = new System.Windows.Forms.RadioButton();
            this.nudOffsetHeight = new System.Windows.Forms.NumericUpDown();
            this.lOffsetHeight = new System.Windows.Forms.Label();
            this.rbFly = new System.Windows.Forms.RadioButton();
            this.rbWalk = new System.Windows.Forms.RadioButton();
            this.label3 = new System.Windows.Forms.Label();
            this.bImport = new System.Windows.Forms.Button();
            this.pbMap = new PaintBox();
            this.ofdShapefile = new System.Windows.Forms.OpenFileDialog();
            this.bRecMovie = new System.Windows.Forms.Button();
            this.sfdMovie = new System.Windows.Forms.SaveFileDialog();
            this.timerVideo = new System.Windows.Forms.Timer(this.components);
            this.pOptions.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudOffsetHeight)).BeginInit();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(9, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(168, 13);
            this.label1.TabIndex = 22;
            this.label1.Text = "Map - left click to add checkpoints";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(9, 259);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(65, 13);
            this.label2.TabIndex = 23;
            this.label2.Text = "Checkpoints";
            // 
            // lvCheckpoints
            // 
            this.lvCheckpoints.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.chPosition});
            this.lvCheckpoints.FullRowSelect = true;
            this.lvCheckpoints.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.lvCheckpoints.HideSelection = false;
            this.lvCheckpoints.Location = new System.Drawing.Point(12, 275);
            this.lvCheckpoints.MultiSelect = false;
            this.lvCheckpoints.Name = "lvCheckpoints";
            this.lvCheckpoints.Size = new System.Drawing.Size(231, 202);
            this.lvCheckpoints.SmallImageList = this.imageList;
            this.lvCheckpoints.TabIndex = 24;
            this.lvCheckpoints.UseCompatibleStateImageBehavior = false;
            this.lvCheckpoints.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "N.";
            this.columnHeader1.Width = 50;
            // 
            // chPosition
            // 
            this.chPosition.Text = "Position";
            this.chPosition.Width = 150;
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName(0, "tick-16x16.png");
            this.imageList.Images.SetKeyName(1, "right-16x16.png");
            // 
            // bStartPause
            // 
            this.bStartPause.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bStartPause.Location = new System.Drawing.Point(91, 631);
            this.bStartPause.Name = "bStartPause";
            this.bStartPause.Size = new System.Drawing.Size(75, 23);
            this.bStartPause.TabIndex = 25;
            this.bStartPause.Text = "Start";
            this.bStartPause.UseVisualStyleBackColor = true;
            this.bStartPause.Click += new System.EventHandler(this.bStartPause_Click);
            // 
            // bDeleteLast
            // 
            this.bDeleteLast.Location = new System.Drawing.Point(12, 483);
            this.bDeleteLast.Name = "bDeleteLast";
            this.bDeleteLast.Size = new System.Drawing.Size(71, 23);
            this.bDeleteLast.TabIndex = 28;
            this.bDeleteLast.Text = "Delete last";
            this.bDeleteLast.UseVisualStyleBackColor = true;
            this.bDeleteLast.Click += new System.EventHandler(this.bDeleteLast_Click);
            // 
            // bDeleteAll
            // 
            this.bDeleteAll.Location = new System.Drawing.Point(89, 483);
            this.bDeleteAll.Name = "bDeleteAll";
            this.bDeleteAll.Size = new System.Drawing.Size(71, 23);
            this.bDeleteAll.TabIndex = 29;
            this.bDeleteAll.Text = "Delete all";
            this.bDeleteAll.UseVisualStyleBackColor = true;
            this.bDeleteAll.Click += new System.EventHandler(this.bDeleteAll_Click);
            // 
            // timerMove
            // 
            this.timerMove.Interval = 40;
            this.timerMove.Tick += new System.EventHandler(this.timerMove_Tick);
            // 
            // bStop
            // 
            this.bStop.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bStop.Location = new System.Drawing.Point(172, 631);
            this.bStop.Name = "bStop";
            this.bStop.Size = new System.Drawing.Size(75, 23);
            this.bStop.TabIndex = 36;
            this.bStop.Text = "Stop";
            this.bStop.UseVisualStyleBackColor = true;
            this.bStop.Click += new System.EventHandler(this.bStop_Click);
            // 
            // pOptions
            // 
            this.pOptions.Controls.Add(this.rbUseImported);
            this.pOptions.Controls.Add(this.nudOffsetHeight);
            this.pOptions.Controls.Add(this.lOffsetHeight);
            this.pOptions.Controls.Add(this.rbFly);
            this.pOptions.Controls.Add(this.rbWalk);
            this.pOptions.Location = new System.Drawing.Point(12, 529);
            this.pOptions.Name = "pOptions";
            this.pOptions.Size = new System.Drawing.Size(231, 96);
            this.pOptions.TabIndex = 37;
            // 
            // rbUseImported
            // 
            this.rbUseImported.AutoSize = true;
            this.rbUseImported.Enabled = false;
            this.rbUseImported.Location = new System.Drawing.Point(3, 3);
            this.rbUseImported.Name = "rbUseImported";
            this.rbUseImported.Size = new System.Drawing.Size(126, 17);
            this.rbUseImported.TabIndex = 40;
            this.rbUseImported.Text = "Use imported heights";
            this.rbUseImported.UseVisualStyleBackColor = true;
            this.rbUseImported.Click += new System.EventHandler(this.rbWalkFly_Click);
            // 
            // nudOffsetHeight
            // 
            this.nudOffsetHeight.Location = new System.Drawing.Point(44, 72);
            this.nudOffsetHeight.Name = "nudOffsetHeight";
            this.nudOffsetHeight.Size = new System.Drawing.Size(91, 21);
            this.nudOffsetHeight.TabIndex = 39;
            // 
            // lOffsetHeight
            // 
            this.lOffsetHeight.AutoSize = true;
            this.lOffsetHeight.Location = new System.Drawing.Point(3, 74);
            this.lOffsetHeight.Name = "lOffsetHeight";
            this.lOffsetHeight.Size = new System.Drawing.Size(35, 13);
            this.lOffsetHeight.TabIndex = 38;
            this.lOffsetHeight.Text = "label4";
            // 
            // rbFly
            // 
            this.rbFly.AutoSize = true;
            this.rbFly.Checked = true;
            this.rbFly.Location = new System.Drawing.Point(3, 49);
            this.rbFly.Name = "rbFly";
            this.rbFly.Size = new System.Drawing.Size(39, 17);
            this.rbFly.TabIndex = 37;
            this.rbFly.TabStop = true;
            this.rbFly.Text = "Fly";
            this.rbFly.UseVisualStyleBackColor = true;
            this.rbFly.Click += new System.EventHandler(this.rbWalkFly_Click);
            // 
            // rbWalk
            // 
            this.rbWalk.AutoSize = true;
            this.rbWalk.Location = new System.Drawing.Point(3, 26);
            this.rbWalk.Name = "rbWalk";
            this.rbWalk.Size = new System.Drawing.Size(48, 17);
            this.rbWalk.TabIndex = 36;
            this.rbWalk.Text = "Walk";
            this.rbWalk.UseVisualStyleBackColor = true;
            this.rbWalk.Click += new System.EventHandler(this.rbWalkFly_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(12, 513);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(44, 13);
            this.label3.TabIndex = 38;
            this.label3.Text = "Options";
            // 
            // bImport
            // 
            this.bImport.Location = new System.Drawing.Point(166, 483);
            this.bImport.Name = "bImport";
            this.bImport.Size = new System.Drawing.Size(71, 23);
            this.bImport.TabIndex = 39;
            this.bImport.Text = "Import";
            this.bImport.UseVisualStyleBackColor = true;
            this.bImport.Click += new System.EventHandler(this.bImport_Click);
            // 
            // pbMap
            // 
            this.pbMap.BackColor = System.Drawing.Color.Black;
            this.pbMap.Location = new System.Drawing.Point(12, 25);
            this.pbMap.Name = "pbMap";
            this.pbMap.Size = new System.Drawing.Size(231, 231);
            this.pbMap.TabIndex = 30;
            this.pbMap.Paint += new System.Windows.Forms.PaintEventHandler(this.pMap_Paint);
            this.pbMap.MouseClick += new System.Windows.Forms.MouseEventHandler(this.pMap_MouseClick);
            // 
            // ofdShapefile
            // 
            this.ofdShapefile.Filter = "Shape|*.shp";
            // 
            // bRecMovie
            // 
            this.bRecMovie.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.bRecMovie.Location = new System.Drawing.Point(12, 631);
            this.bRecMovie.Name = "bRecMovie";
            this.bRecMovie.Size = new System.Drawing.Size(75, 23);
            this.bRecMovie.TabIndex = 40;
            this.bRecMovie.Text = "Rec movie";
            this.bRecMovie.UseVisualStyleBackColor = true;
            this.bRecMovie.Click += new System.EventHandler(this.bRecMovie_Click);
            // 
            // sfdMovie
            // 
            this.sfdMovie.DefaultExt = "avi";
            this.sfdMovie.Filter = "AVI files|*.avi|All files|*.*";
            // 
            // timerVideo
            // 
            this.timerVideo.Interval = 400;
            this.timerVideo.Tick += new System.EventHandler(this.timerVideo_Tick);
            // 
            // JourneyForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(259, 666);
            this.Controls.Add(this.bRecMovie);
            this.Controls.Add(this.bImport);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.pOptions);
            this.Controls.Add(this.bStop);
            this.Controls.Add(this.pbMap);
            this.Controls.Add(this.bDeleteAll);
            this.Controls.Add(this.bDeleteLast);
            this.Controls.Add(this.bStartPause);
            this.Controls.Add(this.lvCheckpoints);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "JourneyForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "Journey";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.JourneyForm_FormClosing);
            this.pOptions.ResumeLayout(false);
            this.pOptions.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nudOffsetHeight)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        #region Methods

        /// <summary>
        /// A new map discards every checkpoint, since the stored pixel points belong to the
        /// previous bitmap, and re-enables manual editing.
        /// </summary>
        public void SetMap(Bitmap map)
        {
            this.map = map;
            this.mapCheckpoints.Clear();
            this.vectorCheckpoints.Clear();
            this.lvCheckpoints.Items.Clear();
            this.dataImported = false;
            this.bDeleteLast.Enabled = true;
            this.rbUseImported.Enabled = false;
            // As in Delete all, Fly replaces the imported heights mode that has no route left.
            if (this.rbUseImported.Checked) this.rbFly.PerformClick();
        }

        /// <summary>
        /// Draws the map scaled to the box, then the route. While moving, the reached part is
        /// silver and the rest white, with the observer drawn at its projected position.
        /// </summary>
        private void pMap_Paint(object sender, PaintEventArgs e)
        {
            //Draw map
            if (map == null)
            {
                e.Graphics.FillRectangle(Brushes.Black, pbMap.ClientRectangle);
                return;
            }
            
            // Checkpoint pixels are stored relative to the box, so the map is stretched to its
            // full size for them to line up.
            e.Graphics.DrawImage(map, 0, 0, this.pbMap.Width, this.pbMap.Height);

            e.Graphics.SmoothingMode = SmoothingMode.HighQuality;

            // Until the first tick reaches checkpoint 0 there is no passed segment to draw (DrawLines
            // needs two points), so the route is drawn as when stopped.
            if (!running || currentCheckpointIndex < 0)
            {
                //Draw checkpoints
                if (mapCheckpoints.Count > 1)
                {
                    e.Graphics.DrawLines(Pens.White, mapCheckpoints.ToArray());
                }

                for (int i = 0; i < mapCheckpoints.Count; i++)
                {
                    Point p = mapCheckpoints[i];
                    // Each marker is a 6 px dot centred on the point (p - 3 to p + 3) drawn over
                    // an 8 px dark grey ring (p - 4 to p + 4).
                    float x = p.X - 3;
                    float y = p.Y - 3;
                    e.Graphics.FillEllipse(Brushes.DarkGray, x - 1, y - 1, 8, 8);

                    if (i == 0)
                    {
                        e.Graphics.FillEllipse(Brushes.LightGreen, x, y, 6, 6);
                    }
                    else if (i == mapCheckpoints.Count - 1)
                    {
                        e.Graphics.FillEllipse(Brushes.Red, x, y, 6, 6);
                    }
                    else
                    {
                        e.Graphics.FillEllipse(Brushes.Yellow, x, y, 6, 6);
                    }
                }
            }
            else
            {
                // Splits the route at the observer. With 5 checkpoints and currentCheckpointIndex
                // 1, passed holds cp0, cp1 and the observer (3 points), and next holds the
                // observer, cp2, cp3 and cp4 (4 points). The last checkpoint triggers Stop, so
                // next always has at least two points.
                Point[] passed = new Point[currentCheckpointIndex + 2];
                mapCheckpoints.CopyTo(0, passed, 0, currentCheckpointIndex + 1);
                // The observer's space position is projected back to map pixels so both polylines
                // meet where the observer is.
                passed[passed.Length - 1] = mainForm.SpaceToMap(mainForm.SpacePosition.X, mainForm.SpacePosition.Y);
                Point[] next = new Point[mapCheckpoints.Count - currentCheckpointIndex];
                mapCheckpoints.CopyTo(currentCheckpointIndex + 1, next, 1, mapCheckpoints.Count - currentCheckpointIndex - 1);
                next[0] = passed[passed.Length - 1];

                //Draw checkpoints
                e.Graphics.DrawLines(Pens.Silver, passed);
                e.Graphics.DrawLines(Pens.White, next);

                for (int i = 0; i < mapCheckpoints.Count; i++)
                {
                    Point p = mapCheckpoints[i];
                    float x = p.X - 3;
                    float y = p.Y - 3;
                    e.Graphics.FillEllipse(Brushes.DarkGray, x - 1, y - 1, 8, 8);

                    // Reached checkpoints turn grey; the start no longer gets green here, since
                    // that colour now marks the observer.
                    if (i <= currentCheckpointIndex)
                    {
                        e.Graphics.FillEllipse(Brushes.Gray, x, y, 6, 6);
                    }
                    else if (i == mapCheckpoints.Count - 1)
                    {
                        e.Graphics.FillEllipse(Brushes.Red, x, y, 6, 6);
                    }
                    else
                    {
                        e.Graphics.FillEllipse(Brushes.Yellow, x, y, 6, 6);
                    }
                }

                //Draw observer            
                Point cPosition = passed[passed.Length - 1];
                float cx = cPosition.X - 3;
                float cy = cPosition.Y - 3;
                e.Graphics.FillEllipse(Brushes.DarkGreen, cx - 1, cy - 1, 8, 8);
                e.Graphics.FillEllipse(Brushes.LightGreen, cx, cy, 6, 6);


                //Draw recording message
                if(this.recordingMovie)
                {

                    // The text colour comes from the gradient position advanced by
                    // timerVideo_Tick. The message only appears in this running branch, so it is
                    // hidden while the journey is paused.
                    using(var font = new Font(this.Font,FontStyle.Bold))
                        using(var brush = new SolidBrush(this.RecordingLabelGradient[this.RecordingLabelGradientPosition]))
                            e.Graphics.DrawString(
                                RecordingLabel,
                                font,
                                brush ,
                                0,
                                0);
                    
                    
                }
                
            }

        }

        /// <summary>
        /// Only a user close runs Stop and releases the Journey tool; other close reasons leave
        /// journey state as it is.
        /// </summary>
        private void JourneyForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                bStop.PerformClick();

                if (mainForm.ActiveTool == MainForm.Tools.Journey)
                {
                    mainForm.SetActiveTool(MainForm.Tools.None);
                }

            }
        }

        /// <summary>
        /// Converts a clicked pixel to space coordinates with Z 0; the real height is assigned when
        /// the journey starts.
        /// </summary>
        private void AddCheckPointAsVector(Point mapCheckpoint)
        {
            PointF coords = mainForm.MapToSpace(mapCheckpoint.X, mapCheckpoint.Y);
            vectorCheckpoints.Add(new Vertex(coords.X, coords.Y, 0));                 
        }

        /// <summary>
        /// Add index check point to list view only
        /// </summary>
        /// <param name="index"></param>
        private void AddCheckPointToListView(int index)
        {
            // vectorCheckpoints[index] must already exist. The row shows a 1-based number and the
            // space position rounded to whole units, for example "3" and "1250 x 784".
            ListViewItem item = new ListViewItem();
            Vertex VectorCheckpoint = vectorCheckpoints[index];
            item.Text = (index + 1).ToString();            
            item.SubItems.Add(VectorCheckpoint.X.ToString("F0") + " x " +
                              VectorCheckpoint.Y.ToString("F0"));
            lvCheckpoints.Items.Add(item);
        }

        private void pMap_MouseClick(object sender, MouseEventArgs e)
        {
            // Clicks are ignored without a map or when the route came from an import.
            if (e.Button == MouseButtons.Left && map != null && !this.dataImported)
            {                
                mapCheckpoints.Add(new Point(e.X, e.Y));
                int index = mapCheckpoints.Count - 1;
                // The vertex is added before the list row because AddCheckPointToListView reads it
                // from vectorCheckpoints.
                AddCheckPointAsVector(mapCheckpoints[index]);
                AddCheckPointToListView(index);
                pbMap.Refresh();

            }
        }

        private void bDeleteLast_Click(object sender, EventArgs e)
        {
            // Removes the last entry from all three collections together so their indexes stay
            // matched.
            if (mapCheckpoints.Count > 0)
            {
                mapCheckpoints.RemoveAt(mapCheckpoints.Count - 1);
                lvCheckpoints.Items.RemoveAt(lvCheckpoints.Items.Count - 1);
                vectorCheckpoints.RemoveAt(vectorCheckpoints.Count - 1);                
                pbMap.Refresh();
            }
        }

        private void bDeleteAll_Click(object sender, EventArgs e)
        {
            mapCheckpoints.Clear();
            lvCheckpoints.Items.Clear();
            vectorCheckpoints.Clear();            
            pbMap.Refresh();
            // With no route left, the imported heights option can no longer apply.
            this.rbUseImported.Enabled = false;
            // A click, not Checked, also loads Fly's label, range and default height.
            if (this.rbUseImported.Checked) this.rbFly.PerformClick();
            // Clearing an imported route restores manual editing.
            this.bDeleteLast.Enabled = true;
            this.dataImported = false;

        }

        /// <summary>
        /// Marks reached rows with image 0 and the current target with image 1 in bold. With
        /// currentCheckpointIndex 1, rows 0 and 1 get the tick and row 2 the arrow. Outside a
        /// journey all icons are cleared.
        /// </summary>
        private void SetActiveCheckPointInListView()
        {
            foreach (ListViewItem item in lvCheckpoints.Items)
            {
                // Every row is reset to regular first so the previous target does not stay bold.
                item.Font = new Font(item.Font, FontStyle.Regular);
                if (inJourney)
                {
                    if (item.Index <= currentCheckpointIndex)
                    {
                        item.ImageIndex = 0;
                    }
                    else if (item.Index == currentCheckpointIndex + 1)
                    {
                        item.ImageIndex = 1;
                        item.Font = new Font(item.Font, FontStyle.Bold);
                    }
                    else
                    {
                        item.ImageIndex = -1;
                    }
                }
                else
                {
                    item.ImageIndex = -1;
                }
            }

            lvCheckpoints.Refresh();

        }

        /// <summary>
        /// Sets the label and spinner range for the selected height mode. Minimum and Maximum are
        /// set before Value so the new value falls inside the range.
        /// </summary>
        private void rbWalkFly_Click(object sender, EventArgs e)
        {
            if (rbWalk.Checked)
            {
                lOffsetHeight.Text = "Offset";
                nudOffsetHeight.Minimum = 4;
                nudOffsetHeight.Maximum = 100;
                // Walk defaults to an offset of 5, one above its minimum of 4.
                nudOffsetHeight.Value = nudOffsetHeight.Minimum + 1;
            }
            else if (rbFly.Checked)
            {
                lOffsetHeight.Text = "Height";
                nudOffsetHeight.Minimum = 0;
                nudOffsetHeight.Maximum = 100000;
                // Fly defaults to 10% above the highest surface point, for example 220 for a
                // SurfaceMaxZ of 200.
                nudOffsetHeight.Value = Convert.ToDecimal(mainForm.SurfaceMaxZ * 1.1f);
            }
            else //rbImported
            {
                lOffsetHeight.Text = "Offset";
                nudOffsetHeight.Minimum = 0;
                nudOffsetHeight.Maximum = 100000;
                nudOffsetHeight.Value = 0;
            }
        }
        
        /// <summary>
        /// Places the observer on a checkpoint and, unless it is the last one, aims it at the next
        /// one. Pitch is applied at once; heading is applied at once only at the start.
        /// </summary>
        private void MoveObserverToCheckpoint(int index)
        {
            mainForm.SetObserverPosition(vectorCheckpoints[index].ToVector3());
            mainForm.MoveAround(MainForm.Movements.Forward, 0);

            //Orient toward next checkpoint if it exits
            if (index < vectorCheckpoints.Count-1)
            {
                float headingAngle, pitchAngle;
                Vector3 angles = new Vector3(0, 0, 0);
                Toolbox.TurnToTarget(vectorCheckpoints[index].ToVector3(),
                                     vectorCheckpoints[index + 1].ToVector3(),
                                     out headingAngle,
                                     out pitchAngle);

                // After the first checkpoint, the current heading is kept and the change to the
                // new heading is queued as steps that timerMove_Tick plays back before moving
                // again.
                if (index > 0)
                {                    
                    turningSteps = Toolbox.IncrementalRotation(mainForm.SpaceAngles.Z, headingAngle);
                    turningIndex = -1;
                    angles.Z = mainForm.SpaceAngles.Z;
                    turning = true;
                }
                else
                {
                    angles.Z = headingAngle;
                }
                angles.Y = pitchAngle;
                mainForm.SetSpaceAngles(angles);
            }
        }

        /// <summary>
        /// Distance on XY plane to the next checkpoint
        /// </summary>
        /// <returns></returns>
        private float CalcGroundDistanceToNextCheckpoint()
        {
            Microsoft.DirectX.Vector2 origin = new Vector2(mainForm.SpacePosition.X, mainForm.SpacePosition.Y);
            Microsoft.DirectX.Vector2 destination = new Vector2(vectorCheckpoints[currentCheckpointIndex + 1].X,
                                                                vectorCheckpoints[currentCheckpointIndex + 1].Y);
            float dx = origin.X - destination.X;
            float dy = origin.Y - destination.Y;
            return (float)Math.Sqrt(dx * dx + dy * dy);

        }

        /// <summary>
        /// Each tick does one of three things: it applies one heading step, it snaps to the next
        /// checkpoint, or it moves forward one velocity step. The scene and the map are redrawn
        /// after each.
        /// </summary>
        private void timerMove_Tick(object sender, EventArgs e)
        {
            if (turning)
            {
                Microsoft.DirectX.Vector3 angles = mainForm.SpaceAngles;
                turningIndex++;
                // Once the steps are used up, this tick only clears the flag and redraws; forward
                // movement resumes on the next tick.
                if (turningIndex >= turningSteps.Length)
                {
                    turning = false;
                }
                else
                {
                    angles.Z = turningSteps[turningIndex];
                    mainForm.SetSpaceAngles(angles);
                }
                mainForm.RefreshScene();
                pbMap.Refresh();
                return;
            }

            float dist = CalcGroundDistanceToNextCheckpoint();

            // Advances on the first tick of a journey, within 10 units of the target, or on
            // overshoot. With a last distance of 12, a new distance of 13 advances even though it
            // is above the epsilon.
            if (currentCheckpointIndex == -1 || dist < distanceEpsilon || dist > lastDistanceToNextCheckpoint)
            {
                currentCheckpointIndex++;
                // Reaching the last checkpoint ends the journey through Stop, which also resets
                // the index to -1.
                if (currentCheckpointIndex == mapCheckpoints.Count - 1)
                {
                    bStop.PerformClick();
                    return;
                }

                MoveObserverToCheckpoint(currentCheckpointIndex);
                // Restarts overshoot tracking from the new position so the jump to the checkpoint
                // is not itself read as moving away.
                lastDistanceToNextCheckpoint = CalcGroundDistanceToNextCheckpoint();
                SetActiveCheckPointInListView();

            }
            else
            {
                mainForm.MoveAround(MainForm.Movements.Forward, Settings.MovementVelocities[1]);
                lastDistanceToNextCheckpoint = dist;
            }

            mainForm.RefreshScene();
            pbMap.Refresh();


        }

        /// <summary>
        /// Toggles between running and paused. The first click starts the journey and disables
        /// route editing and recording until Stop.
        /// </summary>
        private void bStartPause_Click(object sender, EventArgs e)
        {
            if (mapCheckpoints.Count < 2)
            {
                MessageBox.Show("You need to have at least a start and end point to begin your journey.",
                                Application.ProductName,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information);
                return;
            }

            inJourney = true;
            mainForm.ManualNavigationEnabled = false;
            
            // Runs on the first start and on each resume. Options are disabled meanwhile, so
            // reapplying the heights gives the same values.
            if (!running)
            {
                bStartPause.Text = "Pause";
                //When starting a journey
                mainForm.EnforceWalking = rbWalk.Checked;
                if (rbFly.Checked)
                {
                    for (int i = 0; i < vectorCheckpoints.Count; i++)
                    {
                        Vertex v = vectorCheckpoints[i];
                        v.Z = (float)nudOffsetHeight.Value;
                        vectorCheckpoints[i] = v;
                    }
                }
                else if (rbWalk.Checked)
                {
                    mainForm.WalkingOffset = Convert.ToSingle(nudOffsetHeight.Value);
                }
                else if (rbUseImported.Checked)
                {
                    for (int i = 0; i < vectorCheckpoints.Count; i++)
                    {
                        Vertex v = vectorCheckpoints[i];
                        // Imported mode adds the offset to each point's own height, for example 35
                        // + 10 = 45.
                        v.Z = v.OriginalZ + (float)nudOffsetHeight.Value;
                        vectorCheckpoints[i] = v;
                    }
                }
            }
            else
            {
                //When pausing a running journey
                bStartPause.Text = "Resume";            
            }
            running = !running;
            timerMove.Enabled = running;
            // Frames are captured only while moving and only if Rec movie opened a file.
            timerVideo.Enabled = running & this.recordingMovie;
            pOptions.Enabled = false;
            bDeleteAll.Enabled = false;
            bDeleteLast.Enabled = false;
            this.bImport.Enabled = false;
            this.bRecMovie.Enabled = false;
        }

        /// <summary>
        /// Ends any journey, running or paused, and restores editing. It is safe to call when
        /// nothing is running, as the close handler and bRecMovie_Click do.
        /// </summary>
        private void bStop_Click(object sender, EventArgs e)
        {
            inJourney = false;
            this.recordingMovie = false;
            currentCheckpointIndex = -1;
            this.RecordingLabelGradientPosition = 0;
            timerMove.Enabled = false;
            this.timerVideo.Enabled = false;
            // The back buffer is only set by Rec movie, so the AVI file is closed only when one
            // was opened.
            if (this.backbuffer != null)
            {
                this.backbuffer.Dispose();
                this.aviMan.Close();
                this.backbuffer = null;
                this.vidStream = null;
            }
            running = false;
            turning = false;
            pOptions.Enabled = true;
            bStartPause.Text = "Start";
            mainForm.ManualNavigationEnabled = true;
            mainForm.EnforceWalking = false;
            //Reset items in list view
            SetActiveCheckPointInListView();
            bDeleteAll.Enabled = true;
            // Delete last stays disabled for an imported route.
            bDeleteLast.Enabled = !dataImported;
            this.bImport.Enabled = true;
            this.bRecMovie.Enabled = true;
            pbMap.Refresh();
        }

        /// <summary>
        /// Replaces the route with the points of the first shape in a chosen polyline shapefile,
        /// whose coordinates are taken as space coordinates. The route is cleared before the
        /// dialog, so cancelling still leaves it empty.
        /// </summary>
        private void bImport_Click(object sender, EventArgs e)
        {
            this.bDeleteAll.PerformClick();
            if (this.ofdShapefile.ShowDialog() == DialogResult.Cancel) return;
            var sf = new ShapeFileReader(ofdShapefile.FileName);
            try
            {
                if (sf.MainHeader.ShapeType != ShapeTypes.Polyline && sf.MainHeader.ShapeType != ShapeTypes.PolylineZ)
                {
                    MessageBox.Show("Shape must be a polyline!",
                                    Application.ProductName,
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning);
                    return;
                }

                // A file whose bounding box does not overlap the surface's rectangle at all is
                // rejected.
                if (RectangleF.Intersect(this.mainForm.Surface2DRectangle,
                        RectangleF.FromLTRB((float)sf.MainHeader.BoundingBox.Min.X,
                                            (float)sf.MainHeader.BoundingBox.Min.Y,
                                            (float)sf.MainHeader.BoundingBox.Max.X,
                                            (float)sf.MainHeader.BoundingBox.Max.Y)) == RectangleF.Empty)
                {
                    MessageBox.Show("Inconsistent extent!",
                                   Application.ProductName,
                                   MessageBoxButtons.OK,
                                   MessageBoxIcon.Warning);
                    return;
                }

                // Only the first shape is read; an empty file leaves the route empty.
                if (!sf.MoveNext()) return;
                if (sf.MainHeader.ShapeType == ShapeTypes.Polyline)
                {
                    var p = (Polyline)sf.Current;
                    for (int i = 0; i < p.NumPoints; i++)
                    {
                        this.vectorCheckpoints.Add(new Vertex((float)p[i].X, (float)p[i].Y, 0));
                    }
                    this.rbUseImported.Enabled = false;
                    // Checked is set first so the click handler takes the Fly branch and loads its
                    // range and default height.
                    this.rbFly.Checked = true;
                    this.rbFly.PerformClick();
                }
                else
                {
                    var p = (PolylineZ)sf.Current;
                    for (int i = 0; i < p.NumPoints; i++)
                    {
                        this.vectorCheckpoints.Add(new Vertex((float)p[i].X, (float)p[i].Y, (float)p[i].Z));
                    }
                    // Heights come from the file, so the imported heights mode is selected and its
                    // zero offset loaded.
                    this.rbUseImported.Enabled = true;
                    this.rbUseImported.Checked = true;
                    this.rbUseImported.PerformClick();
                }

                foreach (var cp in vectorCheckpoints)
                {
                    // Map points are derived from the imported vertices, the reverse of the click
                    // path.
                    this.mapCheckpoints.Add(this.mainForm.SpaceToMap(cp.X, cp.Y));
                    AddCheckPointToListView(this.mapCheckpoints.Count - 1);
                }

                pbMap.Refresh();
                this.bDeleteLast.Enabled = false;
                this.dataImported = true;
            }
            finally
            {
                // Runs on every exit, including the early returns for a wrong type or extent.
                sf.Close();
            }
        }

        /// <summary>
        /// Opens the AVI file and grabs the back buffer, then starts the journey. This button is
        /// disabled during a journey, so recording always begins a fresh one.
        /// </summary>
        private void bRecMovie_Click(object sender, EventArgs e)
        {
            if (this.sfdMovie.ShowDialog() == DialogResult.OK)
            {
                this.recordingMovie = true;
                this.aviMan = new AviManager(this.sfdMovie.FileName, false);
                this.backbuffer = this.mainForm.DXDevice.GetBackBuffer(0, 0, BackBufferType.Mono);
                this.bStartPause.PerformClick();
                // A start refused for too few checkpoints leaves nothing to record, so Stop closes
                // the file and releases the back buffer.
                if (!this.running) this.bStop.PerformClick();
            }

        }

        private void timerVideo_Tick(object sender, EventArgs e)
        {
            // Copies the current Direct3D back buffer into a BMP stream and loads it as a bitmap.
            var gs = SurfaceLoader.SaveToStream(ImageFileFormat.Bmp, this.backbuffer);
            using (var screen = (Bitmap)Bitmap.FromStream(gs))            
            {
                // Every frame is scaled to 320x240 so all frames of the stream share one size.
                using (var frame = new Bitmap(320, 240))
                {
                    using (var g = Graphics.FromImage(frame))
                    {
                        g.DrawImage(screen, 0, 0, 320, 240);
                    }
                    if (this.vidStream == null)
                    {
                        // The stream is created from the first frame with a frame rate of 15.
                        // Frames are taken every 320 ms, so playback runs about 4.8 times faster
                        // than the journey.
                        this.vidStream = this.aviMan.AddVideoStream(false, 15, frame);
                    }
                    else
                    {
                        this.vidStream.AddFrame(frame);
                    }
                }
            }
            gs.Dispose();

            // Steps the recording message colour and wraps it after 20 positions.
            this.RecordingLabelGradientPosition++;
            if (this.RecordingLabelGradientPosition >= this.RecordingLabelGradientLength)
            {
                this.RecordingLabelGradientPosition = 0;
            }
        }
       #endregion


    }
}
