/*
 * Checks how the load tasks turn files into layers. Shapefiles become point, line, polygon,
 * terrain or mesh layers according to their shape type and records, and rasters become terrains or
 * image layers according to their band count. Each fact writes a file through TestEnv, loads it
 * with TestEnv.Load, and checks the layer's class, vertex and index counts, extent, and, for
 * images, the tile cache. TriangleArea measures a triangulation by its covered area, so a check
 * does not depend on which triangles were chosen.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Microsoft.DirectX;
using LordaTia;
using Xunit;

namespace LordaTia.Tests
{
    public class LoadTaskTests
    {
        static BaseLayer LoadShape(string file)
        {
            return TestEnv.Load(new LoadShapeLayerTask(file));
        }

        static void AssertExtent(Extent e, float minX, float maxX, float minY, float maxY, float minZ, float maxZ)
        {
            // Compares all six bounds as one array, so a failing assertion shows every bound at
            // once.
            Assert.Equal(new[] { minX, maxX, minY, maxY, minZ, maxZ }, new[] { e.MinX, e.MaxX, e.MinY, e.MaxY, e.MinZ, e.MaxZ });
        }

        /// <summary>
        /// Twice the area covered by the triangles of a mesh, in XY.
        /// </summary>
        static float TriangleArea(MeshLayer layer)
        {
            // Each term is the absolute cross product of two edges of one triangle, which is twice
            // that triangle's area. Halving the sum gives the area, and overlapping triangles are
            // counted twice.
            float area = 0;
            var v = layer.BufferedData.AllVertices;
            var i = layer.BufferedData.Indices;
            for (int t = 0; t < i.Count; t += 3)
                area += Math.Abs((v[i[t + 1]].X - v[i[t]].X) * (v[i[t + 2]].Y - v[i[t]].Y) - (v[i[t + 1]].Y - v[i[t]].Y) * (v[i[t + 2]].X - v[i[t]].X));
            return area / 2;
        }

        [Fact]
        public void PointShapesBecomePointLayersOneVertexPerRecord()
        {
            // Shape type 1 has no Z, so the heights are user-defined and the z extent sits at
            // Settings.DXVertexMissingZ.
            PointLayer points = (PointLayer)LoadShape(TestEnv.WriteShp(1, TestEnv.Point(0, 0), TestEnv.Point(10, 5), TestEnv.Point(20, -5)));
            Assert.Equal(new[] { 0, 1, 2 }, points.Points.DataIndices);
            Assert.Equal(ZValues.UserDefined, points.ZValues);
            Assert.False(points.Capabilites.HasZValues);
            AssertExtent(points.Extent, 0, 20, -5, 5, Settings.DXVertexMissingZ, Settings.DXVertexMissingZ);

            PointLayer pointsZ = (PointLayer)LoadShape(TestEnv.WriteShp(11, TestEnv.Point(1, 2, 3), TestEnv.Point(4, 5, 6)));
            Assert.Equal(2, pointsZ.Points.AllVertices.Count);
            Assert.Equal(ZValues.FromShapeFile, pointsZ.ZValues);
            Assert.True(pointsZ.Capabilites.HasZValues);
            AssertExtent(pointsZ.Extent, 1, 4, 2, 5, 3, 6);
        }

        [Fact]
        public void PolylinesBecomeOneLinePerRecord()
        {
            // The second record has parts starting at points 0 and 2, yet it still becomes one
            // line of three points, indexed by its record number 1.
            LineLayer2 lines = (LineLayer2)LoadShape(TestEnv.WriteShp(13,
                TestEnv.Parts(true, new[] { 0 }, null, 0, 0, 1, 10, 0, 2, 10, 10, 3),
                TestEnv.Parts(true, new[] { 0, 2 }, null, 20, 0, 4, 30, 0, 5, 30, 5, 6)));
            Assert.Equal(new[] { 3, 3 }, lines.Lines.Select(l => l.PointsData.Length));
            Assert.Equal(new[] { 0, 1 }, lines.Lines.Select(l => l.DataIndex));
            AssertExtent(lines.Extent, 0, 30, 0, 10, 1, 6);
        }

        [Fact]
        public void PolygonsAreTriangulatedRingByRing()
        {
            // An L-shaped ring (area 300) and a triangle record (area 50).
            PolygonLayer polygons = (PolygonLayer)LoadShape(TestEnv.WriteShp(5,
                TestEnv.Parts(false, new[] { 0 }, null, 0, 0, 0, 0, 20, 0, 10, 20, 0, 10, 10, 0, 20, 10, 0, 20, 0, 0, 0, 0, 0),
                TestEnv.Parts(false, new[] { 0 }, null, 30, 0, 0, 30, 10, 0, 40, 0, 0, 30, 0, 0)));
            // The ring counts include the closing point. The L-shaped ring has 6 corners, giving 4
            // triangles, and the triangle record gives 1, so 5 * 3 indices.
            Assert.Equal(new[] { 7, 4 }, polygons.PolygonRigns.Select(r => r.Count));
            Assert.Equal(5 * 3, polygons.BufferedData.Indices.Count);
            // Trace: the L shape is 10 * 20 + 10 * 10 = 300, and the triangle is 10 * 10 / 2 = 50.
            Assert.Equal(350f, TriangleArea(polygons));
            AssertExtent(polygons.Extent, 0, 40, 0, 20, 0, 0);
        }

        [Fact]
        public void PolygonZFileIsATerrainOnlyWhenEveryRecordIsATriangle()
        {
            // Shape type 15 is a polygon with Z. This record is a closed triangle of four points.
            Action<BinaryWriter> triangle = TestEnv.Parts(true, new[] { 0 }, null, 0, 0, 1, 0, 10, 2, 10, 0, 3, 0, 0, 1);
            Assert.IsType<TerrainLayer>(LoadShape(TestEnv.WriteShp(15, triangle)));
            // A square after the first triangle makes the file polygons.
            PolygonLayer polygons = (PolygonLayer)LoadShape(TestEnv.WriteShp(15, triangle,
                TestEnv.Parts(true, new[] { 0 }, null, 20, 0, 1, 20, 10, 2, 30, 10, 3, 30, 0, 4, 20, 0, 1)));
            Assert.Equal(new[] { 4, 5 }, polygons.PolygonRigns.Select(r => r.Count));
        }

        [Fact]
        public void MultipatchTriangleStripsBecomeAMesh()
        {
            // A strip of four points and a ring part, which is skipped.
            MeshLayer mesh = (MeshLayer)LoadShape(TestEnv.WriteShp(31, TestEnv.Parts(true, new[] { 0, 4 }, new[] { 0, 2 },
                0, 0, 1, 0, 10, 2, 10, 0, 3, 10, 10, 4,
                50, 50, 9, 60, 50, 9, 60, 60, 9, 50, 50, 9)));
            Assert.IsType<MeshLayer>(mesh);
            // Part types 0 and 2 are a triangle strip and an outer ring. The four-point strip
            // makes two triangles, each of area 50.
            Assert.Equal(2 * 3, mesh.BufferedData.Indices.Count);
            Assert.Equal(100f, TriangleArea(mesh));
            // The z extent, 1 to 4, covers only the strip, because the skipped ring's height 9 is
            // left out.
            AssertExtent(mesh.Extent, 0, 10, 0, 10, 1, 4);
        }

        [Fact]
        public void OneBandRasterBecomesATerrainWithoutNoData()
        {
            TerrainLayer terrain = (TerrainLayer)TestEnv.Load(new LoadRasterLayerTask(
                TestEnv.WriteAsc(5, 5, (r, c) => r == 0 && c == 0 ? -9999 : 10 + 10 * r + c)));
            // 4 rows of 4 cells, two triangles each; a vertex is its cell's value.
            Assert.Equal(32 * 3, terrain.BufferedData.Indices.Count);
            AssertExtent(terrain.Extent, 0, 40, 10, 50, 11, 54);
            // Row 1, column 1 holds 10 + 10 + 1 = 21 and sits at (10, 40), so y falls as the row
            // number rises.
            Assert.Contains(new Vector3(10, 40, 21), terrain.BufferedData.AllVertices);
            Assert.All(terrain.BufferedData.AllVertices, v => Assert.True(v.Z >= 11));
        }

        [Fact]
        public void BandScaleAndOffsetGiveEveryHeightAndTheZRange()
        {
            string file = TestEnv.WriteAsc(5, 5, (r, c) => 100 + 10 * r + c);
            // The auxiliary XML file gives band 1 a scale of 0.5 and an offset of 10, which are
            // applied to every raw value.
            File.WriteAllText(file + ".aux.xml", "<PAMDataset><PAMRasterBand band=\"1\"><Scale>0.5</Scale><Offset>10</Offset></PAMRasterBand></PAMDataset>");
            TerrainLayer terrain = (TerrainLayer)TestEnv.Load(new LoadRasterLayerTask(file));
            // Raw 100..144 gives 60..82, below the raw minimum 100; the raw value at (X, Y) is 150 - Y + X / 10.
            AssertExtent(terrain.Extent, 0, 40, 10, 50, 60, 82);
            Assert.All(terrain.BufferedData.AllVertices, v => Assert.Equal((150 - v.Y + v.X / 10) * 0.5f + 10, v.Z));
        }

        [Fact]
        public void ThreeBandRasterBecomesAnImageLayerWithCachedTiles()
        {
            string file = TestEnv.WriteImage(PixelFormat.Format24bppRgb);
            ImageLayer image = (ImageLayer)TestEnv.Load(new LoadRasterLayerTask(file));
            Assert.Equal(1, image.GridResolution);
            // The image extent is 18 by 19 units, and the index count matches six indices for each
            // unit cell.
            Assert.Equal(19 * 18 * 6, image.BufferedData.Indices.Count);
            AssertExtent(image.Extent, 0, 18, 0, 19, 0, 0);
            // The cache holds exactly one tile with the first grid position in its name, and that
            // tile is 256 x 256 pixels.
            string tile = Directory.GetFiles(Settings.DefaultCacheFolder, "*00x00.png", SearchOption.AllDirectories).Single();
            using (Bitmap b = new Bitmap(tile))
                Assert.Equal(new Size(256, 256), b.Size);
            // Loading the image again takes the cached tile.
            DateTime old = new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            File.SetLastWriteTimeUtc(tile, old);
            TestEnv.Load(new LoadRasterLayerTask(file));
            // An unchanged write time shows that the second load read the tile without writing it
            // again.
            Assert.Equal(old, File.GetLastWriteTimeUtc(tile));
        }

        [Fact]
        public void ImageCacheLeftIncompleteIsWrittenAgain()
        {
            // 512 x 512 pixels make 2 x 2 tiles; an earlier load stopped after the first one.
            string file = TestEnv.NewFile(".png");
            using (Bitmap b = new Bitmap(512, 512, PixelFormat.Format24bppRgb))
                b.Save(file, ImageFormat.Png);
            FileCacheHelper cache = new FileCacheHelper();
            // The cache folder for an image is named by the image's hash key. Copying only the
            // first tile there imitates a load that stopped early.
            string folder = Path.Combine(cache.CacheFolder, cache.GetCacheHashKey(file));
            Directory.CreateDirectory(folder);
            File.Copy(file, Path.Combine(folder, "00x00.png"));
            try
            {
                ImageLayer image = (ImageLayer)TestEnv.Load(new LoadRasterLayerTask(file));
                Assert.Equal(2, image.GridResolution);
                // Every tile's first texture file must exist after the load, so the missing tiles
                // were written.
                Assert.All(MainFormTests.Get<string[][]>(image, "mipTexturesFileNames"), t => Assert.True(File.Exists(t[0]), t[0]));
            }
            finally
            {
                // The folder is removed even when the load fails, so a later run does not find a
                // partly filled cache.
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void RasterWithFourBandsIsRefused()
        {
            LoadRasterLayerTask task = new LoadRasterLayerTask(TestEnv.WriteImage(PixelFormat.Format32bppArgb));
            // A 32-bit ARGB image has four bands, which the raster task rejects with this message.
            // The task's Layer stays null.
            Exception e = Assert.Throws<Exception>(() => TestEnv.Load(task));
            Assert.Equal("Raster dataset has got unsupported number of bands.", e.Message);
            Assert.Null(task.Layer);
        }
    }
}
