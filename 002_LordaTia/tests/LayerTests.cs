/*
 * Exercises layer symbology, height assignment, extrusion, mesh building and hit testing as xUnit
 * facts. Most facts write their input through TestEnv (shapefiles loaded with LoadShapeLayerTask,
 * ASCII grids with LoadRasterLayerTask, or the sample terrain from LoadTerrain), attach a device
 * from CreateDevice, and then drive the layer through SetSymbology, AssignZValues, AddZOffset,
 * Extrusion.CreateExtrusion or drawing calls. Private state such as a layer's mesh, textures or
 * tile file names is read through MainFormTests.Get. Extrusion.ExtrusionFloor is static, so each
 * fact that extrudes sets it to 0 first. WriteDbf writes the attribute table that sits beside a
 * written shapefile.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
using NetTopologySuite.IO.Esri.Dbf;
using NetTopologySuite.IO.Esri.Dbf.Fields;
using LordaTia;
using Xunit;

namespace LordaTia.Tests
{
    public class LayerTests
    {
        /// <summary>
        /// Writes a shapefile of the given shape type with one record per writer, loads it through
        /// the shape load task, and casts the layer. If the loader picks a different layer class,
        /// the cast throws and the test fails.
        /// </summary>
        static T LoadShape<T>(int shapeType, params Action<BinaryWriter>[] records) where T : BaseLayer
        {
            return (T)TestEnv.Load(new LoadShapeLayerTask(TestEnv.WriteShp(shapeType, records)));
        }

        [Fact]
        public void SymbologyFactoriesStyleLayersAndSurviveSerialization()
        {
            Device device = TestEnv.CreateDevice();
            TerrainLayer terrain = TestEnv.LoadTerrain(device);
            Symbology2 surface = terrain.Symbology;
            Assert.Equal(10, surface.ClassCount);
            // The ten classes together run from 10 at the start of the first class to 54 at the
            // end of the last.
            Assert.Equal(new[] { 10f, 54f }, new[] { surface.rampRangeFloat[0].ValueFrom, surface.rampRangeFloat[9].ValueTo });
            // A colour ramp is one texture, the height picking the position along it.
            float[] tu = terrain.PositionTexturedVertices.Select(v => v.Tu).ToArray();
            // The texture coordinates stay between 0.01 and 0.98, so no vertex samples the
            // outermost edge of the ramp texture. The comparison is to four decimals.
            Assert.Equal(0.01f, tu.Min(), 4);
            Assert.Equal(0.98f, tu.Max(), 4);

            // Shape type 3 is a polyline without Z in the shapefile format. It is written here as
            // one part that starts at point 0.
            LineLayer2 line = LoadShape<LineLayer2>(3, TestEnv.Parts(false, new[] { 0 }, null, 0, 20, 0, 30, 40, 0));
            line.DXDevice = device;
            // The line is given the terrain's extent before its symbology is built.
            line.NotifyExtent(terrain.Extent);
            line.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Red, line));
            // A single-colour symbology has one class, with line width 1.
            Assert.Equal(new[] { 1 }, line.Symbology.rampLineWidths);

            PointLayer points = LoadShape<PointLayer>(1, TestEnv.Point(10, 20));
            points.SetSymbology(Symbology2.CreateSinglePointMarkerSymbology(0, points));
            // A single marker symbology takes its one marker size from
            // Settings.PointMarkerDefaultSize.
            Assert.Equal(new[] { Settings.PointMarkerDefaultSize }, points.Symbology.rampPointMarkerSizes);

            // The graphic layer sets its symbology before it has a device or points.
            GraphPointLayer graphics = GraphPointLayer.CreateForTerrain(terrain);
            graphics.AddPointMarker(new Vector3(10, 30, 32), 0, 3);
            // One added marker gives the layer a single "Group" parameter, and that parameter has
            // exactly one unique value.
            Assert.Equal(new[] { "Group" }, graphics.DataParameters);
            Assert.Equal(new object[] { "2" }, graphics.GetParameterUniqueValues("Group"));
            // Drawing has to succeed even though the symbology was created before any device or
            // marker existed.
            graphics.DrawLayer();

            foreach (Symbology2 s in new[] { surface, line.Symbology, points.Symbology, graphics.Symbology })
            {
                // Each symbology round-trips through XML. The copy keeps its Type and serializes
                // to exactly the same string, so a second save of a loaded project writes what the
                // first save wrote.
                string xml = s.SerializeToString();
                Symbology2 back = Symbology2.CreateFromXML(xml);
                Assert.Equal(s.Type, back.Type);
                Assert.Equal(xml, back.SerializeToString());
            }
        }

        [Fact]
        public void ElevationClassesTakeEachLinesOwnHeights()
        {
            // Two lines at heights 5 and 50; the upper class draws three times as wide.
            LineLayer2 line = LoadShape<LineLayer2>(13, TestEnv.Parts(true, new[] { 0 }, null, 0, 0, 5, 10, 0, 5),
                TestEnv.Parts(true, new[] { 0 }, null, 0, 100, 50, 10, 100, 50));
            line.DXDevice = TestEnv.CreateDevice();
            // Two classes over the layer's heights put the line at height 5 in class 0 and the
            // line at height 50 in class 1. Setting the width of index 1 to 3 widens only the
            // upper line.
            Symbology2 classes = Symbology2.CreateSurfaceSymbology(Settings.Ramps[0], 2, line);
            classes.rampLineWidths[1] = 3;
            line.SetSymbology(classes);
            // Half a ribbon is 10 * width * 1.5 / 2 beside its line.
            Extent ribbons = MainFormTests.Get<MeshLayer>(line, "mesh").Extent;
            // Trace: the lower line at y 0 with width 1 reaches 10 * 1 * 1.5 / 2 = 7.5 below it,
            // giving -7.5. The upper line at y 100 with width 3 reaches 22.5 above it, giving
            // 122.5.
            Assert.Equal(new[] { -7.5f, 122.5f }, new[] { ribbons.MinY, ribbons.MaxY });
        }

        [Fact]
        public void ImageTilesGoToTheirFacesAndTexturesFollowTheMesh()
        {
            // 2 x 2 tiles over X 0..10, Y 0..10: a triangle in the top left tile (0), then one in
            // the bottom right tile (3).
            ImageLayer image = new ImageLayer();
            image.DXDevice = TestEnv.CreateDevice();
            // A resolution of 2 splits the image into a 2 x 2 grid. The loop gives all four grid
            // positions the same tile file.
            image.SetImageResolution(2);
            string tile = TestEnv.WriteImage(PixelFormat.Format24bppRgb);
            for (int i = 0; i < 4; i++)
                image.SetImagePartName(i % 2, i / 2, tile);
            // Adds the first three vertices for each requested triangle from six fixed corners,
            // then prepares the layer. With 1 only the top-left triangle is added.
            Action<int> fill = triangles =>
            {
                foreach (Vector3 v in new[] { new Vector3(0, 10, 0), new Vector3(0, 6, 0), new Vector3(4, 10, 0), new Vector3(6, 0, 0), new Vector3(10, 0, 0), new Vector3(10, 4, 0) }.Take(3 * triangles))
                    image.AddVertex(v);
                image.Prepare();
            };
            Func<Mesh> mesh = () => MainFormTests.Get<Mesh>(image, "layerMesh");
            fill(2);
            // The update builds the mesh, which draws untextured until the symbology loads them.
            image.BeginUpdate();
            image.EndUpdate();
            image.DrawLayer();
            // The attribute buffer holds one tile index per face. The two triangles land in tiles
            // 0 and 3.
            Assert.Equal(new[] { 0, 3 }, mesh().LockAttributeBufferArray(LockFlags.None));
            // A null symbology still makes the layer load its tile textures. The outer texture
            // array has four entries, matching the 2 x 2 tiles.
            image.SetSymbology(null);
            Assert.Equal(4, MainFormTests.Get<Texture[][]>(image, "dxTextures").Length);

            // Cleared, the layer is empty, and new vertices make a new mesh.
            image.Clear();
            Assert.True(image.IsEmpty);
            // Drawing a cleared, empty layer must not throw.
            image.DrawLayer();
            fill(1);
            image.SetSymbology(null);
            // After clearing, the new single triangle yields 3 indices and one face, and its
            // textures are loaded again.
            Assert.Equal(3, image.BufferedData.Indices.Count);
            Assert.Equal(1, mesh().NumberFaces);
            Assert.NotNull(MainFormTests.Get<Texture[][]>(image, "dxTextures"));
        }

        [Fact]
        public void BufferedHeightsStayWithTheirSortedVertices()
        {
            // The vertices are added with heights 3 and then 1. After BuildIndex the original
            // heights read 1 then 3, so each height moved with its vertex into the order x 0, x
            // 10.
            BufferedData data = new BufferedData(true, false);
            data.AddVertex(new Vector3(10, 0, 3));
            data.AddVertex(new Vector3(0, 0, 1));
            data.BuildIndex();
            Assert.Equal(new[] { 1f, 3f }, data.OriginalZValues);
        }

        [Fact]
        public void TextureSymbologyOfAnOlderProjectOrWithoutFilesSurvivesSerialization()
        {
            TerrainLayer terrain = TestEnv.LoadTerrain(TestEnv.CreateDevice());
            string image = TestEnv.WriteImage(PixelFormat.Format24bppRgb);
            // An older project stores only the texture's path.
            Symbology2 older = Symbology2.CreateFromXML_10("<texture>" + image + "</texture>", terrain);
            // The legacy form, which holds only the texture path, becomes a single class. Reading
            // it back from the current XML format keeps that path as its one bitmap file name.
            Assert.Equal(1, older.ClassCount);
            Assert.Equal(new[] { image }, Symbology2.CreateFromXML(older.SerializeToString()).rampBitmapFileNames);
            // An enhanced texture symbology has no file names, so no bitmaps are written.
            Symbology2 enhanced = older.CreateEnhancedTextureSymbology();
            // With no file names there is nothing to write as bitmaps, yet the string still
            // round-trips unchanged.
            Assert.Equal(enhanced.SerializeToString(), Symbology2.CreateFromXML(enhanced.SerializeToString()).SerializeToString());
        }

        /// <summary>
        /// Texture symbology on field, one blank image a class; the classes run between bounds.
        /// </summary>
        static Symbology2 Textures(SymbologyClass symClass, string field, params float[] bounds)
        {
            // Every pair of neighbouring bounds makes one class with its index. For example,
            // bounds 0, 11, 22 give class 0 over 0..11 and class 1 over 11..22, each with a blank
            // 4 x 4 bitmap.
            Symbology2 s = new Symbology2(SymbologyType.Texture, symClass, RampRangeDataType.Float);
            s.FieldName = field;
            for (int i = 1; i < bounds.Length; i++)
            {
                s.rampRangeFloat.Add(new RampRange<float>(bounds[i - 1], bounds[i], i - 1));
                s.rampBitmaps.Add(new Bitmap(4, 4));
            }
            return s;
        }

        /// <summary>
        /// A symbology set on an existing mesh gives it the texture coordinates of the list (the
        /// stand-in keeps the list's vertex order).
        /// </summary>
        static void MeshFollowsList(MeshLayer layer)
        {
            // Reads all of the mesh's vertices from its vertex buffer in the mesh's own order.
            CustomVertex.PositionNormalTextured[] mesh = (CustomVertex.PositionNormalTextured[])layer.Mesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionNormalTextured), 0, layer.Mesh.NumberVertices);
            // Compares the u and v pairs position by position, so both the coordinates and the
            // vertex order must match the layer's list.
            Assert.Equal(layer.PositionTexturedVertices.SelectMany(v => new[] { v.Tu, v.Tv }), mesh.SelectMany(v => new[] { v.Tu, v.Tv }));
        }

        [Fact]
        public void SymbologyOnAnExistingMeshMatchesTheList()
        {
            Device device = TestEnv.CreateDevice();
            // Heights from 0: the colour ramp follows them.
            TerrainLayer terrain = (TerrainLayer)TestEnv.Load(new LoadRasterLayerTask(TestEnv.WriteAsc(3, 3, (r, c) => 10 * r + c)));
            terrain.DXDevice = device;
            terrain.SetSymbology(Symbology2.CreateSurfaceSymbology(Settings.Ramps[0], 4, terrain));
            // The second call replaces the symbology on a mesh that already exists, which is the
            // case MeshFollowsList checks.
            terrain.SetSymbology(Symbology2.CreateSurfaceSymbology(Settings.Ramps[0], 4, terrain));
            MeshFollowsList(terrain);
            // Classes by height on the terrain drawn twice as high, on the mesh and rebuilt: its
            // own heights pick them.
            terrain.SetZScale(2);
            // With the z scale at 2 the mesh reaches 44, beyond the top bound of 22. Faces must
            // still be classed by their unscaled heights, so no face is left at attribute -1.
            terrain.SetSymbology(Textures(SymbologyClass.Classified, BaseLayer.ParameterElevation, 0, 11, 22));
            Assert.DoesNotContain(-1, terrain.Mesh.LockAttributeBufferArray(LockFlags.None));
            // Simplifying rebuilds the mesh, and the rebuilt faces must keep a class too.
            terrain.Simplify(8);
            Assert.DoesNotContain(-1, terrain.Mesh.LockAttributeBufferArray(LockFlags.None));

            // A texture on extruded walls.
            PolygonLayer square = LoadShape<PolygonLayer>(5, TestEnv.Parts(false, new[] { 0 }, null, 0, 0, 0, 0, 10, 0, 10, 10, 0, 10, 0, 0, 0, 0, 0));
            square.DXDevice = device;
            square.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Blue, square));
            square.AssignZValues(12f);
            Extrusion.ExtrusionFloor = 0;
            MeshLayer sides = (MeshLayer)Extrusion.CreateExtrusion(square);
            sides.SetSymbology(Textures(SymbologyClass.Single, BaseLayer.ParameterElevation, 0, 12));
            MeshFollowsList(sides);

            // By an attribute, on multipatch walls turned upside down: their heights leave the
            // list's order.
            string file = TestEnv.WriteShp(31, TestEnv.Parts(true, new[] { 0 }, new[] { 0 }, 0, 0, 0, 0, 0, 10, 10, 0, 0, 10, 0, 10),
                TestEnv.Parts(true, new[] { 0 }, new[] { 0 }, 20, 0, 0, 20, 0, 10, 30, 0, 0, 30, 0, 10));
            // The attribute rows give the walls heights 1 and 9 and names "h1" and "h9".
            WriteDbf(file, 1, 9);
            MeshLayer walls = (MeshLayer)TestEnv.Load(new LoadShapeLayerTask(file));
            walls.DXDevice = device;
            walls.LoadDbfData();
            Symbology2 colours = Symbology2.CreateSurfaceSymbology(Settings.Ramps[0], 2, walls);
            colours.FieldName = "height";
            walls.SetSymbology(colours);
            // A z scale of -1 flips the walls. The symbology is then set again on the flipped
            // mesh, whose vertex heights no longer follow the list's order.
            walls.SetZScale(-1);
            walls.SetSymbology(colours);
            MeshFollowsList(walls);
            walls.CreateEnhancedTextureSymbology = false;
            walls.SetSymbology(Textures(SymbologyClass.Classified, "height", 0, 5, 10));
            // Trace: the wall with height 1 falls in 0..5 and the wall with height 9 falls in
            // 5..10. Each four-point strip makes two faces, so the attributes are 0, 0, 1, 1.
            Assert.Equal(new[] { 0, 0, 1, 1 }, walls.Mesh.LockAttributeBufferArray(LockFlags.None));

            // Classes of whole numbers.
            walls.CreateEnhancedTextureSymbology = true;
            Symbology2 whole = new Symbology2(SymbologyType.Texture, SymbologyClass.Classified, RampRangeDataType.Int);
            whole.FieldName = "height";
            for (int i = 0; i < 2; i++)
            {
                // Integer ranges 0..5 and 5..10 split the walls the same way as the float classes
                // above.
                whole.rampRangeInt.Add(new RampRange<int>(5 * i, 5 * i + 5, i));
                whole.rampBitmaps.Add(new Bitmap(4, 4));
            }
            walls.SetSymbology(whole);
            Assert.Equal(new[] { 0, 0, 1, 1 }, walls.Mesh.LockAttributeBufferArray(LockFlags.None));

            // Unique values after enhanced classes: a rebuilt mesh takes the unique values.
            walls.SetSymbology(Textures(SymbologyClass.Classified, "height", 0, 5, 10));
            Symbology2 names = new Symbology2(SymbologyType.Texture, SymbologyClass.UniqueValues, RampRangeDataType.String);
            names.FieldName = "name";
            foreach (string name in new[] { "h1", "h9" })
            {
                // ClassCount is read before the class is added, so "h1" becomes class 0 and "h9"
                // becomes class 1.
                names.rampRangeString.Add(new RampRange<string>(name, name, names.ClassCount));
                names.rampBitmaps.Add(new Bitmap(4, 4));
            }
            walls.SetSymbology(names);
            // Restoring the shapefile heights rebuilds the mesh, and the rebuilt faces keep the
            // unique-value classes.
            walls.AssignZValues();
            Assert.Equal(new[] { 0, 0, 1, 1 }, walls.Mesh.LockAttributeBufferArray(LockFlags.None));
        }

        [Fact]
        public void ClearedLayerTakesNewData()
        {
            MeshLayer layer = new MeshLayer(true, false);
            layer.DXDevice = TestEnv.CreateDevice();
            layer.AddTriangle(new Vector3(0, 0, 0), new Vector3(1, 0, 0), new Vector3(0, 1, 0));
            layer.Prepare();
            layer.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Red, layer));
            // Clear drops the first triangle. The update that follows must build from the new
            // triangle alone.
            layer.Clear();
            layer.BeginUpdate();
            layer.AddTriangle(new Vector3(5, 5, 1), new Vector3(6, 5, 1), new Vector3(5, 6, 1));
            layer.Prepare();
            layer.EndUpdate();
            Assert.Equal(3, layer.PositionTexturedVertices.Count);
            // The point (5.2, 5.2) lies inside the new triangle, so a height is found there. The
            // old triangle at (0..1, 0..1) is gone.
            Assert.True(layer.GetZValue(5.2f, 5.2f, out float z));
        }

        internal static void WriteDbf(string shapeFile, params double[] heights)
        {
            // The table has a numeric "height" column and a 10-character "name" column.
            List<DbfField> fields = new List<DbfField> { new DbfNumericDoubleField("height"), new DbfCharacterField("name", 10) };
            // The table takes the shapefile's name with a .dbf extension, which places the
            // attributes beside the shapefile.
            using (DbfWriter writer = new DbfWriter(Path.ChangeExtension(shapeFile, "dbf"), fields))
            {
                foreach (double h in heights)
                {
                    // Each height becomes one row, and its name is "h" followed by the height. For
                    // example, 100 gives "h100". Write stores the fields' current values as a
                    // record.
                    fields[0].Value = h;
                    fields[1].Value = "h" + h;
                    writer.Write();
                }
            }
        }

        [Fact]
        public void ZValuesComeFromUserTerrainAttributeOrSource()
        {
            TerrainLayer terrain = TestEnv.LoadTerrain(TestEnv.CreateDevice());
            string file = TestEnv.WriteShp(11, TestEnv.Point(10, 30, 5), TestEnv.Point(20, 40, 7));
            WriteDbf(file, 100, 200);
            PointLayer points = (PointLayer)TestEnv.Load(new LoadShapeLayerTask(file));
            Func<float[]> z = () => points.Points.AllVertices.Select(v => v.Z).ToArray();

            // A constant height replaces both source heights and marks the heights as
            // user-defined.
            points.AssignZValues(3f);
            Assert.Equal(new[] { 3f, 3f }, z());
            Assert.Equal(ZValues.UserDefined, points.ZValues);

            // Draped (the terrain is 60 - y + x / 10), then the offset is set twice as a total.
            points.AssignZValues(terrain);
            points.AddZOffset(10);
            // Trace on 60 - y + x / 10: (10, 30) gives 31, and (20, 40) gives 22. Adding 10 gives
            // 41 and 32.
            Assert.Equal(new[] { 41f, 32f }, z());
            // The offset replaces the earlier one instead of adding to it: 31 + 15 = 46 and 22 +
            // 15 = 37.
            points.AddZOffset(15);
            Assert.Equal(new[] { 46f, 37f }, z());
            Assert.Same(terrain, points.ZFromLayer);

            // An attribute read as the layer dialog reads it.
            DBFReader reader = new DBFReader(points.DBFFileNameFull);
            List<float> values = new List<float>();
            int field = reader.GetFieldIndex("height");
            // 'N' is the dBase numeric field type.
            Assert.Equal('N', reader.GetFieldType("height"));
            while (reader.MoveNext())
                values.Add(Convert.ToSingle(reader.GetValue(field)));
            reader.Close();
            // Taking heights from an attribute resets the offset to 0.
            points.AssignZValues("height", values);
            Assert.Equal(new[] { 100f, 200f }, z());
            Assert.Equal("height", points.ZValuesFromAttrName);
            Assert.Equal(0, points.ZOffset);

            points.LoadDbfData();
            Assert.Equal(new[] { "height", "name" }, points.DataParameters);
            // The range is returned as the table's double values, not as floats.
            Assert.Equal(new object[] { 100.0, 200.0 }, points.GetParameterRange("height"));
            RampRangeDataType type;
            Assert.True(points.GetParameterType("name", out type));
            Assert.Equal(RampRangeDataType.String, type);

            // Called with no arguments, AssignZValues restores the heights stored in the
            // shapefile.
            points.AssignZValues();
            Assert.Equal(new[] { 5f, 7f }, z());
            Assert.Equal(ZValues.FromShapeFile, points.ZValues);
        }

        [Fact]
        public void ZRangeFollowsTheCurrentHeights()
        {
            Device device = TestEnv.CreateDevice();
            TerrainLayer terrain = TestEnv.LoadTerrain(device);
            PolygonLayer polygon = LoadShape<PolygonLayer>(15, TestEnv.Parts(true, new[] { 0 }, null, 10, 30, 5, 10, 40, 6, 20, 40, 7, 20, 30, 5, 10, 30, 5));
            polygon.DXDevice = device;
            LineLayer2 line = LoadShape<LineLayer2>(13, TestEnv.Parts(true, new[] { 0 }, null, 10, 30, 5, 20, 40, 7));
            line.DXDevice = device;
            line.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Red, line));
            // Shape types 11 and 15 are point and polygon with Z. The three layers share the
            // corners (10, 30) at height 5 and (20, 40) at height 7.
            BaseLayer[] layers = { LoadShape<PointLayer>(11, TestEnv.Point(10, 30, 5), TestEnv.Point(20, 40, 7)), polygon, line };
            // Draped on the terrain (60 - y + x / 10) and raised by 10: the points and the line at
            // 32 and 41, the polygon's corners at 31 to 42.
            float[][] draped = { new[] { 32f, 41f }, new[] { 31f, 42f }, new[] { 32f, 41f } };
            for (int i = 0; i < layers.Length; i++)
            {
                BaseLayer layer = layers[i];
                // Checks that the extent's z bounds and the elevation parameter's range agree with
                // each other and with the expected values.
                Action<float, float> range = (min, max) =>
                {
                    Assert.Equal(new[] { min, max }, new[] { layer.Extent.MinZ, layer.Extent.MaxZ });
                    Assert.Equal(new object[] { min, max }, layer.GetParameterRange(BaseLayer.ParameterElevation));
                };
                layer.AssignZValues(42.5f);
                range(42.5f, 42.5f);
                layer.AssignZValues(terrain);
                layer.AddZOffset(10);
                range(draped[i][0], draped[i][1]);
                layer.AssignZValues();
                // The shapefile heights of every layer lie between 5 and 7.
                range(5, 7);
            }
        }

        [Fact]
        public void ExtrusionBuildsWallsDownToTheFloor()
        {
            Device device = TestEnv.CreateDevice();
            Extrusion.ExtrusionFloor = 0;

            LineLayer2 line = LoadShape<LineLayer2>(13, TestEnv.Parts(true, new[] { 0 }, null, 0, 0, 5, 10, 0, 6, 10, 10, 7));
            line.DXDevice = device;
            line.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Red, line));
            MeshLayer walls = (MeshLayer)Extrusion.CreateExtrusion(line);
            Assert.Same(walls, line.ExtrudedLayer);
            Assert.True(walls.IsExtrudedLayer);
            // The three points make two segments, each a wall of two triangles, so 2 * 2 * 3 = 12
            // indices.
            Assert.Equal(2 * 2 * 3, walls.BufferedData.Indices.Count);
            // The walls run from the floor at 0 up to the line's highest point, 7.
            Assert.Equal(new[] { 0f, 7f }, new[] { walls.Extent.MinZ, walls.Extent.MaxZ });

            // A square raised to 12 after loading: its ring follows.
            PolygonLayer polygon = LoadShape<PolygonLayer>(5, TestEnv.Parts(false, new[] { 0 }, null, 0, 0, 0, 0, 10, 0, 10, 10, 0, 10, 0, 0, 0, 0, 0));
            polygon.DXDevice = device;
            polygon.SetSymbology(Symbology2.CreateSingleColorSymbology(Color.Blue, polygon));
            polygon.AssignZValues(12f);
            walls = (MeshLayer)Extrusion.CreateExtrusion(polygon);
            Assert.Same(walls, polygon.ExtrudedLayer);
            // The four sides of the square each make two triangles, so 4 * 2 * 3 = 24 indices.
            Assert.Equal(4 * 2 * 3, walls.BufferedData.Indices.Count);
            Assert.Equal(new[] { 0f, 12f }, new[] { walls.Extent.MinZ, walls.Extent.MaxZ });

            PointLayer points = LoadShape<PointLayer>(11, TestEnv.Point(1, 2, 3), TestEnv.Point(4, 5, 6));
            points.DXDevice = device;
            points.SetSymbology(Symbology2.CreateSinglePointMarkerSymbology(0, points));
            LineLayer2 posts = (LineLayer2)Extrusion.CreateExtrusion(points);
            Assert.True(posts.IsExtrudedLayer);
            // Each point becomes a two-vertex post from its own height down to the floor at 0.
            Assert.Equal(new[] { new Vector3(1, 2, 3), new Vector3(1, 2, 0), new Vector3(4, 5, 6), new Vector3(4, 5, 0) },
                posts.Lines.SelectMany(l => l.PointsData));
        }

        [Fact]
        public void IdentifyAndElevationHitTheTerrain()
        {
            Device device = TestEnv.CreateDevice();
            TerrainLayer terrain = TestEnv.LoadTerrain(device);
            device.Transform.World = Matrix.Scaling(1, 1, 1);
            // The camera looks straight down from 500 above (10, 25), with y pointing up on the
            // screen.
            device.Transform.View = Matrix.LookAtRH(new Vector3(10, 25, 500), new Vector3(10, 25, 0), new Vector3(0, 1, 0));
            device.Transform.Projection = Matrix.PerspectiveFovRH((float)Math.PI / 4, 1, 1, 1000);

            Vector3 p;
            Assert.True(terrain.IdentifyPosition(50, 50, out p));
            // The ray hits (10, 25), where 60 - 25 + 10 / 10 = 36.
            Assert.Equal(new[] { 10f, 25f, 36f }, new[] { p.X, p.Y, p.Z }.Select(c => (float)Math.Round(c, 3)));
            Assert.False(terrain.IdentifyPosition(0, 0, out p));

            // On a vertex the vertex's height; between vertices the surface under the point.
            float z;
            Assert.True(terrain.GetZValue(10, 30, out z));
            // At the vertex (10, 30): 60 - 30 + 1 = 31.
            Assert.Equal(31f, z);
            Assert.True(terrain.GetZValue(10.4f, 25.2f, out z));
            // Between vertices the plane gives 60 - 25.2 + 1.04 = 35.84.
            Assert.Equal(35.84f, z, 3);
            Assert.False(terrain.GetZValue(100, 100, out z));
            // Beside the extent, level with a row inside it, nothing is found.
            Assert.False(terrain.GetZValue(41.5f, 19.5f, out z));
        }
    }
}
