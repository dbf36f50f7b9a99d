/*
 * Exercises the main window's view and tool jobs by calling its private handlers and reading its
 * private fields by name, through the helpers imported from MainFormTests. Most tests run inside
 * WithTerrain: a new window with a generated 21 x 21 grid. Modal dialogs are answered through
 * Answering with Click or Reply. Results are checked against the extent corners projected through
 * the device's transforms, against Toolbox.TurnToTarget, or against picks made with
 * IdentifyPosition. Key presses reach the keyboard filter as messages, and then the idle handler
 * polls them. Tests that save Settings restore the defaults in a finally block, because every new
 * window reads the saved values back.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
using Xunit;
using static LordaTia.Tests.MainFormTests;
using Device = Microsoft.DirectX.Direct3D.Device;

namespace LordaTia.Tests
{
    /// <summary>
    /// The view and tool jobs, driven through the main window's own handlers on a loaded terrain:
    /// a 21 x 21 grid of 10-unit cells (the loaded extent is X 0..200, Y 10..210) whose height grows
    /// with the column.
    /// </summary>
    public class ViewToolJobTests
    {
        /// <summary>
        /// Writes a new ASCII grid whose cell value is 50 plus the column index, so heights run
        /// from 50 to 70 and rise eastward. It loads the grid into a new main window through the
        /// private LoadLayer and runs the job while that window is open.
        /// </summary>
        static void WithTerrain(Action<MainForm> job)
        {
            string grid = TestEnv.WriteAsc(21, 21, (r, c) => 50 + c);
            OnMainForm(form =>
            {
                Call(form, "LoadLayer", grid);
                job(form);
            });
        }

        /// <summary>
        /// The wheel delta is always 0 here, so these events never zoom. Clicks defaults to 1, and
        /// the double-click test passes 2.
        /// </summary>
        static MouseEventArgs Mouse(MouseButtons button, int x, int y, int clicks = 1)
        {
            return new MouseEventArgs(button, clicks, x, y, 0);
        }

        /// <summary>
        /// Integer division rounds down on an odd width or height. Several tests pick at this pixel
        /// and assume that the loaded view looks onto terrain there.
        /// </summary>
        static Point Centre(MainForm form)
        {
            Control view = Get<Control>(form, "pDX");
            return new Point(view.Width / 2, view.Height / 2);
        }

        /// <summary>
        /// The terrain point under a pixel of the 3D view, or Vector3.Empty.
        /// </summary>
        static Vector3 Pick(MainForm form, Point pixel)
        {
            // The bool that IdentifyPosition returns is dropped. A miss shows up as q equal to
            // Vector3.Empty, which is what the callers test for.
            Vector3 q;
            Get<TerrainLayer>(form, "terrainLayer").IdentifyPosition(pixel.X, pixel.Y, out q);
            return q;
        }

        static void AssertNear(Vector3 expected, Vector3 actual, float tolerance = 0.01f)
        {
            // The tolerance bounds the length of the whole difference vector, not each axis on its
            // own. The message prints both vectors for diagnosis.
            Assert.True((expected - actual).Length() <= tolerance, "expected " + expected + ", got " + actual);
        }

        /// <summary>
        /// Settings are saved by the jobs and read by every new window: the defaults go back.
        /// </summary>
        internal static void RestoreDefaultSettings()
        {
            // InitSettings resets the values in memory only. The two saves write them out so that
            // the next window starts from the defaults and not from what a test applied.
            Settings.InitSettings();
            Settings.SaveConfiguration();
            Settings.SavePointMarkers();
        }

        // ---- View ----

        [Fact]
        public void ZoomToLayerBringsTheExtentCornersIntoTheView()
        {
            WithTerrain(form =>
            {
                // Starting far off means a zoom that did nothing would fail the X = 100 check,
                // since 100 is the middle of 0..200.
                form.SetObserverPosition(new Vector3(5000, 5000, 5000));
                ListView list = Get<ListView>(form, "lvLayers");
                // The zoom handler works on the selected list item, so the single loaded layer is
                // selected first.
                list.Items[0].Selected = true;
                Call(form, "miZoomToLayer_Click");

                // South of the extent, over its centre line, looking north.
                Assert.Equal(100f, form.SpacePosition.X, 3);
                // Y below 10 puts the observer south of the extent's lower edge.
                Assert.True(form.SpacePosition.Y < 10);
                Assert.Equal(0f, form.SpaceAngles.Z);
                Device device = form.DXDevice;
                Control view = Get<Control>(form, "pDX");
                // Both opposite corners of the first extent, at height 0. A projected point inside
                // 0..Width and 0..Height of the panel is on screen.
                foreach (Vector3 corner in new[] { new Vector3(0, 10, 0), new Vector3(200, 210, 0) })
                {
                    Vector3 p = Vector3.Project(corner, device.Viewport, device.Transform.Projection, device.Transform.View, device.Transform.World);
                    Assert.InRange(p.X, 0, view.Width);
                    Assert.InRange(p.Y, 0, view.Height);
                }

                // Nothing selected: nothing to zoom to.
                list.SelectedItems.Clear();
                // This position is unusual enough that, if it is still there after the call, the
                // handler did not move the observer without a selection.
                form.SetObserverPosition(new Vector3(1, 2, 3));
                Call(form, "miZoomToLayer_Click");
                Assert.Equal(new Vector3(1, 2, 3), form.SpacePosition);

                // A second terrain on X 150..250, Y 160..260: all is framed over the union's middle.
                Call(form, "LoadLayer", TestEnv.WriteAsc(11, 11, (r, c) => 60, 150, 150));
                // Zoom to all takes every layer. X = 125 is the middle of the union's X range,
                // 0..250.
                Call(form, "miViewZoomToAll_Click");
                Assert.Equal(125f, form.SpacePosition.X, 3);
                // Both corners of each extent have to be visible at once.
                foreach (Vector3 corner in new[] { new Vector3(0, 10, 0), new Vector3(200, 210, 0), new Vector3(150, 160, 0), new Vector3(250, 260, 0) })
                {
                    Vector3 p = Vector3.Project(corner, device.Viewport, device.Transform.Projection, device.Transform.View, device.Transform.World);
                    Assert.InRange(p.X, 0, view.Width);
                    Assert.InRange(p.Y, 0, view.Height);
                }
            });
        }

        [Fact]
        public void ZoomToAllSelectsEveryLayerAndZooms()
        {
            WithTerrain(form =>
            {
                // Loading already framed the layer. The final assert shows that zoom to all, with
                // one layer, returns to that framing within 0.01.
                Vector3 framed = form.SpacePosition;
                ListView list = Get<ListView>(form, "lvLayers");
                list.SelectedItems.Clear();
                // Clearing the selection and moving away makes both the reselection and the move
                // observable.
                form.SetObserverPosition(new Vector3(1, 2, 3));
                Call(form, "miViewZoomToAll_Click");
                Assert.Equal(list.Items.Count, list.SelectedItems.Count);
                AssertNear(framed, form.SpacePosition);
            });
        }

        [Fact]
        public void ZoomInAndOutMoveAlongTheLineToTheTarget()
        {
            WithTerrain(form =>
            {
                Vector3 start = form.SpacePosition;
                // The private target point that the zoom moves toward.
                Vector3 target = Get<Vector3>(form, "observerTarget");
                Call(form, "tsbZoomIn_Click");
                // A tenth of the way to the target (Settings.MovementVelocities[8]).
                AssertNear(start + (target - start) * 0.1f, form.SpacePosition);
                // Zooming out after zooming in must end closer to the start than one zoom-in step,
                // but this does not require an exact return.
                Call(form, "tsbZoomOut_Click");
                Assert.True((form.SpacePosition - start).Length() < (target - start).Length() * 0.1f);
                // A wheel notch (120) zooms by 1.2 steps.
                start = form.SpacePosition;
                target = Get<Vector3>(form, "observerTarget");
                // A delta of 120 moves 0.12 of the way: 1.2 steps of 0.1. Start and target are
                // read again first, because the earlier zooms moved them.
                Call(form, "pDX_MouseWheel", null, new MouseEventArgs(MouseButtons.None, 0, 0, 0, 120));
                AssertNear(start + (target - start) * 0.12f, form.SpacePosition);
            });
        }

        [Fact]
        public void LookAtTargetTurnsTowardTheTypedPoint()
        {
            WithTerrain(form =>
            {
                Vector3 typed = new Vector3(150, 100, 60);
                // The setter fills the dialog's Coordinates before OK is pressed. The expected
                // angles come from the same TurnToTarget routine, so the test checks how the
                // handler is wired, not the angle maths.
                Answering(() => Call(form, "bSelectTarget_Click"), Click("OK", dialog => ((CoordinatesForm)dialog).Coordinates = typed));
                float heading, tilt;
                Toolbox.TurnToTarget(form.SpacePosition, typed, out heading, out tilt);
                Assert.Equal(heading, form.SpaceAngles.Z, 5);
                Assert.Equal(tilt, form.SpaceAngles.Y, 5);

                // Cancel leaves the view as it is.
                Vector3 angles = form.SpaceAngles;
                // Cancel is given a different point (the origin), so an applied cancel would
                // change the angles.
                Answering(() => Call(form, "bSelectTarget_Click"), Click("Cancel", dialog => ((CoordinatesForm)dialog).Coordinates = new Vector3(0, 0, 0)));
                Assert.Equal(angles, form.SpaceAngles);
            });
        }

        [Fact]
        public void ObserverAndTargetBoxesMoveAndTurnTheObserver()
        {
            WithTerrain(form =>
            {
                // Each box moves the observer as soon as its value changes. No apply step is
                // needed.
                Get<NumericUpDown>(form, "nudObserverX").Value = 40;
                Get<NumericUpDown>(form, "nudObserverY").Value = 30;
                Assert.Equal(40f, form.SpacePosition.X);
                Assert.Equal(30f, form.SpacePosition.Y);

                // Setting the three target boxes in turn must leave the view aimed at (140, 170,
                // 60) from the observer's current position.
                Get<NumericUpDown>(form, "nudTX").Value = 140;
                Get<NumericUpDown>(form, "nudTY").Value = 170;
                Get<NumericUpDown>(form, "nudTZ").Value = 60;
                float heading, tilt;
                Toolbox.TurnToTarget(form.SpacePosition, new Vector3(140, 170, 60), out heading, out tilt);
                Assert.Equal(heading, form.SpaceAngles.Z, 5);
                Assert.Equal(tilt, form.SpaceAngles.Y, 5);
            });
        }

        [Fact]
        public void SpeedSliderSetsTheTranslationSpeeds()
        {
            WithTerrain(form =>
            {
                // The turn speed at index 4 is saved to show that the slider changes only the
                // first four entries.
                float turn = Settings.MovementVelocities[4];
                // With the smaller extent side of 200: 1 + 200 * 90 / 100 / 300 = 1 + 0.6 = 1.6
                // for indices 0 to 3.
                Get<TrackBar>(form, "trackBarSpeed").Value = 90;
                // 1 + smaller extent side (200) * 90 / 100 / 300.
                for (int i = 0; i < 4; i++)
                    Assert.Equal(1.6f, Settings.MovementVelocities[i], 5);
                Assert.Equal(turn, Settings.MovementVelocities[4]);
                // Puts the slider back at 50, because MovementVelocities lives in the static
                // Settings and outlasts this window.
                Get<TrackBar>(form, "trackBarSpeed").Value = 50;
            });
        }
        /// <summary>
        /// Hands the keyboard a key message as the message loop would, lets the program poll it
        /// once (its Idle handler) and lets the key go.
        /// </summary>
        static void Press(MainForm form, Keys key)
        {
            // dxKeyboard is read from a private field as an IMessageFilter. The messages carry no
            // window handle and the key code in WParam.
            IMessageFilter keyboard = Get<IMessageFilter>(form, "dxKeyboard");
            Message down = Message.Create(IntPtr.Zero, 0x100, (IntPtr)(int)key, IntPtr.Zero);
            Message up = Message.Create(IntPtr.Zero, 0x101, (IntPtr)(int)key, IntPtr.Zero);
            // The order matters. The key is down while OnApplicationIdle polls, then released, so
            // one Press gives exactly one polled step.
            keyboard.PreFilterMessage(ref down);
            Call(form, "OnApplicationIdle");
            keyboard.PreFilterMessage(ref up);
        }

        [Fact]
        public void KeyboardFliesTheObserverWhileTheViewHasFocus()
        {
            WithTerrain(form =>
            {
                Control view = Get<Control>(form, "pDX");
                Vector3 start = form.SpacePosition;
                // Keys typed into the position boxes do not steer.
                Get<NumericUpDown>(form, "nudObserverX").Focus();
                Application.DoEvents();
                Press(form, Keys.Up);
                Assert.Equal(start, form.SpacePosition);

                // The panel gets the focus. The assert below proves it took the focus before any
                // key is sent.
                view.Focus();
                Application.DoEvents();
                Assert.True(view.Focused);
                // The indices used below are 1 for the forward step, 4 for the turn step, 6 for
                // the tilt step and 8 for the zoom fraction.
                float[] speed = Settings.MovementVelocities;
                Press(form, Keys.Up);
                // With heading 0, Up moves the observer along +Y by speed[1].
                AssertNear(start + new Vector3(0, speed[1], 0), form.SpacePosition);
                Press(form, Keys.Left);
                // Left turns the heading from 0 up to speed[4], so headings grow
                // counter-clockwise.
                Assert.Equal(speed[4], form.SpaceAngles.Z, 5);
                float tilt = form.SpaceAngles.Y;
                // PageUp raises the tilt by speed[6], and PageDown then brings it back to where it
                // was.
                Press(form, Keys.PageUp);
                Assert.Equal(tilt + speed[6], form.SpaceAngles.Y, 5);
                Press(form, Keys.PageDown);
                Assert.Equal(tilt, form.SpaceAngles.Y, 5);
                Vector3 before = form.SpacePosition;
                Vector3 target = Get<Vector3>(form, "observerTarget");
                // Home zooms like the zoom-in button, by the fraction speed[8] of the way to the
                // target.
                Press(form, Keys.Home);
                AssertNear(before + (target - before) * speed[8], form.SpacePosition);
            });
        }

        [Fact]
        public void MinimapSetsTheObserverAndTheDirection()
        {
            WithTerrain(form =>
            {
                // A left press only notes the point; the right one opens the menu.
                Call(form, "pbMap_MouseClick", null, Mouse(MouseButtons.Left, 60, 170));
                // MapToSpace turns minimap pixels into ground X and Y. It gives the point the
                // click handler should have noted.
                PointF p = form.MapToSpace(60, 170);
                float height = form.SpacePosition.Z;
                // The observer takes the map point's X and Y and keeps its current height.
                Call(form, "miMMSetObserver_Click");
                Assert.Equal(new Vector3(p.X, p.Y, height), form.SpacePosition);

                Call(form, "pbMap_MouseClick", null, Mouse(MouseButtons.Left, 200, 20));
                p = form.MapToSpace(200, 20);
                // The target is placed on the map point at height 0, so tilt and heading are
                // compared against Z = 0.
                Call(form, "miMMSetTarget_Click");
                float heading, tilt;
                Toolbox.TurnToTarget(form.SpacePosition, new Vector3(p.X, p.Y, 0), out heading, out tilt);
                Assert.Equal(heading, form.SpaceAngles.Z, 5);
                Assert.Equal(tilt, form.SpaceAngles.Y, 5);

                // During a journey the map does not move the observer.
                Vector3 at = form.SpacePosition;
                // With manual navigation switched off, as during a journey, the map's set-observer
                // item has to leave the position alone.
                form.ManualNavigationEnabled = false;
                Call(form, "pbMap_MouseClick", null, Mouse(MouseButtons.Left, 10, 10));
                Call(form, "miMMSetObserver_Click");
                Assert.Equal(at, form.SpacePosition);
                // Switched back on so that the rest of the test sees normal behaviour.
                form.ManualNavigationEnabled = true;

                // A rebuild, for another terrain, lets go of the images it replaces.
                Image shown = Get<PictureBox>(form, "pbMap").Image;
                // The private draft bitmap behind the minimap.
                Image draft = Get<Bitmap>(form, "miniMapDraft");
                // Loading another grid rebuilds the minimap.
                Call(form, "LoadLayer", TestEnv.WriteAsc(5, 5, (r, c) => 60));
                // A disposed GDI+ image throws ArgumentException when its Width is read. That is
                // how disposal of both old images is detected.
                Assert.Throws<ArgumentException>(() => shown.Width);
                Assert.Throws<ArgumentException>(() => draft.Width);
            });
        }

        [Fact]
        public void DoubleClickOnTheTerrainMovesTheObserverThere()
        {
            WithTerrain(form =>
            {
                // A pixel to the right of and below the centre, which lies on terrain in the
                // loaded view.
                Point pixel = new Point(Centre(form).X + 100, Centre(form).Y + 50);
                Vector3 q = Pick(form, pixel);
                // Guards the test: if the pick missed, the move check would prove nothing.
                Assert.NotEqual(Vector3.Empty, q);
                float height = form.SpacePosition.Z;
                // The observer takes the picked X and Y but keeps its height.
                Call(form, "pDX_MouseDoubleClick", null, Mouse(MouseButtons.Left, pixel.X, pixel.Y, 2));
                Assert.Equal(new Vector3(q.X, q.Y, height), form.SpacePosition);

                // The sky: nothing picked, nothing moves.
                Vector3 at = form.SpacePosition;
                // Row 2, at the top edge of the view, shows sky. The pick misses and the position
                // must not change.
                Call(form, "pDX_MouseDoubleClick", null, Mouse(MouseButtons.Left, Centre(form).X, 2, 2));
                Assert.Equal(at, form.SpacePosition);
            });
        }

        [Fact]
        public void RightClickFacesTheClickedPoint()
        {
            WithTerrain(form =>
            {
                Point pixel = new Point(Centre(form).X - 150, Centre(form).Y + 80);
                Vector3 q = Pick(form, pixel);
                // The right button turns toward the full 3D pick q, Z included. The expected
                // heading and tilt come from TurnToTarget.
                Call(form, "pDX_MouseClick", null, Mouse(MouseButtons.Right, pixel.X, pixel.Y));
                float heading, tilt;
                Toolbox.TurnToTarget(form.SpacePosition, q, out heading, out tilt);
                Assert.Equal(heading, form.SpaceAngles.Z, 5);
                Assert.Equal(tilt, form.SpaceAngles.Y, 5);
            });
        }
        // ---- Tools ----

        [Fact]
        public void ElevationToolShowsTheClickedPointAndClearsOnAMiss()
        {
            WithTerrain(form =>
            {
                // The elevation tool shows the coordinates window.
                Call(form, "miElevation_Click");
                CoordinatesInfoForm info = Get<CoordinatesInfoForm>(form, "frmCoordinatesInfo");
                Assert.True(info.Visible);
                // The pick is made before the click, from the same pixel and view, so it gives the
                // value the window should show.
                Vector3 q = Pick(form, Centre(form));
                Call(form, "pDX_MouseClick", null, Mouse(MouseButtons.Left, Centre(form).X, Centre(form).Y));
                // The lambda reads the three boxes each time it is called, so the second call sees
                // the cleared text.
                Func<string[]> fields = () => new[] { "tbX", "tbY", "tbZ" }.Select(f => Get<TextBox>(info, f).Text).ToArray();
                // "F03" gives three decimals, formatted with the current culture just as the
                // window does.
                Assert.Equal(new[] { q.X.ToString("F03"), q.Y.ToString("F03"), q.Z.ToString("F03") }, fields());

                // A click in the sky misses the terrain and clears the fields.
                Call(form, "pDX_MouseClick", null, Mouse(MouseButtons.Left, Centre(form).X, 2));
                Assert.Equal(new[] { "", "", "" }, fields());
            });
        }

        [Fact]
        public void MouseNavigationTurnsPansAndLifts()
        {
            WithTerrain(form =>
            {
                // Switches on mouse navigation, which the drags below rely on.
                Call(form, "miMouseNavigation_Click");
                Point c = Centre(form);
                Vector3 start = form.SpacePosition;
                // A left drag of 30 px to the right turns right by 0.1 rad.
                Call(form, "pDX_MouseDown", null, Mouse(MouseButtons.Left, c.X, c.Y));
                // A 30-pixel drag to the right gives -0.1 rad. From heading 0 this wraps to 2π -
                // 0.1, so headings stay within 0..2π.
                Call(form, "pDX_MouseMove", null, Mouse(MouseButtons.Left, c.X + 30, c.Y));
                Assert.Equal(2 * Math.PI - 0.1, form.SpaceAngles.Z, 4);
                // A middle drag 10 px up raises the observer by 30.
                Call(form, "pDX_MouseDown", null, Mouse(MouseButtons.Middle, c.X, c.Y));
                // A 10-pixel upward drag gives +30 height, which is 3 units per pixel. The left
                // drag before it only turned the view, so start.Z is still the base.
                Call(form, "pDX_MouseMove", null, Mouse(MouseButtons.Middle, c.X, c.Y - 10));
                Assert.Equal(start.Z + 30, form.SpacePosition.Z, 3);
                // A right drag moves the observer by the ground step between the two picks, back.
                Point from = new Point(c.X, c.Y + 100), to = new Point(c.X, c.Y + 140);
                // Both picks are made before the drag moves the view: the second is 40 pixels
                // below the first, in the centre column.
                Vector3 p1 = Pick(form, from), p2 = Pick(form, to);
                // Only p1 is checked for a hit; the step below uses p2 as well.
                Assert.NotEqual(Vector3.Empty, p1);
                Vector3 before = form.SpacePosition;
                // Dragging down moves from a farther ground point to a nearer one, with smaller Y.
                // The observer moves by the opposite step, so its Y grows.
                Call(form, "pDX_MouseDown", null, Mouse(MouseButtons.Right, from.X, from.Y));
                Call(form, "pDX_MouseMove", null, Mouse(MouseButtons.Right, to.X, to.Y));
                Assert.Equal(before.X - (p2.X - p1.X), form.SpacePosition.X, 2);
                Assert.Equal(before.Y - (p2.Y - p1.Y), form.SpacePosition.Y, 2);
                Assert.True(form.SpacePosition.Y > before.Y);
            });
        }

        [Fact]
        public void WalkKeepsTheObserverAtGroundPlusTheOffset()
        {
            WithTerrain(form =>
            {
                TerrainLayer terrain = Get<TerrainLayer>(form, "terrainLayer");
                // The observer starts high above (50, 100), so walking has to bring it down.
                form.SetObserverPosition(new Vector3(50, 100, 500));
                // Walking snaps the observer to the ground plus an offset of 4 and sets the tilt
                // to π/2.
                Call(form, "miWalking_Click");
                float ground;
                Assert.True(terrain.GetZValue(50, 100, out ground));
                Assert.Equal(ground + 4, form.SpacePosition.Z);
                Assert.Equal((float)Math.PI / 2, form.SpaceAngles.Y);

                // The walk window sets the offset; walking on keeps it above the new ground.
                Get<NumericUpDown>(Get<Form>(form, "frmWalkingTool"), "nudWalkingOffset").Value = 20;
                // With heading 0, Right moves the observer along +X, from 50 to 110, and it should
                // now ride at the new offset of 20.
                form.MoveAround(MainForm.Movements.Right, 60);
                Assert.True(terrain.GetZValue(110, 100, out ground));
                Assert.Equal(ground + 20, form.SpacePosition.Z);

                // Off the terrain the top of the extent stands for the ground.
                form.MoveAround(MainForm.Movements.Right, 1000);
                // Moving right by 1000 puts X at 1110, beyond the extent's 0..200. There the
                // height is the extent's MaxZ plus the offset.
                Assert.Equal(terrain.Extent.MaxZ + 20, form.SpacePosition.Z);
            });
        }

        static Vector3[] Checkpoints(JourneyForm journey)
        {
            // The element type of the checkpoint list is not accessible here. Each element's
            // ToVector3 method is called by reflection instead.
            return Get<IList>(journey, "vectorCheckpoints").Cast<object>()
                .Select(v => (Vector3)v.GetType().GetMethod("ToVector3").Invoke(v, null)).ToArray();
        }

        /// <summary>
        /// Runs the journey's move timer until the journey stops; calls onTick every tick.
        /// </summary>
        static void Travel(JourneyForm journey, Action<int> onTick = null)
        {
            // At most 2000 ticks, so a journey that never ends fails at the assert below instead
            // of hanging. The loop stops as soon as running turns false.
            for (int i = 0; i < 2000 && Get<bool>(journey, "running"); i++)
            {
                Call(journey, "timerMove_Tick");
                if (onTick != null)
                    onTick(i);
            }
            Assert.False(Get<bool>(journey, "running"));
        }

        [Fact]
        public void JourneyFliesAlongTheClickedCheckpoints()
        {
            WithTerrain(form =>
            {
                Call(form, "miJourney_Click");
                JourneyForm journey = Get<JourneyForm>(form, "frmJourney");
                // The first checkpoint is placed by clicking on the journey's map.
                Call(journey, "pMap_MouseClick", null, Mouse(MouseButtons.Left, 60, 170));
                // One checkpoint is not a journey.
                Answering(() => Call(journey, "bStartPause_Click"), Click("OK"));
                // With only one checkpoint, Start shows a message that is answered with OK, and
                // the journey does not start.
                Assert.False(Get<bool>(journey, "running"));

                Call(journey, "pMap_MouseClick", null, Mouse(MouseButtons.Left, 170, 60));
                // The ground point that the journey should end near.
                PointF end = form.MapToSpace(170, 60);
                // For clicked checkpoints the height box defaults to SurfaceMaxZ * 1.1, rounded to
                // a whole number.
                float height = (float)Get<NumericUpDown>(journey, "nudOffsetHeight").Value;
                Assert.Equal((float)Math.Round(form.SurfaceMaxZ * 1.1f, 0), height);
                Call(journey, "bStartPause_Click");
                // Manual navigation is off while the journey runs.
                Assert.False(form.ManualNavigationEnabled);
                // The map paints before the first checkpoint is reached.
                Get<Control>(journey, "pbMap").Refresh();
                // Pause and resume.
                Call(journey, "timerMove_Tick");
                // The first press pauses the journey by stopping the move timer, and the second
                // press resumes it.
                Call(journey, "bStartPause_Click");
                Assert.False(Get<Timer>(journey, "timerMove").Enabled);
                Call(journey, "bStartPause_Click");
                // The height stays at the offset on every tick.
                Travel(journey, i => Assert.Equal(height, form.SpacePosition.Z));
                // The journey ends within 10 plus one forward step of the last checkpoint,
                // measured in X and Y only.
                Assert.True(new Vector3(end.X - form.SpacePosition.X, end.Y - form.SpacePosition.Y, 0).Length() < 10 + Settings.MovementVelocities[1]);
                // Manual navigation comes back when the journey ends.
                Assert.True(form.ManualNavigationEnabled);
            });
        }

        static string WriteRoute(int shapeType, params double[] xyz)
        {
            // Writes a single part that starts at vertex 0. The flag passed to Parts is true only
            // for shape type 13.
            string file = TestEnv.WriteShp(shapeType, TestEnv.Parts(shapeType == 13, new[] { 0 }, null, xyz));
            // The header's box, which the import checks against the terrain.
            using (BinaryWriter w = new BinaryWriter(File.OpenWrite(file)))
            {
                // Offset 36 of a shapefile header holds the box Xmin, Ymin, Xmax, Ymax as
                // little-endian doubles, which is what BinaryWriter writes. Values at i % 3 == 0
                // are X and those at i % 3 == 1 are Y; for (20,30,300), (100,120,320),
                // (170,190,340) the box is 20, 30, 170, 190.
                w.Seek(36, SeekOrigin.Begin);
                foreach (double v in new[] { xyz.Where((_, i) => i % 3 == 0).Min(), xyz.Where((_, i) => i % 3 == 1).Min(), xyz.Where((_, i) => i % 3 == 0).Max(), xyz.Where((_, i) => i % 3 == 1).Max() })
                    w.Write(v);
            }
            return file;
        }

        [Fact]
        public void JourneyImportsAPolylineWithItsHeights()
        {
            WithTerrain(form =>
            {
                Call(form, "miJourney_Click");
                JourneyForm journey = Get<JourneyForm>(form, "frmJourney");
                OpenFileDialog dialog = Get<OpenFileDialog>(journey, "ofdShapefile");
                // A type-13 route of three XYZ vertices, all inside the extent.
                dialog.FileName = WriteRoute(13, 20, 30, 300, 100, 120, 320, 170, 190, 340);
                Answering(() => Call(journey, "bImport_Click"), Click("Open"));
                // The imported heights are kept as the checkpoints' Z.
                Assert.Equal(new[] { new Vector3(20, 30, 300), new Vector3(100, 120, 320), new Vector3(170, 190, 340) }, Checkpoints(journey));
                Assert.True(Get<RadioButton>(journey, "rbUseImported").Checked);
                Get<NumericUpDown>(journey, "nudOffsetHeight").Value = 5;
                // After one tick the observer stands on the first checkpoint, raised by the
                // offset: 300 + 5 = 305.
                Call(journey, "bStartPause_Click");
                Call(journey, "timerMove_Tick");
                Assert.Equal(new Vector3(20, 30, 305), form.SpacePosition);
                // Stops the journey before the next import.
                Call(journey, "bStop_Click");

                // A route without heights is flown at the Fly height.
                dialog.FileName = WriteRoute(3, 20, 30, 0, 170, 190, 0);
                Answering(() => Call(journey, "bImport_Click"), Click("Open"));
                // Two checkpoints from a route without heights. The option switches to Fly, with
                // the default height.
                Assert.Equal(2, Checkpoints(journey).Length);
                Assert.True(Get<RadioButton>(journey, "rbFly").Checked);
                Assert.Equal((float)Math.Round(form.SurfaceMaxZ * 1.1f, 0), (float)Get<NumericUpDown>(journey, "nudOffsetHeight").Value);

                // A point file is refused, and a route beside the terrain too.
                dialog.FileName = TestEnv.WriteShp(1, TestEnv.Point(20, 30));
                // A type-1 point file is refused. The extra OK dismisses the message, and the
                // checkpoint list is left empty.
                Answering(() => Call(journey, "bImport_Click"), Click("Open"), Click("OK"));
                Assert.Empty(Checkpoints(journey));
                // A route at 1000..1100 lies outside the extent's X 0..200 and Y 10..210, so it is
                // refused the same way.
                dialog.FileName = WriteRoute(3, 1000, 1000, 0, 1100, 1100, 0);
                Answering(() => Call(journey, "bImport_Click"), Click("Open"), Click("OK"));
                Assert.Empty(Checkpoints(journey));

                // A new map drops an imported route with heights, and Fly takes over.
                dialog.FileName = WriteRoute(13, 20, 30, 300, 170, 190, 340);
                Answering(() => Call(journey, "bImport_Click"), Click("Open"));
                // Calling SetMap, here with the journey's own current map bitmap, is enough to
                // drop the imported route and switch back to Fly with the default height.
                journey.SetMap(Get<Bitmap>(journey, "map"));
                Assert.True(Get<RadioButton>(journey, "rbFly").Checked);
                Assert.Equal((float)Math.Round(form.SurfaceMaxZ * 1.1f, 0), (float)Get<NumericUpDown>(journey, "nudOffsetHeight").Value);
            });
        }

        [Fact]
        public void JourneyRecordsAnAviFile()
        {
            WithTerrain(form =>
            {
                Call(form, "miJourney_Click");
                JourneyForm journey = Get<JourneyForm>(form, "frmJourney");
                Call(journey, "pMap_MouseClick", null, Mouse(MouseButtons.Left, 60, 170));
                Call(journey, "pMap_MouseClick", null, Mouse(MouseButtons.Left, 170, 60));
                // Saving the movie starts the journey. running is already true after the save
                // dialog closes.
                string movie = TestEnv.NewFile(".avi");
                Get<SaveFileDialog>(journey, "sfdMovie").FileName = movie;
                Answering(() => Call(journey, "bRecMovie_Click"), Click("Save"));
                Assert.True(Get<bool>(journey, "running"));
                int frames = 0;
                Travel(journey, i =>
                {
                    // One video frame every tenth move tick, and only while the journey is
                    // running. frames counts exactly the frames written.
                    if (i % 10 == 0 && Get<bool>(journey, "running"))
                    {
                        Call(journey, "timerVideo_Tick");
                        frames++;
                    }
                });

                // RIFF AVI, its main header's frame count and the 320 x 240 frame size.
                byte[] avi = File.ReadAllBytes(movie);
                // The file begins as a RIFF container whose form type is "AVI ".
                Assert.Equal("RIFF", System.Text.Encoding.ASCII.GetString(avi, 0, 4));
                Assert.Equal("AVI ", System.Text.Encoding.ASCII.GetString(avi, 8, 4));
                // The whole file is decoded as ASCII to find "avih". Adding 8 skips the tag and
                // the 4-byte chunk size to the header's data, where the total frame count is at
                // +16, the width at +32 and the height at +36.
                int avih = System.Text.Encoding.ASCII.GetString(avi).IndexOf("avih") + 8;
                // At least two frames, so that the count comparison means something.
                Assert.True(frames > 1);
                Assert.Equal(frames, BitConverter.ToInt32(avi, avih + 16));
                Assert.Equal(320, BitConverter.ToInt32(avi, avih + 32));
                Assert.Equal(240, BitConverter.ToInt32(avi, avih + 36));
            });
        }

        [Fact]
        public void PointGraphicsPlaceMarkersWhereClicked()
        {
            WithTerrain(form =>
            {
                ListView list = Get<ListView>(form, "lvLayers");
                // Leaving the tool without a marker drops its empty layer.
                Call(form, "miGraphicsLayer_Click");
                // Switching the tool on adds a graphics layer, making two list items. Switching it
                // off with no marker removes that layer again.
                Assert.Equal(2, list.Items.Count);
                Call(form, "miGraphicsLayer_Click");
                Assert.Equal(1, list.Items.Count);

                Call(form, "miGraphicsLayer_Click");
                GraphPointLayer graphics = Get<GraphPointLayer>(form, "graphLayer");
                Point c = Centre(form);
                Vector3 q = Pick(form, c);
                // One click on terrain and one in the sky. Only the hit adds a vertex.
                Call(form, "pDX_MouseClick", null, Mouse(MouseButtons.Left, c.X, c.Y));
                Call(form, "pDX_MouseClick", null, Mouse(MouseButtons.Left, c.X, 2));
                Assert.Equal(new[] { q }, graphics.Points.AllVertices);
                Call(form, "miGraphicsLayer_Click");
                // Once a marker exists, leaving the tool keeps the layer as the first list item,
                // with the layer as its Tag.
                Assert.Same(graphics, list.Items[0].Tag);
            });
        }

        [Fact]
        public void EnvironmentAppliesLightFogAndSkybox()
        {
            // Apply saves the settings, and later windows read them, so the defaults are restored
            // in finally whatever the outcome.
            try
            {
                WithTerrain(form =>
                {
                    Call(form, "lightToolStripMenuItem_Click");
                    EnvironmentForm environment = Get<EnvironmentForm>(form, "frmLight");
                    Assert.True(environment.Visible);
                    // With azimuth 90 and angle 0, the light direction becomes (1, 0, 0).
                    Get<NumericUpDown>(environment, "nudAzimuth").Value = 90;
                    Get<NumericUpDown>(environment, "nudAngle").Value = 0;
                    // Intensity 100 gives a diffuse colour of 100 in each RGB channel.
                    Get<TrackBar>(environment, "tbIntensity").Value = 100;
                    Get<CheckBox>(environment, "cbFog").Checked = true;
                    Get<NumericUpDown>(environment, "nudFogStart").Value = 5;
                    Get<Panel>(environment, "pFogColor").BackColor = Color.Red;
                    Get<CheckBox>(environment, "cbSkybox").Checked = true;
                    Get<ComboBox>(environment, "cbSkyboxTexture").SelectedIndex = 2;
                    // The existing skybox is kept to show that Apply dropped it.
                    Skybox old = form.Skybox;
                    Call(environment, "bApply_Click");

                    Device device = form.DXDevice;
                    AssertNear(new Vector3(1, 0, 0), device.Lights[0].Direction, 0.0001f);
                    Assert.Equal(Color.FromArgb(100, 100, 100).ToArgb(), device.Lights[0].Diffuse.ToArgb());
                    Assert.Equal(Color.Red.ToArgb(), device.RenderState.FogColor.ToArgb());
                    // From 60 % of the smaller side (200 x scale 0.01) at FogStart 10; 5 halves it.
                    Assert.Equal(2f * 0.6f * 0.5f, device.RenderState.FogStart, 4);
                    // Apply clears the skybox. The next frame rendered over the terrain builds the
                    // new one.
                    Assert.Null(form.Skybox);
                    Assert.NotNull(old);
                    // Over the terrain the next frame draws fog and a new skybox.
                    form.SetObserverPosition(new Vector3(95, 100, 300));
                    // Rendering a frame is what turns on fog and creates the skybox.
                    form.RefreshScene();
                    Assert.True(device.RenderState.FogEnable);
                    Assert.NotNull(form.Skybox);
                    Assert.Equal(2, Settings.SkyBoxTextureIndex);

                    // Cancel keeps what was applied.
                    Get<CheckBox>(environment, "cbFog").Checked = false;
                    // Cancel hides the window but does not undo the earlier Apply, so Settings.Fog
                    // stays true although the box was unchecked.
                    Call(environment, "bCancel_Click");
                    Assert.False(environment.Visible);
                    Assert.True(Settings.Fog);
                });
            }
            finally
            {
                RestoreDefaultSettings();
            }
        }

        [Fact]
        public void OptionsAreAppliedAndKeptAfterARestart()
        {
            // A 20 x 20 image is accepted as a marker. The 200 x 20 one is refused as too large.
            string marker = TestEnv.NewFile(".png");
            using (Bitmap image = new Bitmap(20, 20))
                image.Save(marker);
            string tooLarge = TestEnv.NewFile(".png");
            using (Bitmap image = new Bitmap(200, 20))
                image.Save(tooLarge);
            // Captured inside the dialog, before any marker is added.
            int markers = 0;
            Color[] added = { Color.Red, Color.Blue };
            try
            {
                WithTerrain(form =>
                {
                    // The lambda runs while the options dialog is open, and its changes are then
                    // confirmed with OK.
                    Answering(() => Call(form, "optionsToolStripMenuItem_Click"), Click("OK", dialog =>
                    {
                        Get<RadioButton>(dialog, "rbFillModeWireFrame").Checked = true;
                        Get<Panel>(dialog, "pBackgroundSurface").BackColor = Color.Olive;
                        // Ramps: delete the first, add one.
                        Get<ListBox>(dialog, "lbColorRamps").SelectedIndex = 0;
                        // Deleting a ramp asks for confirmation, answered Yes.
                        Answering(() => Call(dialog, "bSymDelete_Click"), Click("Yes"));
                        // The ramp editor gets two colours and a refreshed preview, then OK adds
                        // the ramp.
                        Answering(() => Call(dialog, "bSymAdd_Click"), Click("OK", ramp =>
                        {
                            Get<List<Color>>(ramp, "colors").AddRange(added);
                            Call(ramp, "UpdatePreview");
                        }));
                        // Markers: an image, one too large, a symbol, then the symbol removed.
                        Get<TabControl>(dialog, "tabControl").SelectedIndex = 2;
                        MarkerLibraryUC library = Get<MarkerLibraryUC>(dialog, "markerLibraryUC1");
                        markers = Settings.PointMarkers.Count;
                        Get<OpenFileDialog>(library, "openFileDialog").FileName = marker;
                        Answering(() => Call(library, "bAdd_Click"), Click("Open"));
                        Get<OpenFileDialog>(library, "openFileDialog").FileName = tooLarge;
                        // The too-large image is refused with a message that OK dismisses.
                        Answering(() => Call(library, "bAdd_Click"), Click("Open"), Click("OK"));
                        Answering(() => Call(library, "bAddFont_Click"), Click("OK"));
                        // Two more markers: the 20 x 20 image and the font symbol. The too-large
                        // image is not counted.
                        Assert.Equal(markers + 2, Settings.PointMarkers.Count);
                        // Removes the selected marker. The later checks show that the symbol goes
                        // and the image stays, at index markers.
                        Call(library, "bRemove_Click");
                    }));
                    // OK applies the fill mode to the device at once.
                    Assert.Equal(FillMode.WireFrame, form.DXDevice.RenderState.FillMode);
                    form.RefreshScene();
                    // A frame is rendered and its back buffer is read into a Bitmap. Pixel (0, 0)
                    // shows the surface background colour.
                    using (Stream frame = SurfaceLoader.SaveToStream(ImageFileFormat.Bmp, form.DXDevice.GetBackBuffer(0, 0, BackBufferType.Mono)))
                    using (Bitmap image = new Bitmap(frame))
                        Assert.Equal(Color.Olive.ToArgb(), image.GetPixel(0, 0).ToArgb());
                });
                // A new window reads them back.
                Color[][] ramps = null;
                // A second window loads the saved settings. The ramps are copied while it is open.
                OnMainForm(form => ramps = Settings.Ramps.ToArray());
                Assert.Equal(FillMode.WireFrame, Settings.DXFillMode);
                Assert.Equal(Color.Olive.ToArgb(), Settings.DXSurfaceBackgroundColor.ToArgb());
                // One ramp was deleted and one was added at the end, which leaves three, with the
                // new one at index 2.
                Assert.Equal(3, ramps.Length);
                Assert.Equal(added.Select(c => c.ToArgb()), ramps[2].Select(c => c.ToArgb()));
                // Net change of one marker, whose size is the 20 x 20 image's.
                Assert.Equal(markers + 1, Settings.PointMarkers.Count);
                Assert.Equal(new Size(20, 20), Settings.PointMarkers[markers].Size);
            }
            finally
            {
                RestoreDefaultSettings();
            }
        }

        [Fact]
        public void OptionsKeepTheLastRampAndRefuseAnUnreadableMarker()
        {
            string broken = TestEnv.NewFile(".png");
            File.WriteAllText(broken, "not an image");
            // Reply adds each message box text it answers to this list.
            List<string> said = new List<string>();
            int markers = Settings.PointMarkers.Count;
            // The dialog is cancelled, so nothing done inside it is saved.
            OnMainForm(form => Answering(() => Call(form, "optionsToolStripMenuItem_Click"), Click("Cancel", dialog =>
            {
                // The last ramp stays; Delete then asks nothing.
                ListBox list = Get<ListBox>(dialog, "lbColorRamps");
                // Deletes ramps, answering Yes each time, until only one is left.
                while (list.Items.Count > 1)
                {
                    list.SelectedIndex = 0;
                    Answering(() => Call(dialog, "bSymDelete_Click"), Click("Yes"));
                }
                list.SelectedIndex = 0;
                // No answers are given: deleting the last ramp shows no dialog and leaves it in
                // place.
                Answering(() => Call(dialog, "bSymDelete_Click"));
                Assert.Equal(1, list.Items.Count);
                // Windows asks an owner-drawn list that has the focus and no rows to draw row -1.
                using (Graphics g = list.CreateGraphics())
                    Call(dialog, "lbColorRamps_DrawItem", list, new DrawItemEventArgs(g, list.Font, list.ClientRectangle, -1, DrawItemState.Focus));
                // The file exists but does not hold an image.
                MarkerLibraryUC library = Get<MarkerLibraryUC>(dialog, "markerLibraryUC1");
                Get<OpenFileDialog>(library, "openFileDialog").FileName = broken;
                // The load failure shows a message. Reply records its text and answers OK.
                Answering(() => Call(library, "bAdd_Click"), Click("Open"), Reply(said, "OK"));
            })));
            // The broken image adds no marker.
            Assert.Equal(markers, Settings.PointMarkers.Count);
            Assert.Equal(new[] { "Could not load the image!  Please select a valid image file." }, said);
        }
        // ---- Rules ----

        [Fact]
        public void ToolsAreExclusiveAndToggleOff()
        {
            WithTerrain(form =>
            {
                CoordinatesInfoForm info = Get<CoordinatesInfoForm>(form, "frmCoordinatesInfo");
                Form walk = Get<Form>(form, "frmWalkingTool");
                Call(form, "miElevation_Click");
                // Choosing Walking ends the elevation tool and hides its window.
                Call(form, "miWalking_Click");
                Assert.Equal(MainForm.Tools.Walk, form.ActiveTool);
                Assert.False(info.Visible);
                Assert.True(walk.Visible);
                // The toolbar and menu check marks follow the active tool.
                Assert.False(Get<ToolStripButton>(form, "tsbElevationInfo").Checked);
                Assert.True(Get<ToolStripMenuItem>(form, "miWalking").Checked);
                // No zooming while walking: the terrain sets the height.
                Assert.False(Get<ToolStripButton>(form, "tsbZoomIn").Enabled);
                // Home would zoom toward the target, but while walking the height must not change.
                float height = form.SpacePosition.Z;
                Press(form, Keys.Home);
                Assert.Equal(height, form.SpacePosition.Z);

                // The same tool again switches it off.
                Call(form, "miWalking_Click");
                // Choosing the active tool again leaves no tool active and hides its window.
                Assert.Equal(MainForm.Tools.None, form.ActiveTool);
                Assert.False(walk.Visible);

                // Closing a tool window ends its tool; the window is hidden, to be shown again.
                Call(form, "miElevation_Click");
                // Closing the window ends the tool but only hides the window, so the next click
                // shows the same instance.
                info.Close();
                Assert.Equal(MainForm.Tools.None, form.ActiveTool);
                Assert.False(info.IsDisposed);
                Call(form, "miElevation_Click");
                Assert.True(info.Visible);
            });
        }

        [Fact]
        public void AMissedPickAimsTheTargetOneExtentAhead()
        {
            WithTerrain(form =>
            {
                // The view takes the focus so that keys steer. DoEvents lets the focus change land
                // first.
                Get<Control>(form, "pDX").Focus();
                Application.DoEvents();
                // Keys steer only while the view has the focus: a bounded number of presses.
                for (int i = 0; i < 200 && form.SpaceAngles.Y < 0.9f * (float)Math.PI; i++)
                    Press(form, Keys.PageUp);
                // After the loop the tilt is at least 0.9π, looking up past the horizon.
                Assert.True(form.SpaceAngles.Y >= 0.9f * (float)Math.PI);
                Vector3 miss;
                // At the centre pixel the pick fails: it returns false and its out value is
                // Vector3.Empty.
                Assert.False(Get<TerrainLayer>(form, "terrainLayer").IdentifyPosition(Centre(form).X, Centre(form).Y, out miss));
                Assert.Equal(Vector3.Empty, miss);
                // Looking up past the horizon: a point ahead by the extent's size, at eye height.
                Press(form, Keys.Left);
                // After Left the heading is no longer 0, so the sin and cos terms below both
                // matter.
                Vector3 at = form.SpacePosition;
                float h = form.SpaceAngles.Z;
                // The target lies 200 ahead, the size of the extent, at eye height along (-sin h,
                // cos h). With h = 0 that is +Y, the same direction that Up moves.
                AssertNear(new Vector3(at.X - 200 * (float)Math.Sin(h), at.Y + 200 * (float)Math.Cos(h), at.Z), Get<Vector3>(form, "observerTarget"));
            });
        }
    }
}
