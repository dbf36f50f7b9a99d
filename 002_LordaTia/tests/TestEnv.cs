using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Windows.Forms;
using Microsoft.DirectX.Direct3D;
using LordaTia;

// Settings and the environment are shared, so the tests run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace LordaTia.Tests
{
    /// <summary>
    /// A temporary folder for test files, which also stands for the user's configuration and
    /// application-data folders; default settings; GDAL registered. Writes small .shp, ESRI
    /// ASCII grid and image files.
    /// </summary>
    static class TestEnv
    {
        /// <summary>
        /// Beside the tests' build, so that a run in another worktree deletes none of its files;
        /// emptied at the start of each run.
        /// </summary>
        public static readonly string Folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestFiles");

        static TestEnv()
        {
            if (Directory.Exists(Folder))
                Directory.Delete(Folder, true);
            Directory.CreateDirectory(Folder);
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Folder, "config"));
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Folder, "data"));
            Settings.InitSettings();
            OSGeo.GDAL.Gdal.AllRegister();
        }

        public static string NewFile(string extension)
        {
            return Path.Combine(Folder, Guid.NewGuid().ToString("N") + extension);
        }

        /// <summary>
        /// A device on a 100 x 100 window.
        /// </summary>
        public static Device CreateDevice()
        {
            Control window = new Control();
            window.Size = new Size(100, 100);
            return new Device(0, DeviceType.Hardware, window, CreateFlags.SoftwareVertexProcessing, new PresentParameters());
        }

        /// <summary>
        /// Runs a load task as the wait dialog does and returns its layer.
        /// </summary>
        public static BaseLayer Load(LoadLayerTask task)
        {
            task.Execute(new BackgroundWorker());
            return task.Layer;
        }

        /// <summary>
        /// A grid of rows x cols cells of 10 units with its lower-left corner at 0,0 or at x, y.
        /// </summary>
        public static string WriteAsc(int cols, int rows, Func<int, int, int> value, int x = 0, int y = 0)
        {
            string file = NewFile(".asc");
            List<string> lines = new List<string> { "ncols " + cols, "nrows " + rows, "xllcorner " + x, "yllcorner " + y, "cellsize 10", "NODATA_value -9999" };
            for (int r = 0; r < rows; r++)
            {
                string[] row = new string[cols];
                for (int c = 0; c < cols; c++)
                    row[c] = value(r, c).ToString();
                lines.Add(string.Join(" ", row));
            }
            File.WriteAllLines(file, lines);
            return file;
        }

        /// <summary>
        /// Z = 60 - y + x / 10 on X 0..40, Y 10..50: cell (r, c) is 10 + 10 r + c, and a vertex
        /// takes its cell's value.
        /// </summary>
        public static string WriteTerrain()
        {
            return WriteAsc(5, 5, (r, c) => 10 + 10 * r + c);
        }

        /// <summary>
        /// The terrain of WriteTerrain with its surface symbology.
        /// </summary>
        public static TerrainLayer LoadTerrain(Device device)
        {
            TerrainLayer terrain = (TerrainLayer)Load(new LoadRasterLayerTask(WriteTerrain()));
            terrain.DXDevice = device;
            terrain.SetSymbology(Symbology2.CreateSurfaceSymbology(Settings.Ramps[0], 10, terrain));
            return terrain;
        }

        /// <summary>
        /// The sample TIN folder's tdenv.adf, copied beside the tests.
        /// </summary>
        public static readonly string TinDataFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tin", "tdenv.adf");

        /// <summary>
        /// A 20 x 20 PNG of one colour: three bands in 24 bpp, four in 32 bpp.
        /// </summary>
        public static string WriteImage(PixelFormat format)
        {
            string file = NewFile(".png");
            using (Bitmap image = new Bitmap(20, 20, format))
            {
                using (Graphics g = Graphics.FromImage(image))
                    g.Clear(Color.FromArgb(255, 200, 100, 50));
                image.Save(file, ImageFormat.Png);
            }
            return file;
        }

        /// <summary>
        /// A .shp file of one shape type; each record writes its content after the type.
        /// </summary>
        public static string WriteShp(int shapeType, params Action<BinaryWriter>[] records)
        {
            MemoryStream body = new MemoryStream();
            BinaryWriter w = new BinaryWriter(body);
            for (int i = 0; i < records.Length; i++)
            {
                MemoryStream content = new MemoryStream();
                BinaryWriter cw = new BinaryWriter(content);
                cw.Write(shapeType);
                records[i](cw);
                BigEndian(w, i + 1);
                BigEndian(w, (int)content.Length / 2);
                w.Write(content.ToArray());
            }
            string file = NewFile(".shp");
            using (BinaryWriter f = new BinaryWriter(File.Create(file)))
            {
                BigEndian(f, 9994);
                for (int i = 0; i < 5; i++)
                    BigEndian(f, 0);
                BigEndian(f, (100 + (int)body.Length) / 2);
                f.Write(1000);
                f.Write(shapeType);
                for (int i = 0; i < 8; i++)
                    f.Write(0.0);
                f.Write(body.ToArray());
            }
            return file;
        }

        static void BigEndian(BinaryWriter w, int value)
        {
            w.Write(new byte[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value });
        }

        public static Action<BinaryWriter> Point(double x, double y, double? z = null)
        {
            return w =>
            {
                w.Write(x);
                w.Write(y);
                if (z.HasValue)
                {
                    w.Write(z.Value);
                    w.Write(0.0);
                }
            };
        }

        /// <summary>
        /// A polyline, polygon or multipatch record; xyz holds x, y, z per point (z is written
        /// only when withZ).
        /// </summary>
        public static Action<BinaryWriter> Parts(bool withZ, int[] parts, int[] partTypes, params double[] xyz)
        {
            return w =>
            {
                int count = xyz.Length / 3;
                for (int i = 0; i < 4; i++)
                    w.Write(0.0);
                w.Write(parts.Length);
                w.Write(count);
                foreach (int p in parts)
                    w.Write(p);
                if (partTypes != null)
                    foreach (int t in partTypes)
                        w.Write(t);
                for (int i = 0; i < count; i++)
                {
                    w.Write(xyz[3 * i]);
                    w.Write(xyz[3 * i + 1]);
                }
                if (withZ)
                {
                    w.Write(0.0);
                    w.Write(0.0);
                    for (int i = 0; i < count; i++)
                        w.Write(xyz[3 * i + 2]);
                }
            };
        }
    }
}
