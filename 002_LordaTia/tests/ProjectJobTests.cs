/*
 * Drives the main window's File and Help commands end to end through the MainFormTests helpers.
 * Each test writes small inputs with TestEnv, runs a job on a live window with OnMainForm, calls
 * private handlers by name with Call, and answers the modal dialogs they raise with Answering,
 * Click and Reply. The project round trip saves the window's state, reopens it, and compares layer
 * names, symbologies, z settings, observer position and the graphics marker with values read
 * before saving. Several tests open two windows in turn, so that what the first writes (a project,
 * the recent folders) is read by the second.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.DirectX;
using LordaTia;
using Xunit;
using static LordaTia.Tests.MainFormTests;

namespace LordaTia.Tests
{
    /// <summary>
    /// The File and Help jobs on the main window: new, open, save, save as, the save prompt,
    /// exit, a file on the command line, export, and the Help menu.
    /// </summary>
    public class ProjectJobTests
    {
        static string[] ListedNames(Form form)
        {
            // Gives the names in list order, so comparing two such arrays also checks that the
            // order survives reopening.
            return Get<ListView>(form, "lvLayers").Items.Cast<ListViewItem>().Select(i => i.Text).ToArray();
        }

        /// <summary>
        /// Point Graphics on, a click where the middle of the view meets the terrain, then off.
        /// </summary>
        static void PlantMarker(Form form)
        {
            Call(form, "SetActiveTool", MainForm.Tools.GraphicsLayer);
            Control view = Get<Control>(form, "pDX");
            // Passes the view as sender and a single left click at its centre (50, 50 on a 100 x
            // 100 view), the way a real click in the view reaches this handler.
            Call(form, "pDX_MouseClick", view, new MouseEventArgs(MouseButtons.Left, 1, view.Width / 2, view.Height / 2, 0));
            // The repeated call is the "then off" of the summary; without it the Graphics tool
            // would stay active for the rest of the job.
            Call(form, "SetActiveTool", MainForm.Tools.GraphicsLayer);
        }

        [Fact]
        public void SavedProjectReopensWithEveryLayerSetting()
        {
            string terrainFile = TestEnv.WriteTerrain();
            // A polyline (shape type 3) with one part starting at point 0 and two points, (5, 20)
            // and (25, 40); the zeros in xyz are not written because withZ is false.
            string lineFile = TestEnv.WriteShp(3, TestEnv.Parts(false, new[] { 0 }, null, 5, 20, 0, 25, 40, 0));
            string pointFile = TestEnv.WriteShp(1, TestEnv.Point(10, 30), TestEnv.Point(20, 40));
            // Only a path: NewFile makes a unique name in the test folder but creates no file;
            // tsbSave_Click writes it.
            string project = TestEnv.NewFile(".ettv");
            OnMainForm(form =>
            {
                // Loading in this order puts terrain, line and points at Layers[0], [1] and [2],
                // which the casts below rely on.
                foreach (string file in new[] { terrainFile, lineFile, pointFile })
                    Call(form, "LoadLayer", file);
                TerrainLayer terrain = (TerrainLayer)form.Layers[0];
                BaseLayer line = form.Layers[1];
                BaseLayer points = form.Layers[2];
                // As the layer dialog applies its settings.
                terrain.Simplify(20);
                // Between BeginUpdate and EndUpdate: z taken from the terrain plus an offset of 5,
                // a red line, and an extrusion with a blue extruded layer; each setting is
                // asserted after reopening.
                line.BeginUpdate();
                line.AssignZValues(terrain);
                line.AddZOffset(5);
                line.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Red, line));
                line.Extrusion = true;
                Extrusion.CreateExtrusion(line);
                // ExtrudedLayer is used only after CreateExtrusion has run on the line.
                line.ExtrudedLayer.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Blue, line.ExtrudedLayer));
                line.EndUpdate();
                points.BeginUpdate();
                // A fixed z of 7 and a z scale of 2, read back below as ZUserDefined and ZScale.
                points.AssignZValues(7f);
                points.SetZScale(2f);
                points.EndUpdate();
                PlantMarker(form);
                // Single() also asserts that the click planted exactly one vertex.
                Vector3 marker = Get<GraphPointLayer>(form, "graphLayer").Points.AllVertices.Single();

                string[] names = ListedNames(form);
                // Kept as strings because the reopened layers are compared after sorting, not by
                // position.
                string[] symbologies = form.Layers.Select(l => l.Symbology.SerializeToString()).ToArray();
                Vector3 observer = Get<Vector3>(form, "spacePosition");
                // With the file name already set, Save writes without a file dialog; no Answering
                // wraps this call, so any dialog here would block until OnMainForm's minute runs
                // out.
                SetField(form, "projectFileName", project);
                Call(form, "tsbSave_Click");

                // File > Open Project, not saving the open one; no error box.
                Get<OpenFileDialog>(form, "ofdProjects").FileName = project;
                // Two answers in order: No to the prompt to save the open project, then Open on
                // the file dialog holding the preset name; any further dialog, such as an error
                // box, fails the test.
                Answering(() => Call(form, "tsbOpenProject_Click"), Click("No"), Click("Open"));

                Assert.Equal(names, ListedNames(form));
                Assert.Equal("ET Terrain Viewer - " + Path.GetFileName(project), form.Text);
                // Opening a project also records its folder as the default project folder.
                Assert.Equal(Path.GetDirectoryName(project), Settings.DefaultFolderProjects);
                // Coordinates are stored in thousandths.
                Assert.InRange((Get<Vector3>(form, "spacePosition") - observer).Length(), 0, 0.002f);
                Assert.Equal(symbologies.OrderBy(s => s), form.Layers.Select(l => l.Symbology.SerializeToString()).OrderBy(s => s));
                // Read again from the window's field, not reused from before saving, so that the
                // asserts below check the reopened layers.
                terrain = Get<TerrainLayer>(form, "terrainLayer");
                Assert.Equal(20, terrain.SimplifiedCount);
                // Layers are found by full file name because their order after reopening is not
                // relied on.
                line = form.Layers.Single(l => l.FileNameFull == lineFile);
                Assert.Equal(ZValues.FromLayer, line.ZValues);
                Assert.Same(terrain, line.ZFromLayer);
                Assert.Equal(5f, line.ZOffset);
                Assert.True(line.Extrusion);
                // Compared as ARGB, so Color.Blue also matches a colour rebuilt from its component
                // values.
                Assert.Equal(Color.Blue.ToArgb(), line.ExtrudedLayer.Symbology.rampColors[0].ToArgb());
                points = form.Layers.Single(l => l.FileNameFull == pointFile);
                Assert.Equal(ZValues.UserDefined, points.ZValues);
                Assert.Equal(7f, points.ZUserDefined);
                Assert.Equal(2f, points.ZScale);
                Vector3 reopened = Get<GraphPointLayer>(form, "graphLayer").Points.AllVertices.Single();
                // The same 0.002 tolerance as the observer, since the marker's coordinates are
                // stored in thousandths too.
                Assert.InRange((reopened - marker).Length(), 0, 0.002f);
            });
        }

        [Fact]
        public void TinTerrainReopensAsTin()
        {
            string project = TestEnv.NewFile(".ettv");
            OnMainForm(form =>
            {
                Call(form, "LoadLayer", TestEnv.TinDataFile);
                // Three indices per triangle, e.g. 300 indices give 100 triangles; the count must
                // be the same after reopening.
                int triangles = ((TerrainLayer)form.Layers.Single()).BufferedData.Indices.Count / 3;
                // File > Save as.
                Get<SaveFileDialog>(form, "sfdProjects").FileName = project;
                // Save as shows the file dialog, whose Save button takes the preset name.
                Answering(() => Call(form, "saveAsToolStripMenuItem_Click"), Click("Save"));
                // The project file's text names the TIN data file itself.
                Assert.Contains(TestEnv.TinDataFile, File.ReadAllText(project));

                // No error box.
                Answering(() => Call(form, "LoadProject", project));
                TerrainLayer tin = (TerrainLayer)form.Layers.Single();
                // The layer takes the TIN folder's name ("tin"), not the .adf file's.
                Assert.Equal("tin", tin.FileName);
                Assert.Equal(triangles, tin.BufferedData.Indices.Count / 3);
                Assert.Same(tin, Get<TerrainLayer>(form, "terrainLayer"));
            });
        }

        [Fact]
        public void InvalidProjectIsRefusedWithItsMessage()
        {
            // The project's terrain file has gone.
            string terrainFile = TestEnv.WriteTerrain();
            string project = TestEnv.NewFile(".ettv");
            OnMainForm(form =>
            {
                Call(form, "LoadLayer", terrainFile);
                // SaveProject takes the file name and the layers directly, with no dialog.
                Call(form, "SaveProject", project, form.Layers);
            });
            // Deleted between the two windows, so the second one opens a project whose terrain is
            // gone.
            File.Delete(terrainFile);
            OnMainForm(form =>
            {
                // Kept to show that a refused project leaves the title as it was.
                string title = form.Text;
                Get<OpenFileDialog>(form, "ofdProjects").FileName = project;
                List<string> message = new List<string>();
                // Open on the file dialog, then OK on the message box, whose text Reply records;
                // these answers expect no save prompt first on the new, empty window.
                Answering(() => Call(form, "tsbOpenProject_Click"), Click("Open"), Reply(message, "OK"));
                // The null check covers a box whose text field was never set.
                Assert.Contains(message, m => m != null && m.StartsWith("Project file is invalid!\n"));
                Assert.Empty(form.Layers);
                Assert.Equal(title, form.Text);
            });
        }

        [Fact]
        public void NewProjectAndClosingAskToSaveFirst()
        {
            string terrainFile = TestEnv.WriteTerrain();
            string project = TestEnv.NewFile(".ettv");
            OnMainForm(form =>
            {
                Call(form, "LoadLayer", terrainFile);
                PlantMarker(form);
                List<string> question = new List<string>();
                Answering(() => Call(form, "tsbNewProject_Click"), Reply(question, "Cancel"));
                Assert.Contains("Do you want to save the changes in your project?", question);
                // Two layers: the terrain and the graphics layer that PlantMarker created, so
                // Cancel left the project untouched.
                Assert.Equal(2, form.Layers.Length);
                // Closing with unsaved changes asks too; Cancel keeps the window open.
                Answering(() => form.Close(), Click("Cancel"));
                Assert.True(form.Visible);

                // Yes saves under the project's name, then the project is emptied.
                SetField(form, "projectFileName", project);
                // Only one answer: with projectFileName set, Yes saves without showing a file
                // dialog.
                Answering(() => Call(form, "tsbNewProject_Click"), Click("Yes"));
                Assert.True(File.Exists(project));
                Assert.Empty(form.Layers);
                Assert.Empty(ListedNames(form));
                // The title without " - " and a file name marks an unnamed project.
                Assert.Equal("ET Terrain Viewer", form.Text);
                // The new project gets its own graphics layer.
                Call(form, "LoadLayer", terrainFile);
                // Switching the Graphics tool on adds the graphics layer's label to the list.
                Call(form, "SetActiveTool", MainForm.Tools.GraphicsLayer);
                Assert.Contains(GraphPointLayer.FileNameLabel, ListedNames(form));
            });
        }

        [Fact]
        public void ExitKeepsRecentFoldersForTheNextStart()
        {
            string folder = Path.Combine(TestEnv.Folder, "projects");
            OnMainForm(form =>
            {
                Settings.DefaultFolderProjects = folder;
                // Exit closes the window, which writes the recent folders.
                Call(form, "miExit_Click");
                Assert.False(form.Visible);
            });
            // The folder is stored as a "Projects=" line in RecentFolders.ini under the
            // configuration path.
            Assert.Contains("Projects=" + folder, File.ReadAllLines(Path.Combine(Settings.ConfigFilePath, "RecentFolders.ini")));
            // Cleared, so the second window can only get the folder back from the file.
            Settings.DefaultFolderProjects = "";
            OnMainForm(form => Assert.Equal(folder, Settings.DefaultFolderProjects));
        }

        /// <summary>
        /// "__Internal" resolves the function in the running Mono process itself; replacing its
        /// main arguments changes what Environment.GetCommandLineArgs returns to a window made
        /// afterwards.
        /// </summary>
        [DllImport("__Internal")]
        static extern int mono_runtime_set_main_args(int argc, string[] argv);

        [Fact]
        public void CommandLineOpensProjectOrLayer()
        {
            string terrainFile = TestEnv.WriteTerrain();
            // An upper-case extension, which the first window below is still expected to open as a
            // project.
            string project = Path.ChangeExtension(TestEnv.NewFile(""), ".ETTV");
            OnMainForm(form =>
            {
                Call(form, "LoadLayer", terrainFile);
                Call(form, "SaveProject", project, form.Layers);
            });
            // Kept so the finally block restores them and later tests start without a file
            // argument.
            string[] args = Environment.GetCommandLineArgs();
            try
            {
                // The viewer started as "LordaTia.exe file".
                mono_runtime_set_main_args(2, new[] { args[0], project });
                OnMainForm(form =>
                {
                    Assert.Equal(project, Get<string>(form, "projectFileName"));
                    Assert.Single(form.Layers);
                });
                mono_runtime_set_main_args(2, new[] { args[0], terrainFile });
                OnMainForm(form =>
                {
                    // A layer file on the command line loads only that layer and leaves the
                    // project unnamed.
                    Assert.Equal("", Get<string>(form, "projectFileName"));
                    Assert.IsType<TerrainLayer>(form.Layers.Single());
                });
            }
            finally
            {
                // Restored even when an assert fails, so no later window opens these files.
                mono_runtime_set_main_args(args.Length, args);
            }
        }

        [Fact]
        public void ExportSavesAnImageOfTheView()
        {
            string terrainFile = TestEnv.WriteTerrain();
            string image = TestEnv.NewFile("");
            OnMainForm(form =>
            {
                Call(form, "LoadLayer", terrainFile);
                SaveFileDialog dialog = Get<SaveFileDialog>(form, "sfdExport");
                dialog.FileName = image;
                // Filter 1 gives a bitmap: the file written is the chosen name plus ".bmp".
                dialog.FilterIndex = 1;
                Answering(() => Call(form, "miExport_Click"), Click("Save"));
                using (Bitmap bmp = new Bitmap(image + ".bmp"))
                {
                    // The image has the view's client size in pixels.
                    Assert.Equal(Get<Control>(form, "pDX").ClientSize, bmp.Size);
                    Assert.Equal(System.Drawing.Imaging.ImageFormat.Bmp, bmp.RawFormat);
                }
                // Cancelled, nothing is written.
                dialog.FileName = image + "-cancelled";
                Answering(() => Call(form, "miExport_Click"), Click("Cancel"));
                // The pattern also matches a name with any extension added, so no file of any
                // format was written.
                Assert.Empty(Directory.GetFiles(TestEnv.Folder, Path.GetFileName(image) + "-cancelled*"));
            });
        }

        [Fact]
        public void HelpMenuShowsAboutAndCallsHelp()
        {
            OnMainForm(form =>
            {
                List<string> about = new List<string>();
                // The About box's label texts are collected before OK closes it.
                Answering(() => Call(form, "aboutToolStripMenuItem_Click"), Click("OK", d => about.AddRange(d.Controls.OfType<Label>().Select(l => l.Text))));
                Assert.Contains("ET Terrain Viewer", about);
                // HTML Help is the host's: Help Topics and F1 hand it the help file.
                Call(form, "helpTopicsToolStripMenuItem_Click");
                HelpEventArgs f1 = new HelpEventArgs(Point.Empty);
                // Called as F1 would, with one HelpEventArgs; the handler has to mark it handled.
                Call(form, "OnHelpRequested", f1);
                Assert.True(f1.Handled);
                // So is the browser: the product page must not fail without one.
                Call(form, "miProductOnline_Click");
            });
        }
    }
}
