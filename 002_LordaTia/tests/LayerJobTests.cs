using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.DirectX;
using LordaTia;
using Xunit;

namespace LordaTia.Tests
{
    /// <summary>
    /// The layer jobs as the main window runs them: adding (the file the Add Layer dialog hands
    /// to LoadLayer), removing, showing, reordering and inspecting layers, and the layer
    /// properties, symbology and legend-class dialogs it opens.
    /// </summary>
    public class LayerJobTests
    {
        static T Get<T>(object owner, string field)
        {
            return (T)owner.GetType().GetField(field, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).GetValue(owner);
        }

        static object Run(object owner, string method, params object[] args)
        {
            try
            {
                return owner.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(owner, args);
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException;
            }
        }

        /// <summary>
        /// Runs call on the window's thread and answers, in order, the modal dialogs it opens
        /// (the wait dialog closes by itself); a dialog opened by an answer is answered next.
        /// </summary>
        static void Answering(Action call, params Action<Form>[] answers)
        {
            int next = 0;
            List<Form> answered = new List<Form>();
            using (Timer timer = new Timer { Interval = 50 })
            {
                timer.Tick += (s, e) =>
                {
                    if (next == answers.Length) return;
                    Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible && !(f is WaitForm));
                    if (dialog == null || answered.Contains(dialog)) return;
                    answered.Add(dialog);
                    answers[next++](dialog);
                };
                timer.Start();
                call();
            }
            Assert.Equal(answers.Length, next);
        }

        /// <summary>
        /// Answers a message box with result and keeps its text.
        /// </summary>
        static Action<Form> Reply(List<string> said, DialogResult result)
        {
            return box =>
            {
                said.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(box));
                box.DialogResult = result;
            };
        }

        static void Load(MainForm form, string file)
        {
            MainFormTests.Call(form, "LoadLayer", file);
        }

        /// <summary>
        /// A terrain on X 0..190, Y 10..300 (it takes in the TIN sample's extent); Z grows with
        /// the row and the column.
        /// </summary>
        static string Terrain()
        {
            return TestEnv.WriteAsc(21, 31, (r, c) => 10 + r + c);
        }

        static string TinData()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "001_BriveLia")))
                dir = Path.GetDirectoryName(dir);
            return Path.Combine(dir, "001_BriveLia", "tests", "tin", "tdenv.adf");
        }

        static string Image()
        {
            string file = TestEnv.NewFile(".png");
            using (Bitmap image = new Bitmap(20, 20, System.Drawing.Imaging.PixelFormat.Format24bppRgb))
                image.Save(file, System.Drawing.Imaging.ImageFormat.Png);
            return file;
        }

        static string PointsZ()
        {
            string file = TestEnv.WriteShp(11, TestEnv.Point(50, 100, 5), TestEnv.Point(120, 250, 7), TestEnv.Point(150, 60, 9));
            LayerTests.WriteDbf(file, 100, 200, 300);
            return file;
        }

        static string Square()
        {
            string file = TestEnv.WriteShp(5, TestEnv.Parts(false, new[] { 0 }, null, 20, 20, 0, 20, 60, 0, 60, 60, 0, 60, 20, 0, 20, 20, 0));
            LayerTests.WriteDbf(file, 12);
            return file;
        }

        static ListViewCheckBoxes List(MainForm form)
        {
            return Get<ListViewCheckBoxes>(form, "lvLayers");
        }

        static BaseLayer Select(MainForm form, BaseLayer layer)
        {
            ListView list = List(form);
            list.SelectedItems.Clear();
            list.Items.Cast<ListViewItem>().Single(i => i.Tag == layer).Selected = true;
            return layer;
        }

        static float[] Z(PointLayer points)
        {
            return points.Points.AllVertices.Select(v => v.Z).ToArray();
        }

        [Fact]
        public void AddLayerLoadsRasterTinShapesAndImage()
        {
            string[] files =
            {
                Terrain(), TinData(), PointsZ(),
                TestEnv.WriteShp(3, TestEnv.Parts(false, new[] { 0 }, null, 10, 20, 0, 100, 200, 0)),
                Square(),
                TestEnv.WriteShp(31, TestEnv.Parts(true, new[] { 0 }, new[] { 0 }, 30, 30, 1, 30, 40, 2, 40, 30, 3, 40, 40, 4)),
                Image()
            };
            MainFormTests.OnMainForm(form =>
            {
                foreach (string file in files)
                    Load(form, file);
                BaseLayer[] layers = form.Layers;
                Assert.Equal(new[] { typeof(TerrainLayer), typeof(TerrainLayer), typeof(PointLayer), typeof(LineLayer2), typeof(PolygonLayer), typeof(MeshLayer), typeof(ImageLayer) },
                    layers.Select(l => l.GetType()));
                // The TIN is read from the folder of the chosen file, and named after it.
                Assert.Equal("tin", layers[1].FileName);
                Assert.Equal(new[] { 100f, 200f, 200f, 300f }, new[] { layers[1].Extent.MinX, layers[1].Extent.MaxX, layers[1].Extent.MinY, layers[1].Extent.MaxY });
                // The first terrain is the one the view and the tools work on.
                Assert.Same(layers[0], Get<TerrainLayer>(form, "terrainLayer"));
                Assert.NotNull(form.Skybox);
                // Each terrain takes the next ramp; shapes get one colour or one marker; images none.
                Assert.Equal(Settings.Ramps[1], layers[1].Symbology.rampColorsTemplate);
                Assert.Equal(SymbologyType.PointMarker, layers[2].Symbology.Type);
                Assert.All(layers.Skip(3).Take(3), l => Assert.Equal(SymbologyClass.Single, l.Symbology.Class));
                Assert.Null(layers[6].Symbology);
                Assert.All(layers, l => Assert.Same(form.DXDevice, l.DXDevice));
                // The newest layer is on top of the list, all shown; the first stays selected.
                ListViewCheckBoxes list = List(form);
                Assert.Equal(layers.Reverse(), list.Items.Cast<ListViewItem>().Select(i => i.Tag));
                Assert.Equal(layers.Length, list.CheckedItems.Count);
                Assert.Same(layers[0], list.SelectedItems.Cast<ListViewItem>().Single().Tag);
            });
        }

        [Fact]
        public void AddLayerRefusesAShapeFirstAFarExtentAndAnUnreadableFile()
        {
            string points = PointsZ();
            string far = TestEnv.WriteShp(1, TestEnv.Point(5000, 5000), TestEnv.Point(5100, 5100));
            string bad = TestEnv.NewFile(".tif");
            File.WriteAllText(bad, "not a raster");
            string terrain = Terrain();
            List<string> said = new List<string>();
            MainFormTests.OnMainForm(form =>
            {
                Answering(() => Load(form, points), Reply(said, DialogResult.OK));
                Assert.Empty(form.Layers);
                Load(form, terrain);
                Answering(() => Load(form, far), Reply(said, DialogResult.OK));
                Answering(() => Load(form, bad), Reply(said, DialogResult.OK));
                Assert.Single(form.Layers);
                Assert.Single(List(form).Items);
            });
            Assert.Equal("First layer must be a terrain!  Load a terrain prior adding other layers", said[0]);
            Assert.Equal("Inconsistent extent!", said[1]);
            Assert.StartsWith("Could not load layer!", said[2]);
        }
    }
}
