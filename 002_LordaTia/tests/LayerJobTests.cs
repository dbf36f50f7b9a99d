/*
 * Drives MainForm end to end through its handler methods, reached by name, on small generated
 * data: a grid terrain, a three-point shapefile with heights and an attribute, three squares, a
 * line, a mesh and an image. Each test writes its files first and then runs its steps inside
 * OnMainForm. Dialogs are answered by passing Answering a handler for the dialog, and message
 * texts are collected through Reply so they can be checked once the form is gone. Layers are
 * loaded with a terrain first because the form refuses any other layer before one. Tests that
 * change Settings put them back in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.DirectX;
using LordaTia;
using Xunit;
using static LordaTia.Tests.MainFormTests;

namespace LordaTia.Tests
{
    /// <summary>
    /// The layer jobs as the main window runs them: adding (the file the Add Layer dialog hands
    /// to LoadLayer), removing, showing, reordering and inspecting layers, and the layer
    /// properties, symbology and legend-class dialogs it opens.
    /// </summary>
    public class LayerJobTests
    {
        static void Load(MainForm form, string file)
        {
            // Every layer in these tests is added this way, so each one goes through the same
            // refusals a user's choice meets: no terrain yet, a far extent, or an unreadable file.
            Call(form, "LoadLayer", file);
        }

        /// <summary>
        /// A terrain on X 0..200, Y 10..300 (it takes in the TIN sample's extent); Z grows with
        /// the row and the column.
        /// </summary>
        static string Terrain()
        {
            // The value 10 + row + column makes heights rise from 10 at the first corner to 60 at
            // the opposite one (10 + 20 + 30). A lowest height of 10 is what the extrusion walls
            // later reach down to.
            return TestEnv.WriteAsc(21, 31, (r, c) => 10 + r + c);
        }

        static string PointsZ()
        {
            // Shape type 11 is PointZ in the shapefile format. The Z values 5, 7 and 9 are the
            // heights the data itself carries, and they come back when the properties dialog picks
            // the shapefile as the Z source.
            string file = TestEnv.WriteShp(11, TestEnv.Point(50, 100, 5), TestEnv.Point(120, 250, 7), TestEnv.Point(150, 60, 9));
            // Gives the three points the attribute values 100, 200 and 300, which the tests read
            // back through the field they choose as height.
            LayerTests.WriteDbf(file, 100, 200, 300);
            return file;
        }

        /// <summary>
        /// Three squares on X 20..160, Y 20..60, with heights 10, 20 and 40 (names h10, h20, h40).
        /// </summary>
        static string Squares()
        {
            // One writer action per square; WriteShp takes them as the shape records.
            Action<BinaryWriter>[] squares = new Action<BinaryWriter>[3];
            for (int i = 0; i < 3; i++)
            {
                // The squares start 50 apart, at X 20, 70 and 120, and are each 40 wide. The last
                // one therefore ends at 160, which is the X range the legend test expects.
                double x = 20 + 50 * i;
                // Five vertices per square, the fifth repeating the first so the ring is closed.
                squares[i] = TestEnv.Parts(false, new[] { 0 }, null, x, 20, 0, x, 60, 0, x + 40, 60, 0, x + 40, 20, 0, x, 20, 0);
            }
            // Shape type 5 is a polygon in the shapefile format.
            string file = TestEnv.WriteShp(5, squares);
            // Heights 10, 20 and 40 are what the classification tests split into equal classes.
            LayerTests.WriteDbf(file, 10, 20, 40);
            return file;
        }

        static ListViewCheckBoxes List(MainForm form)
        {
            return Get<ListViewCheckBoxes>(form, "lvLayers");
        }

        static BaseLayer Select(MainForm form, BaseLayer layer)
        {
            // The selection is cleared first so that only the given layer ends up selected. Single
            // throws if no item, or more than one item, has that layer as its Tag.
            ListView list = List(form);
            list.SelectedItems.Clear();
            list.Items.Cast<ListViewItem>().Single(i => i.Tag == layer).Selected = true;
            return layer;
        }

        static float[] Z(PointLayer points)
        {
            // Reads the heights the layer holds now, after any Z source or scale set through the
            // properties dialog.
            return points.Points.AllVertices.Select(v => v.Z).ToArray();
        }

        [Fact]
        public void AddLayerLoadsRasterTinShapesAndImage()
        {
            // The order here is the load order and thus the layer order asserted below: two
            // terrains, PointZ, a line (type 3), polygons, a multipatch (type 31) and an image.
            string[] files =
            {
                Terrain(), TestEnv.TinDataFile, PointsZ(),
                TestEnv.WriteShp(3, TestEnv.Parts(false, new[] { 0 }, null, 10, 20, 0, 100, 200, 0)),
                Squares(),
                TestEnv.WriteShp(31, TestEnv.Parts(true, new[] { 0 }, new[] { 0 }, 30, 30, 1, 30, 40, 2, 40, 30, 3, 40, 40, 4)),
                TestEnv.WriteImage(PixelFormat.Format24bppRgb)
            };
            OnMainForm(form =>
            {
                Load(form, files[0]);
                Load(form, files[1]);
                // The second terrain's minimap leaves the view's target as the next frame has it.
                Vector3 target = Get<Vector3>(form, "observerTarget");
                // Refresh makes the panel draw at once, so DetermineObserverTarget then works on
                // the state that drawing leaves behind.
                Get<Control>(form, "pDX").Refresh();
                Call(form, "DetermineObserverTarget");
                Assert.Equal(Get<Vector3>(form, "observerTarget"), target);
                foreach (string file in files.Skip(2))
                    Load(form, file);
                BaseLayer[] layers = form.Layers;
                Assert.Equal(new[] { typeof(TerrainLayer), typeof(TerrainLayer), typeof(PointLayer), typeof(LineLayer2), typeof(PolygonLayer), typeof(MeshLayer), typeof(ImageLayer) },
                    layers.Select(l => l.GetType()));
                // The TIN is read from the folder of the chosen file, and named after it.
                Assert.Equal("tin", layers[1].FileName);
                // The TIN's extent X 100..200, Y 200..300 lies inside the first terrain's X
                // 0..200, Y 10..300, so the extent check accepts it.
                Assert.Equal(new[] { 100f, 200f, 200f, 300f }, new[] { layers[1].Extent.MinX, layers[1].Extent.MaxX, layers[1].Extent.MinY, layers[1].Extent.MaxY });
                // The first terrain is the one the view and the tools work on.
                Assert.Same(layers[0], Get<TerrainLayer>(form, "terrainLayer"));
                // A skybox exists once a terrain is loaded; removing the terrain later sets it
                // back to null.
                Assert.NotNull(form.Skybox);
                // Each terrain takes the next ramp; shapes get one colour or one marker; images none.
                Assert.Equal(Settings.Ramps[1], layers[1].Symbology.rampColorsTemplate);
                Assert.Equal(SymbologyType.PointMarker, layers[2].Symbology.Type);
                // Skip(3).Take(3) picks the line, polygon and mesh layers.
                Assert.All(layers.Skip(3).Take(3), l => Assert.Equal(SymbologyClass.Single, l.Symbology.Class));
                Assert.Null(layers[6].Symbology);
                Assert.All(layers, l => Assert.Same(form.DXDevice, l.DXDevice));
                // The newest layer is on top of the list, all shown; the first stays selected.
                ListViewCheckBoxes list = List(form);
                // Reversed because the newest layer is listed first.
                Assert.Equal(layers.Reverse(), list.Items.Cast<ListViewItem>().Select(i => i.Tag));
                Assert.Equal(layers.Length, list.CheckedItems.Count);
                Assert.Same(layers[0], list.SelectedItems.Cast<ListViewItem>().Single().Tag);
            });
            // The image's tiles go again: the cache then holds only the load task tests' own.
            FileCacheHelper cache = new FileCacheHelper();
            // A file's tiles sit in a cache folder named by its hash key, so deleting that folder
            // removes only this image's tiles.
            Directory.Delete(Path.Combine(cache.CacheFolder, cache.GetCacheHashKey(files[6])), true);
        }

        [Fact]
        public void AddLayerRefusesAShapeFirstAFarExtentAndAnUnreadableFile()
        {
            string points = PointsZ();
            // Shape type 1 points at 5000 and 5100, far outside the terrain's X 0..200, Y 10..300,
            // so the extent check refuses them once the terrain is loaded.
            string far = TestEnv.WriteShp(1, TestEnv.Point(5000, 5000), TestEnv.Point(5100, 5100));
            // Read by GDAL, refused by the load task in the wait dialog.
            string bad = TestEnv.WriteImage(PixelFormat.Format32bppArgb);
            string terrain = Terrain();
            List<string> said = new List<string>();
            OnMainForm(form =>
            {
                // Loaded before any terrain, so the layer is refused and the message box is closed
                // with OK.
                Answering(() => Load(form, points), Reply(said, "OK"));
                Assert.Empty(form.Layers);
                Load(form, terrain);
                Answering(() => Load(form, far), Reply(said, "OK"));
                Answering(() => Load(form, bad), Reply(said, "OK"));
                // Each refused load leaves neither a layer nor a list item behind; only the
                // terrain remains.
                Assert.Single(form.Layers);
                Assert.Single(List(form).Items);
            });
            // The collected texts are in the order of the refusals above: no terrain first, then
            // the extent, then the image's band count.
            Assert.Equal("First layer must be a terrain!  Load a terrain prior adding other layers", said[0]);
            Assert.Equal("Inconsistent extent!", said[1]);
            Assert.Equal("Could not load layer!  Error details: \n\nRaster dataset has got unsupported number of bands.", said[2]);
        }

        [Fact]
        public void RemoveLayerDropsTheGraphicsLayerTheTerrainAndTheLastLayer()
        {
            string terrainFile = Terrain();
            string pointsFile = PointsZ();
            List<string> said = new List<string>();
            OnMainForm(form =>
            {
                Load(form, terrainFile);
                Load(form, pointsFile);
                BaseLayer terrain = form.Layers[0];
                BaseLayer points = form.Layers[1];
                // The graphics layer tool adds a third layer and shows its form, which is why
                // three layers are counted below.
                form.SetActiveTool(MainForm.Tools.GraphicsLayer);
                BaseLayer graphics = Get<GraphPointLayer>(form, "graphLayer");
                Form graphicsForm = Get<Form>(form, "frmGraphicsLayer");
                Assert.True(graphicsForm.Visible);

                // Answering No keeps the layer.
                Select(form, graphics);
                // Answering No leaves all three layers in place.
                Answering(() => Call(form, "tsbDeleteLayer_Click"), Reply(said, "No"));
                Assert.Equal(3, form.Layers.Length);
                // Removing the graphics layer also hides its form and sets the active tool back to
                // None.
                Answering(() => Call(form, "tsbDeleteLayer_Click"), Reply(said, "Yes"));
                Assert.Null(Get<GraphPointLayer>(form, "graphLayer"));
                Assert.False(graphicsForm.Visible);
                Assert.Equal(MainForm.Tools.None, form.ActiveTool);

                // The Delete key in the list removes the terrain; the points stay, the tools go.
                Select(form, terrain);
                // The key handler gets the list as sender, the same as a real key press in it.
                Answering(() => Call(form, "lvLayers_KeyDown", List(form), new KeyEventArgs(Keys.Delete)), Reply(said, "Yes"));
                Assert.Equal(new[] { points }, form.Layers);
                Assert.Null(Get<TerrainLayer>(form, "terrainLayer"));
                Assert.Null(form.Skybox);
                Assert.False(Get<ToolStripButton>(form, "tsbWalk").Enabled);
                // The view still draws, with the skybox option on, and zooms to the points.
                Settings.SkyBox = true;
                try
                {
                    // Drawing with no terrain and no skybox object must not fail, even with the
                    // skybox option on.
                    form.SetObserverPosition(new Vector3(60, 100, 50));
                    form.RefreshScene();
                }
                finally
                {
                    Settings.SkyBox = false;
                }
                Select(form, points);
                Call(form, "miZoomToLayer_Click");
                // 100 is the midpoint of the points' X range, 50 to 150.
                Assert.Equal(100f, form.SpacePosition.X, 3);
                // The minimap still sets the observer.
                Call(form, "pbMap_MouseClick", null, new MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0));
                Call(form, "miMMSetObserver_Click");
                Assert.Equal(form.MapToSpace(10, 10).X, form.SpacePosition.X);

                // The last layer takes the view back to its start.
                Select(form, points);
                Answering(() => Call(form, "tsbDeleteLayer_Click"), Reply(said, "Yes"));
                Assert.Empty(form.Layers);
                Assert.Empty(List(form).Items);
                // On the empty minimap it moves nothing.
                Call(form, "pbMap_MouseClick", null, new MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0));
                Call(form, "miMMSetObserver_Click");
                Assert.Equal(new Vector3(0, 0, 0), Get<Vector3>(form, "spacePosition"));
                Assert.Equal(0f, Get<float>(form, "maxDeltaX"));
            });
            // Every confirmation, whether answered Yes or No, asked with the same text.
            Assert.All(said, s => Assert.Equal("Do you really want to remove the selected layers and all their settings?", s));
        }

        [Fact]
        public void UncheckedLayerIsLeftOutOfTheScene()
        {
            string terrainFile = Terrain();
            string pointsFile = PointsZ();
            OnMainForm(form =>
            {
                Load(form, terrainFile);
                Load(form, pointsFile);
                // Items[0] is the point layer, since the newest layer is listed first.
                ListViewItem item = List(form).Items[0];
                // Only the point layer sets the device's point size when it is drawn.
                form.DXDevice.RenderState.PointSize = 0;
                item.Checked = false;
                Assert.Equal(0f, form.DXDevice.RenderState.PointSize);
                // Checking the item again draws the points at once, which sets the point size.
                item.Checked = true;
                Assert.NotEqual(0f, form.DXDevice.RenderState.PointSize);
            });
        }

        static DragEventArgs DragAt(ListView list, ListViewItem target)
        {
            // Aims at the centre of the item's bounds, turned into screen coordinates.
            Rectangle r = target.Bounds;
            Point at = list.PointToScreen(new Point(r.X + r.Width / 2, r.Y + r.Height / 2));
            // Carries the list's selected items as the drag data, allowing Move and starting with
            // no effect, so the handler must set the effect itself.
            return new DragEventArgs(new DataObject(list.SelectedItems), 0, at.X, at.Y, DragDropEffects.Move, DragDropEffects.None);
        }

        [Fact]
        public void DraggingALayerMovesItInTheListAndTheDrawingOrder()
        {
            string[] files = { Terrain(), PointsZ(), Squares() };
            OnMainForm(form =>
            {
                foreach (string file in files)
                    Load(form, file);
                BaseLayer[] layers = form.Layers;
                ListViewCheckBoxes list = List(form);
                // The terrain, loaded first, is the bottom item, Items[2].
                Select(form, layers[0]);
                // Over one of the dragged items the drop is refused.
                DragEventArgs over = DragAt(list, list.Items[2]);
                Call(form, "lvLayers_DragOver", list, over);
                Assert.Equal(DragDropEffects.None, over.Effect);
                // The terrain, dragged onto the top item, goes to the top.
                over = DragAt(list, list.Items[0]);
                Call(form, "lvLayers_DragOver", list, over);
                Assert.Equal(DragDropEffects.Move, over.Effect);
                // A file dragged in from outside is refused.
                over = new DragEventArgs(new DataObject(DataFormats.FileDrop, new[] { files[0] }), 0, over.X, over.Y, DragDropEffects.Move, DragDropEffects.Move);
                Call(form, "lvLayers_DragOver", list, over);
                Assert.Equal(DragDropEffects.None, over.Effect);
                // Dropping on the top item moves the terrain there: squares, points, terrain
                // becomes terrain, squares, points.
                Call(form, "lvLayers_DragDrop", list, DragAt(list, list.Items[0]));
                Assert.Equal(new[] { layers[0], layers[2], layers[1] }, list.Items.Cast<ListViewItem>().Select(i => i.Tag));
                // The moved item stays checked, so every layer is still shown.
                Assert.Equal(new[] { layers[0], layers[2], layers[1] }, list.CheckedItems.Cast<ListViewItem>().Select(i => i.Tag));
                // The Layers array keeps its load order after the drop.
                Assert.Equal(layers, form.Layers);
            });
        }

        [Fact]
        public void SelectingALayerShowsItsBoundingBoxAndLegend()
        {
            string terrainFile = Terrain();
            string squaresFile = Squares();
            OnMainForm(form =>
            {
                Load(form, terrainFile);
                Load(form, squaresFile);
                ListView info = Get<ListView>(form, "lvGeneralInfo");
                ListView legend = Get<ListView>(form, "lvSymbology");
                Select(form, form.Layers[1]);
                // The squares' bounds are shown with three decimals, X first and then Y.
                Assert.Equal(new[] { "X: (20.000;  160.000)", "Y: (20.000;  60.000)" }, info.Items.Cast<ListViewItem>().Take(2).Select(i => i.Text));
                Assert.All(info.Items.Cast<ListViewItem>(), i => Assert.Equal("Bounding Box", i.Group.Header));
                // The squares have a single class, so the legend has one entry.
                Assert.Single(legend.Items);
                Select(form, form.Layers[0]);
                Assert.Equal("X: (0.000;  200.000)", info.Items[0].Text);
                // The terrain's legend shows 10 classes.
                Assert.Equal(10, legend.Items.Count);
                // With nothing selected, the info and legend lists both empty.
                List(form).SelectedItems.Clear();
                Assert.Empty(info.Items);
                Assert.Empty(legend.Items);
            });
        }

        /// <summary>
        /// Opens the selected layer's properties as the menu does and sets them as the user would,
        /// then OK.
        /// </summary>
        static void Properties(MainForm form, Action<LayerPropertiesForm> set)
        {
            // Checking for OK makes sure the dialog accepted the values, so the caller's later
            // checks see them applied and not a dialog left open.
            Answering(() => Call(form, "miLayerProperties_Click"), dialog =>
            {
                set((LayerPropertiesForm)dialog);
                Call(dialog, "bOK_Click");
                Assert.Equal(DialogResult.OK, dialog.DialogResult);
            });
        }

        [Fact]
        public void LayerPropertiesTakeZFromAValueATerrainAnAttributeOrTheData()
        {
            string terrainFile = Terrain();
            string pointsFile = PointsZ();
            OnMainForm(form =>
            {
                Load(form, terrainFile);
                Load(form, pointsFile);
                TerrainLayer terrain = (TerrainLayer)form.Layers[0];
                PointLayer points = (PointLayer)Select(form, form.Layers[1]);

                Properties(form, d =>
                {
                    // A user-defined Z sets the same height, 7, on all three points.
                    Get<RadioButton>(d, "rbUserDefined").PerformClick();
                    Get<NumericUpDown>(d, "nudUserDefinedZ").Value = 7;
                });
                Assert.Equal(new[] { 7f, 7f, 7f }, Z(points));

                Properties(form, d =>
                {
                    Get<RadioButton>(d, "rbFromLayer").PerformClick();
                    Assert.Same(terrain, Get<ComboBox>(d, "cbZFromLayer").SelectedItem);
                    Get<NumericUpDown>(d, "nudZFromLayerOffset").Value = 5;
                });
                // Expected heights are the terrain's height under each point plus the offset 5.
                // GetZValue must succeed because all three points lie on the terrain.
                float[] draped = points.Points.AllVertices.Select(v => { float z; Assert.True(terrain.GetZValue(v.X, v.Y, out z)); return z + 5; }).ToArray();
                Assert.Equal(draped, Z(points));
                Assert.Equal(ZValues.FromLayer, points.ZValues);

                Properties(form, d =>
                {
                    // The dialog opens on the drape it was left with.
                    Assert.True(Get<RadioButton>(d, "rbFromLayer").Checked);
                    Assert.Equal(5m, Get<NumericUpDown>(d, "nudZFromLayerOffset").Value);
                    // Without an attribute chosen, OK keeps the dialog open.
                    Get<RadioButton>(d, "rbZFromAttr").Checked = true;
                    Call(d, "bOK_Click");
                    Assert.Equal(DialogResult.None, d.DialogResult);
                    // Choosing the field gives the points its values, 100, 200 and 300.
                    Get<ComboBox>(d, "cbZFromAttributeName").SelectedItem = "height";
                });
                Assert.Equal(new[] { 100f, 200f, 300f }, Z(points));
                Assert.Equal("height", points.ZValuesFromAttrName);

                // Back to the Z values stored in the file: 5, 7 and 9.
                Properties(form, d => Get<RadioButton>(d, "rbShapefile").PerformClick());
                Assert.Equal(new[] { 5f, 7f, 9f }, Z(points));
                Assert.Equal(ZValues.FromShapeFile, points.ZValues);
            });
        }

        [Fact]
        public void LayerPropertiesExtrudeScaleZAndSimplifyTheTerrain()
        {
            string[] files = { Terrain(), PointsZ(), Squares() };
            OnMainForm(form =>
            {
                // A terrain with more faces than the option allows is simplified as it loads.
                Settings.AutoSimplifyLayers = true;
                // The terrain has more than 600 faces, so it loads simplified to 600, as
                // SimplifiedCount shows below.
                Settings.AutoSimplifyLayersFaces = 600;
                try
                {
                    Load(form, files[0]);
                }
                finally
                {
                    Settings.AutoSimplifyLayers = false;
                }
                Load(form, files[1]);
                Load(form, files[2]);
                TerrainLayer terrain = (TerrainLayer)form.Layers[0];
                PointLayer points = (PointLayer)form.Layers[1];
                BaseLayer squares = form.Layers[2];

                // Apply builds the walls at once and adds their symbology page.
                Select(form, squares);
                bool extrusionPage = false;
                Properties(form, d =>
                {
                    Get<CheckBox>(d, "cbExtrusion").Checked = true;
                    // Apply builds the extrusion while the dialog stays open, so the extrusion
                    // symbology page can be checked in the same dialog.
                    Call(d, "bApply_Click");
                    extrusionPage = Get<TabControl>(d, "tcOptions").TabPages.Contains(Get<TabPage>(d, "tpExtrusionSymbology"));
                });
                Assert.True(extrusionPage);
                Assert.True(squares.Extrusion);
                Assert.IsType<MeshLayer>(squares.ExtrudedLayer);
                Properties(form, d =>
                {
                    // Reopening shows that the page stays while extrusion is still on; unchecking
                    // it and pressing OK then drops the extruded layer.
                    extrusionPage = Get<TabControl>(d, "tcOptions").TabPages.Contains(Get<TabPage>(d, "tpExtrusionSymbology"));
                    Get<CheckBox>(d, "cbExtrusion").Checked = false;
                });
                Assert.True(extrusionPage);
                Assert.Null(squares.ExtrudedLayer);

                // A zero scale keeps the dialog open; 2 doubles the original heights, and the
                // points' walls are lines from there to the terrain's lowest point.
                Select(form, points);
                Properties(form, d =>
                {
                    Get<CheckBox>(d, "cbZScale").Checked = true;
                    // A scale of 0 is refused and the dialog stays open; 2 is then set and
                    // accepted.
                    Get<NumericUpDown>(d, "nudZScale").Value = 0;
                    Call(d, "bOK_Click");
                    Assert.Equal(DialogResult.None, d.DialogResult);
                    Get<NumericUpDown>(d, "nudZScale").Value = 2;
                    Get<CheckBox>(d, "cbExtrusion").Checked = true;
                });
                // Scale 2 on the stored heights 5, 7 and 9 gives 10, 14 and 18.
                Assert.Equal(new[] { 10f, 14f, 18f }, Z(points));
                // Each wall is a two-vertex line from a point's height down to 10, the terrain's
                // lowest height (10 + 0 + 0).
                Assert.Equal(new[] { 10f, 10f, 14f, 10f, 18f, 10f }, ((LineLayer2)points.ExtrudedLayer).Lines.SelectMany(l => l.PointsData.Select(v => v.Z)));

                // The dialog shows the share of faces kept; a quarter of them.
                int faces = terrain.BufferedData.Indices.Count / 3;
                Assert.Equal(600, terrain.SimplifiedCount);
                decimal shown = 0;
                Select(form, terrain);
                Properties(form, d =>
                {
                    shown = Get<NumericUpDown>(d, "nudMaxFaces").Value;
                    Get<NumericUpDown>(d, "nudMaxFaces").Value = 25;
                });
                // The dialog shows the share kept as a rounded percentage, 600 × 100 / faces; for
                // example, 1200 faces would show 50.
                Assert.Equal(Math.Round(60000m / faces), shown);
                // 25 percent keeps a quarter of the faces, using integer division.
                Assert.Equal(faces / 4, terrain.SimplifiedCount);
                // All of them again, and the terrain's heights doubled.
                Properties(form, d =>
                {
                    Get<NumericUpDown>(d, "nudMaxFaces").Value = 100;
                    Get<CheckBox>(d, "cbZScale").Checked = true;
                    Get<NumericUpDown>(d, "nudZScale").Value = 2;
                });
                // At 100 percent the terrain is no longer simplified.
                Assert.False(terrain.Simplified);
                // The drawn vertices are the buffered heights doubled by the Z scale of 2.
                Assert.Equal(terrain.BufferedData.AllVertices.Select(v => v.Z * 2), terrain.PositionTexturedVertices.Select(v => v.Z));
            });
        }

        /// <summary>
        /// The symbology page of the layer dialog.
        /// </summary>
        static SymbologyControl Symbology(LayerPropertiesForm dialog)
        {
            // Switches the dialog to the symbology tab as a user would, then returns the control
            // on it.
            Get<TabControl>(dialog, "tcOptions").SelectedTab = Get<TabPage>(dialog, "tpSymbology2");
            return Get<SymbologyControl>(dialog, "symbologyControl");
        }

        [Fact]
        public void SymbologyPageClassifiesByAFieldWithARampOrUniqueValues()
        {
            string terrainFile = Terrain();
            string squaresFile = Squares();
            List<string> said = new List<string>();
            OnMainForm(form =>
            {
                Load(form, terrainFile);
                Load(form, squaresFile);
                BaseLayer squares = Select(form, form.Layers[1]);

                Properties(form, d =>
                {
                    SymbologyControl page = Symbology(d);
                    Get<ComboBox>(page, "cbSymbologyClass").SelectedValue = SymbologyClass.Classified;
                    Get<ComboBox>(page, "cbRampField").SelectedItem = "height";
                    Get<NumericUpDown>(page, "nudClasses").Value = 3;
                    // Classify splits the height field into 3 classes, and ramp 1 is then chosen
                    // for their colours.
                    Get<Button>(page, "bClassify").PerformClick();
                    Get<ComboBox>(page, "cbColorRamp").SelectedIndex = 1;
                });
                Symbology2 s = squares.Symbology;
                Assert.Equal(SymbologyClass.Classified, s.Class);
                Assert.Equal("height", s.FieldName);
                // Three equal classes over heights 10 to 40 are each 10 wide: 10–20, 20–30 and
                // 30–40. The list holds the three lower bounds plus the last upper bound.
                Assert.Equal(new[] { 10f, 20f, 30f, 40f }, s.rampRangeFloat.Select(r => r.ValueFrom).Concat(new[] { s.rampRangeFloat[2].ValueTo }));
                Assert.Equal(Settings.Ramps[1], s.rampColorsTemplate);
                // One legend entry per class.
                Assert.Equal(3, Get<ListView>(form, "lvSymbology").Items.Count);

                Properties(form, d => Get<ComboBox>(Symbology(d), "cbSymbologyClass").SelectedValue = SymbologyClass.UniqueValues);
                // Unique values come from the squares' names, one class each.
                Assert.Equal(new[] { "h10", "h20", "h40" }, squares.Symbology.rampRangeString.Select(r => r.ValueFrom));

                // A texture with no image chosen is refused, and Cancel keeps the symbology.
                Answering(() => Call(form, "miLayerProperties_Click"), d =>
                {
                    // Texture with no image chosen: the OK is refused with a message, and the
                    // dialog is then closed with Cancel.
                    Get<ComboBox>(Symbology((LayerPropertiesForm)d), "cbSymbologyType").SelectedValue = SymbologyType.Texture;
                    Answering(() => Call(d, "bOK_Click"), Reply(said, "OK"));
                    Assert.Equal(DialogResult.None, d.DialogResult);
                    d.DialogResult = DialogResult.Cancel;
                });
                // Cancel leaves the symbology type as it was, a colour.
                Assert.Equal(SymbologyType.Color, squares.Symbology.Type);
            });
            Assert.Equal(new[] { "Image symbol is not set.  Please select an image." }, said);
        }

        [Fact]
        public void NewRampBesideTheRampListIsKeptAndChosen()
        {
            string terrainFile = Terrain();
            Color[] added = { Color.Red, Color.Lime, Color.Blue };
            // The ramp count before the test; the new ramp's index will be this count.
            int ramps = Settings.Ramps.Count;
            try
            {
                OnMainForm(form =>
                {
                    Load(form, terrainFile);
                    BaseLayer terrain = Select(form, form.Layers[0]);
                    Properties(form, d =>
                    {
                        SymbologyControl page = Symbology(d);
                        // From the last, dummy item ("Custom ramp").
                        ComboBox list = Get<ComboBox>(page, "cbColorRamp");
                        // The new-ramp button is used while the last combo item is chosen.
                        list.SelectedIndex = list.Items.Count - 1;
                        // Cancel adds nothing.
                        Answering(() => Get<Button>(page, "bNewColorRamp").PerformClick(), Click("Cancel"));
                        Assert.Equal(ramps, Settings.Ramps.Count);
                        // Three colours are put into the ramp dialog and its preview is updated
                        // before OK.
                        Answering(() => Get<Button>(page, "bNewColorRamp").PerformClick(), Click("OK", ramp =>
                        {
                            Get<List<Color>>(ramp, "colors").AddRange(added);
                            Call(ramp, "UpdatePreview");
                        }));
                        // The new ramp is chosen, and the combo holds the old ramps, the new one
                        // and the dummy item, hence ramps + 2.
                        Assert.Equal(ramps, list.SelectedIndex);
                        Assert.Equal(ramps + 2, list.Items.Count);
                    });
                    Assert.Equal(ramps + 1, Settings.Ramps.Count);
                    Assert.Equal(added, Settings.Ramps[ramps]);
                    Assert.Equal(added, terrain.Symbology.rampColorsTemplate);
                    // The layer's colours are the new ramp spread over its classes.
                    Assert.Equal(Toolbox.CreateGradient(added, terrain.Symbology.ClassCount), terrain.Symbology.rampColors);
                });
                // A restart reads it back.
                Settings.LoadConfiguration();
                // Compared as ARGB values, since Color equality also compares names and Color.Red
                // does not equal the same colour read back from numbers.
                Assert.Equal(added.Select(c => c.ToArgb()), Settings.Ramps[ramps].Select(c => c.ToArgb()));
            }
            finally
            {
                // Puts the settings back to their defaults, dropping the added ramp.
                ViewToolJobTests.RestoreDefaultSettings();
            }
        }

        /// <summary>
        /// Double-clicks a class of the legend on the symbology page and edits it.
        /// </summary>
        static void EditClass(SymbologyControl page, int index, Action<Form> edit)
        {
            ListView legend = Get<ListView>(page, "lvLegend");
            Rectangle r = legend.Items[index].Bounds;
            // Double-clicks 5 pixels in from the item's left edge, at half its height, so that
            // position lands on the item at index.
            Answering(() => Call(page, "lvLegend_MouseDoubleClick", legend, new MouseEventArgs(MouseButtons.Left, 2, r.X + 5, r.Y + r.Height / 2, 0)), edit);
        }

        [Fact]
        public void EditingALegendClassSetsItsRangeColourTextureOrMarker()
        {
            string[] files = { Terrain(), Squares(), PointsZ() };
            string texture = TestEnv.WriteImage(PixelFormat.Format24bppRgb);
            string broken = TestEnv.NewFile(".png");
            File.WriteAllText(broken, "not an image");
            List<string> said = new List<string>();
            OnMainForm(form =>
            {
                foreach (string file in files)
                    Load(form, file);
                BaseLayer squares = Select(form, form.Layers[1]);
                Properties(form, d =>
                {
                    SymbologyControl page = Symbology(d);
                    Get<ComboBox>(page, "cbSymbologyClass").SelectedValue = SymbologyClass.Classified;
                    Get<ComboBox>(page, "cbRampField").SelectedItem = "height";
                    Get<NumericUpDown>(page, "nudClasses").Value = 3;
                    Get<Button>(page, "bClassify").PerformClick();
                    EditClass(page, 1, edit =>
                    {
                        // An empty range is refused.
                        Get<NumericUpDown>(edit, "nudTo").Value = Get<NumericUpDown>(edit, "nudFrom").Value;
                        Answering(() => Call(edit, "bOK_Click"), Reply(said, "OK"));
                        Assert.Equal(DialogResult.None, edit.DialogResult);
                        // Setting class 1 to 15..35 also moves its neighbours' bounds: class 0
                        // becomes 10–15 and class 2 becomes 35–40, as asserted below.
                        Get<NumericUpDown>(edit, "nudFrom").Value = 15;
                        Get<NumericUpDown>(edit, "nudTo").Value = 35;
                        Answering(() => Call(edit, "bLoad_Click"), colours =>
                        {
                            // Sets the colour on the edit form's colour dialog, then closes that
                            // dialog with OK.
                            Get<ColorDialog>(edit, "colorDialog").Color = Color.FromArgb(255, 1, 2, 3);
                            colours.DialogResult = DialogResult.OK;
                        });
                        Call(edit, "bOK_Click");
                    });
                });
                Symbology2 s = squares.Symbology;
                Assert.Equal(new[] { 10f, 15f, 35f }, s.rampRangeFloat.Select(r => r.ValueFrom));
                Assert.Equal(new[] { 15f, 35f, 40f }, s.rampRangeFloat.Select(r => r.ValueTo));
                Assert.Equal(Color.FromArgb(255, 1, 2, 3), s.rampColors[1]);
                // The edit left the custom ramp chosen; classifying again takes the first ramp once.
                Properties(form, d =>
                {
                    SymbologyControl page = Symbology(d);
                    Get<NumericUpDown>(page, "nudClasses").Value = 4;
                    Get<Button>(page, "bClassify").PerformClick();
                });
                // Four classes now take their colours from Ramps[0].
                Assert.Equal(Toolbox.CreateGradient(Settings.Ramps[0], 4), squares.Symbology.rampColors);

                // One texture from a file; its folder is where the next one is looked for.
                Properties(form, d =>
                {
                    SymbologyControl page = Symbology(d);
                    Get<ComboBox>(page, "cbSymbologyType").SelectedValue = SymbologyType.Texture;
                    Get<ComboBox>(page, "cbSymbologyClass").SelectedValue = SymbologyClass.Single;
                    EditClass(page, 0, edit =>
                    {
                        // The path typed into Mono's file dialog, then Open; a file that is no
                        // image is refused first.
                        Answering(() => Call(edit, "bLoad_Click"), Click("Open", chooser =>
                            Get<ComboBox>(Get<OpenFileDialog>(edit, "openFileDialog"), "fileNameComboBox").Text = broken), Reply(said, "OK"));
                        Answering(() => Call(edit, "bLoad_Click"), Click("Open", chooser =>
                            Get<ComboBox>(Get<OpenFileDialog>(edit, "openFileDialog"), "fileNameComboBox").Text = texture));
                        Call(edit, "bOK_Click");
                    });
                });
                Assert.Equal(SymbologyType.Texture, squares.Symbology.Type);
                Assert.Equal(new[] { texture }, squares.Symbology.rampBitmapFileNames);
                // The texture's folder becomes the default folder for the next texture chosen.
                Assert.Equal(Path.GetDirectoryName(texture), Settings.DefaultFolderTextures);

                // A marker from the library, and its size.
                PointLayer points = (PointLayer)Select(form, form.Layers[2]);
                Properties(form, d => EditClass(Symbology(d), 0, edit =>
                {
                    // Closing the marker library with OK picks marker 0, and the track bar then
                    // sets its size to 7.
                    Answering(() => Call(edit, "bLoad_Click"), markers => markers.DialogResult = DialogResult.OK);
                    Get<TrackBar>(edit, "tbPMSize").Value = 7;
                    Call(edit, "bOK_Click");
                }));
                Assert.Equal(new[] { 0 }, points.Symbology.rampPointMarkers);
                Assert.Equal(new[] { 7 }, points.Symbology.rampPointMarkerSizes);
            });
            // The two messages come from the empty range and the file that is not an image; the
            // texture refusal in the earlier test ran on its own list.
            Assert.Equal(new[] { "Please enter a valid range!", "Could not load the image!  Please select a valid image file." }, said);
        }
    }
}
