using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.DirectX;
using LordaTia;
using Xunit;

namespace LordaTia.Tests
{
    /// <summary>
    /// The File and Help jobs on the main window: new, open, save, save as, the save prompt,
    /// exit, a file on the command line, export, and the Help menu.
    /// </summary>
    public class ProjectJobTests
    {
        static T Field<T>(Form form, string name)
        {
            return (T)typeof(MainForm).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
        }

        static void SetField(Form form, string name, object value)
        {
            typeof(MainForm).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, value);
        }

        /// <summary>
        /// Clicks the enabled button of that text on the next dialog that shows one (a message
        /// box, a file dialog, a form); the list receives the dialog's texts.
        /// </summary>
        static List<string> Answer(string button)
        {
            List<string> seen = new List<string>();
            Timer timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                foreach (Form dialog in Application.OpenForms.Cast<Form>().ToArray())
                {
                    Button b = dialog.Controls.OfType<Button>().FirstOrDefault(c => c.Visible && c.Enabled && c.Text == button);
                    if (b == null)
                        continue;
                    timer.Stop();
                    // A message box draws its text, a form shows it in labels.
                    seen.AddRange(dialog.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                        .Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(dialog)));
                    seen.AddRange(dialog.Controls.OfType<Label>().Select(l => l.Text));
                    b.PerformClick();
                    return;
                }
            };
            timer.Start();
            return seen;
        }

        static List<BaseLayer> Layers(Form form)
        {
            return Field<List<BaseLayer>>(form, "layers");
        }

        static string[] ListedNames(Form form)
        {
            return Field<ListView>(form, "lvLayers").Items.Cast<ListViewItem>().Select(i => i.Text).ToArray();
        }

        static string Terrain()
        {
            return TestEnv.WriteAsc(5, 5, (r, c) => 10 + 10 * r + c);
        }

        static string TinDataFile
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tin", "tdenv.adf"); }
        }

        /// <summary>
        /// Point Graphics on, a click where the middle of the view meets the terrain, then off.
        /// </summary>
        static void PlantMarker(Form form)
        {
            MainFormTests.Call(form, "SetActiveTool", MainForm.Tools.GraphicsLayer);
            Control view = Field<Control>(form, "pDX");
            MainFormTests.Call(form, "pDX_MouseClick", view, new MouseEventArgs(MouseButtons.Left, 1, view.Width / 2, view.Height / 2, 0));
            MainFormTests.Call(form, "SetActiveTool", MainForm.Tools.GraphicsLayer);
        }

        [Fact]
        public void SavedProjectReopensWithEveryLayerSetting()
        {
            string terrainFile = Terrain();
            string lineFile = TestEnv.WriteShp(3, TestEnv.Parts(false, new[] { 0 }, null, 5, 20, 0, 25, 40, 0));
            string pointFile = TestEnv.WriteShp(1, TestEnv.Point(10, 30), TestEnv.Point(20, 40));
            string project = TestEnv.NewFile(".ettv");
            MainFormTests.OnMainForm(form =>
            {
                foreach (string file in new[] { terrainFile, lineFile, pointFile })
                    MainFormTests.Call(form, "LoadLayer", file);
                TerrainLayer terrain = (TerrainLayer)Layers(form)[0];
                BaseLayer line = Layers(form)[1];
                BaseLayer points = Layers(form)[2];
                // As the layer dialog applies its settings.
                terrain.Simplify(20);
                line.BeginUpdate();
                line.AssignZValues(terrain);
                line.AddZOffset(5);
                line.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Red, line));
                line.Extrusion = true;
                Extrusion.CreateExtrusion(line);
                line.ExtrudedLayer.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Blue, line.ExtrudedLayer));
                line.EndUpdate();
                points.BeginUpdate();
                points.AssignZValues(7f);
                points.SetZScale(2f);
                points.EndUpdate();
                PlantMarker(form);
                Vector3 marker = Field<GraphPointLayer>(form, "graphLayer").Points.AllVertices.Single();

                string[] names = ListedNames(form);
                string[] symbologies = Layers(form).Select(l => l.Symbology.SerializeToString()).ToArray();
                Vector3 observer = Field<Vector3>(form, "spacePosition");
                SetField(form, "projectFileName", project);
                MainFormTests.Call(form, "tsbSave_Click");

                // File > Open Project, not saving the open one.
                Field<OpenFileDialog>(form, "ofdProjects").FileName = project;
                Answer("No");
                Answer("Open");
                List<string> refused = Answer("OK");
                MainFormTests.Call(form, "tsbOpenProject_Click");
                Assert.Empty(refused);

                Assert.Equal(names, ListedNames(form));
                Assert.Equal("ET Terrain Viewer - " + Path.GetFileName(project), form.Text);
                Assert.Equal(Path.GetDirectoryName(project), Settings.DefaultFolderProjects);
                // Coordinates are stored in thousandths.
                Assert.InRange((Field<Vector3>(form, "spacePosition") - observer).Length(), 0, 0.002f);
                Assert.Equal(symbologies.OrderBy(s => s), Layers(form).Select(l => l.Symbology.SerializeToString()).OrderBy(s => s));
                terrain = Field<TerrainLayer>(form, "terrainLayer");
                Assert.Equal(20, terrain.SimplifiedCount);
                line = Layers(form).Single(l => l.FileNameFull == lineFile);
                Assert.Equal(ZValues.FromLayer, line.ZValues);
                Assert.Same(terrain, line.ZFromLayer);
                Assert.Equal(5f, line.ZOffset);
                Assert.True(line.Extrusion);
                Assert.Equal(Color.Blue.ToArgb(), line.ExtrudedLayer.Symbology.rampColors[0].ToArgb());
                points = Layers(form).Single(l => l.FileNameFull == pointFile);
                Assert.Equal(ZValues.UserDefined, points.ZValues);
                Assert.Equal(7f, points.ZUserDefined);
                Assert.Equal(2f, points.ZScale);
                Vector3 reopened = Field<GraphPointLayer>(form, "graphLayer").Points.AllVertices.Single();
                Assert.InRange((reopened - marker).Length(), 0, 0.002f);
            });
        }

        [Fact]
        public void TinTerrainReopensAsTin()
        {
            string project = TestEnv.NewFile(".ettv");
            MainFormTests.OnMainForm(form =>
            {
                MainFormTests.Call(form, "LoadLayer", TinDataFile);
                int triangles = ((TerrainLayer)Layers(form).Single()).BufferedData.Indices.Count / 3;
                // File > Save as.
                Field<SaveFileDialog>(form, "sfdProjects").FileName = project;
                Answer("Save");
                MainFormTests.Call(form, "saveAsToolStripMenuItem_Click");
                Assert.Contains(TinDataFile, File.ReadAllText(project));

                List<string> refused = Answer("OK");
                MainFormTests.Call(form, "LoadProject", project);
                Assert.Empty(refused);
                TerrainLayer tin = (TerrainLayer)Layers(form).Single();
                Assert.Equal("tin", tin.FileName);
                Assert.Equal(triangles, tin.BufferedData.Indices.Count / 3);
                Assert.Same(tin, Field<TerrainLayer>(form, "terrainLayer"));
            });
        }

        [Fact]
        public void InvalidProjectIsRefusedWithItsMessage()
        {
            // The project's terrain file has gone.
            string terrainFile = Terrain();
            string project = TestEnv.NewFile(".ettv");
            MainFormTests.OnMainForm(form =>
            {
                MainFormTests.Call(form, "LoadLayer", terrainFile);
                MainFormTests.Call(form, "SaveProject", project, Layers(form).ToArray());
            });
            File.Delete(terrainFile);
            MainFormTests.OnMainForm(form =>
            {
                string title = form.Text;
                Field<OpenFileDialog>(form, "ofdProjects").FileName = project;
                Answer("Open");
                List<string> message = Answer("OK");
                MainFormTests.Call(form, "tsbOpenProject_Click");
                Assert.Contains(message, m => m != null && m.StartsWith("Project file is invalid!\n"));
                Assert.Empty(Layers(form));
                Assert.Equal(title, form.Text);
            });
        }

        [Fact]
        public void NewProjectAndClosingAskToSaveFirst()
        {
            string terrainFile = Terrain();
            string project = TestEnv.NewFile(".ettv");
            MainFormTests.OnMainForm(form =>
            {
                MainFormTests.Call(form, "LoadLayer", terrainFile);
                PlantMarker(form);
                List<string> question = Answer("Cancel");
                MainFormTests.Call(form, "tsbNewProject_Click");
                Assert.Contains("Do you want to save the changes in your project?", question);
                Assert.Equal(2, Layers(form).Count);
                Answer("Cancel");
                form.Close();
                Assert.True(form.Visible);

                // Yes saves under the project's name, then the project is emptied.
                SetField(form, "projectFileName", project);
                Answer("Yes");
                MainFormTests.Call(form, "tsbNewProject_Click");
                Assert.True(File.Exists(project));
                Assert.Empty(Layers(form));
                Assert.Empty(ListedNames(form));
                Assert.Equal("ET Terrain Viewer", form.Text);
                // The new project gets its own graphics layer.
                MainFormTests.Call(form, "LoadLayer", terrainFile);
                MainFormTests.Call(form, "SetActiveTool", MainForm.Tools.GraphicsLayer);
                Assert.Contains(GraphPointLayer.FileNameLabel, ListedNames(form));
            });
        }

        [Fact]
        public void ExitKeepsRecentFoldersForTheNextStart()
        {
            string folder = Path.Combine(TestEnv.Folder, "projects");
            MainFormTests.OnMainForm(form =>
            {
                Settings.DefaultFolderProjects = folder;
                MainFormTests.Call(form, "miExit_Click");
                Assert.False(form.Visible);
            });
            Assert.Contains("Projects=" + folder, File.ReadAllLines(Path.Combine(Settings.ConfigFilePath, "RecentFolders.ini")));
            Settings.DefaultFolderProjects = "";
            MainFormTests.OnMainForm(form => Assert.Equal(folder, Settings.DefaultFolderProjects));
        }

        [DllImport("__Internal")]
        static extern int mono_runtime_set_main_args(int argc, string[] argv);

        [Fact]
        public void CommandLineOpensProjectOrLayer()
        {
            string terrainFile = Terrain();
            string project = Path.ChangeExtension(TestEnv.NewFile(""), ".ETTV");
            MainFormTests.OnMainForm(form =>
            {
                MainFormTests.Call(form, "LoadLayer", terrainFile);
                MainFormTests.Call(form, "SaveProject", project, Layers(form).ToArray());
            });
            string[] args = Environment.GetCommandLineArgs();
            try
            {
                // The viewer started as "LordaTia.exe file".
                mono_runtime_set_main_args(2, new[] { args[0], project });
                MainFormTests.OnMainForm(form =>
                {
                    Assert.Equal(project, Field<string>(form, "projectFileName"));
                    Assert.Single(Layers(form));
                });
                mono_runtime_set_main_args(2, new[] { args[0], terrainFile });
                MainFormTests.OnMainForm(form =>
                {
                    Assert.Equal("", Field<string>(form, "projectFileName"));
                    Assert.IsType<TerrainLayer>(Layers(form).Single());
                });
            }
            finally
            {
                mono_runtime_set_main_args(args.Length, args);
            }
        }

        [Fact]
        public void ExportSavesAnImageOfTheView()
        {
            string terrainFile = Terrain();
            string image = TestEnv.NewFile("");
            MainFormTests.OnMainForm(form =>
            {
                MainFormTests.Call(form, "LoadLayer", terrainFile);
                SaveFileDialog dialog = Field<SaveFileDialog>(form, "sfdExport");
                dialog.FileName = image;
                dialog.FilterIndex = 1;
                Answer("Save");
                MainFormTests.Call(form, "miExport_Click");
                using (Bitmap bmp = new Bitmap(image + ".bmp"))
                {
                    Assert.Equal(Field<Control>(form, "pDX").ClientSize, bmp.Size);
                    Assert.Equal(System.Drawing.Imaging.ImageFormat.Bmp, bmp.RawFormat);
                }
                // Cancelled, nothing is written.
                dialog.FileName = image + "-cancelled";
                Answer("Cancel");
                MainFormTests.Call(form, "miExport_Click");
                Assert.Empty(Directory.GetFiles(TestEnv.Folder, Path.GetFileName(image) + "-cancelled*"));
            });
        }

        [Fact]
        public void HelpMenuShowsAboutAndCallsHelp()
        {
            MainFormTests.OnMainForm(form =>
            {
                List<string> about = Answer("OK");
                MainFormTests.Call(form, "aboutToolStripMenuItem_Click");
                Assert.Contains("ET Terrain Viewer", about);
                // HTML Help is the host's: Help Topics and F1 hand it the help file.
                MainFormTests.Call(form, "helpTopicsToolStripMenuItem_Click");
                HelpEventArgs f1 = new HelpEventArgs(Point.Empty);
                MainFormTests.Call(form, "OnHelpRequested", f1);
                Assert.True(f1.Handled);
                // So is the browser: the product page must not fail without one.
                MainFormTests.Call(form, "miProductOnline_Click");
            });
        }
    }
}
