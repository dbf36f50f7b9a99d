/*
 * Keeps two kinds of layer. GraphPointLayer holds placed point markers: each point is a vertex
 * paired by position with a row of a one-column Group table, and each group is a unique-values
 * symbology class stored as three parallel lists (range, marker index, marker size) kept aligned
 * by position. Adding or deleting points changes vertices and rows together, then Prepare and
 * RecreateOrderedLists rebuild. ImageLayer drapes a grid of image tiles over its vertices:
 * SetImageResolution and SetImagePartName record one file per tile, and Prepare computes texture
 * coordinates. RecreateMeshes then tags each face with its tile index, and DrawLayer draws the
 * faces tile by tile with the textures SetSymbology loads.
 */
using System;
using System.IO;
using System.Threading;
using System.Drawing;
using System.Data;
using System.Xml;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
using RampRangeString = LordaTia.RampRange<string>;

namespace LordaTia
{
    public class GraphPointLayer : PointLayer
    {
        public static readonly string FileNameLabel = "Graphic Layer";

        public class XMLTagNames
        {
            public static readonly string Root = "data";
            public static readonly string Point = "point";
            public static readonly string PointAttrX = "x";
            public static readonly string PointAttrY = "y";
            public static readonly string PointAttrZ = "z";
            public static readonly string PointAttrGroup = "group";
        }

        /// <summary>
        /// Source of generated group names; SetSymbology resets it to ClassCount + 1 and
        /// GenerateGroupName increments before use, so with no classes the first generated name is
        /// "2".
        /// </summary>
        private int GroupCounter;

        public GraphPointLayer()
            : base(false)
        {

            this.FileName = GraphPointLayer.FileNameLabel;
            FileNameFull = this.FileName;
            Capabilites.HasDataValues = true;
            Capabilites.HasZValues = false;
            // The table must exist before CreateSymbology, whose field name refers to its Group
            // column.
            LoadDbfData();
            CreateSymbology();
        }

        public override void LoadDbfData()
        {
            RampRangeDataType rt;
            // An existing table is kept, so a second call neither drops rows nor registers the
            // column twice.
            if (this.DbfDataTable != null)
                return;
            this.DbfDataTable = new DataTable("GraphicPointLayer");
            this.DbfDataTable.Columns.Add("Group", typeof(string));
            for (int i = 0; i < this.DbfDataTable.Columns.Count; i++)
            {
                string s = this.DbfDataTable.Columns[i].ColumnName;
                // Only columns whose type GetParameterType accepts are listed in DbfParameters;
                // here the loop sees just the Group column.
                if (GetParameterType(s, out rt))
                    this.DbfParameters.Add(s);
            }
        }

        public static GraphPointLayer CreateForTerrain(TerrainLayer terrain)
        {
            // The new layer shares the terrain's device and takes its Z from the terrain with no
            // offset.
            GraphPointLayer pl = new GraphPointLayer();
            pl.DXDevice = terrain.DXDevice;
            pl.ZValues = ZValues.FromLayer;
            pl.ZFromLayer = terrain;
            pl.ZOffset = 0;
            return pl;
        }

        public void CreateSymbology()
        {
            // Unique values on the string Group field: each group name becomes one class with its
            // own marker and size.
            SetSymbology(new Symbology2(SymbologyType.PointMarker, SymbologyClass.UniqueValues, RampRangeDataType.String));
            this.Symbology.FieldName = "Group";
        }

        public string FindGroup(int pmIndex, int pmSize)
        {
            // Linear search over the parallel marker lists; the first class with the same marker
            // index and size wins, so equal marker settings always land in the same group.
            for (int i = 0; i < this.Symbology.ClassCount; i++)
            {
                if (this.Symbology.rampPointMarkers[i] == pmIndex && this.Symbology.rampPointMarkerSizes[i] == pmSize)
                    return this.Symbology.rampRangeString[i].ValueFrom; // it's the name of the group in this case
            }
            return null;
        }

        protected int AddSymbologyItem(int pmIndex, int pmSize, string groupName)
        {
            // From and to are both the group name, and the index is the position the class takes,
            // matching the positions the two marker lists get next.
            this.Symbology.rampRangeString.Add(new RampRangeString(groupName, groupName, this.Symbology.rampRangeString.Count));
            this.Symbology.rampPointMarkers.Add(pmIndex);
            this.Symbology.rampPointMarkerSizes.Add(pmSize);
            return this.Symbology.ClassCount;
        }

        public string GenerateGroupName()
        {
            return "" + (++this.GroupCounter);
        }

        public void AddPointMarker(Vector3 v, string Group)
        {
            // The row index and the vertex position stay equal because both are appended last.
            DbfDataTable.Rows.Add(new object[] { Group });
            AddVertex(v, DbfDataTable.Rows.Count - 1);
            Prepare();
            RecreateOrderedLists();
        }

        public void AddPointMarkerBatch(Vector3 v, string Group)
        {
            DbfDataTable.Rows.Add(new object[] { Group });
            // Unlike the overload above, neither Prepare nor RecreateOrderedLists runs here, so
            // many points can be added and rebuilt once by a later call.
            AddVertex(v, DbfDataTable.Rows.Count - 1);
        }

        public void AddPointMarker(Vector3 v, int pmIndex, int pmSize)
        {
            // A null result means no class has this marker and size yet; a new group name and
            // class are created for it before the point is added.
            string Group = FindGroup(pmIndex, pmSize);
            if (Group == null)
            {
                Group = GenerateGroupName();
                AddSymbologyItem(pmIndex, pmSize, Group);
            }
            AddPointMarker(v, Group);
        }

        public void DeleteLast()
        {
            // An empty layer is left as is, so calling this repeatedly is harmless.
            if (Points.AllVertices.Count == 0)
                return;
            // Vertex, data index and table row are removed together to keep their positions
            // aligned.
            Points.AllVertices.RemoveAt(Points.AllVertices.Count - 1);
            Points.DataIndices.RemoveAt(Points.DataIndices.Count - 1);
            DbfDataTable.Rows.RemoveAt(DbfDataTable.Rows.Count - 1);
            Prepare();
            RecreateOrderedLists();
        }

        public void DeleteAll()
        {
            // Clears the symbology classes as well, so groups made later start a fresh class list.
            Points.Dispose();
            DbfDataTable.Rows.Clear();
            this.Symbology.rampRangeString.Clear();
            this.Symbology.rampPointMarkers.Clear();
            this.Symbology.rampPointMarkerSizes.Clear();
            Prepare();
            RecreateOrderedLists();
        }

        public void DeleteGroup(string groupName)
        {
            // first the points
            for (int i = DbfDataTable.Rows.Count - 1; i >= 0; i--)
                if (DbfDataTable.Rows[i][0].ToString() == groupName)
                {
                    // The loop runs backwards so each removal shifts only rows already visited;
                    // row i and vertex i must describe the same point.
                    DbfDataTable.Rows.RemoveAt(i);
                    Points.AllVertices.RemoveAt(i);
                }
            // After removals the remaining rows are renumbered, so DataIndices is rebuilt as 0, 1,
            // 2, ... to point each vertex at its new row.
            Points.DataIndices.Clear();
            for (int i = 0; i < Points.AllVertices.Count; i++)
                Points.DataIndices.Add(i);
            // now the symbology
            int index = this.Symbology.rampRangeString.FindIndex(
             delegate(RampRangeString item)
             {
                 return item.ValueFrom == groupName;
             }
            );
            // Removes the class at the position of the group; the two marker lists lose the same
            // position below. A group without a class has only its points removed.
            if (index != -1)
            {
                this.Symbology.rampRangeString.RemoveAt(index);
                for (int i = index; i < this.Symbology.rampRangeString.Count; i++)
                {
                    RampRangeString r = this.Symbology.rampRangeString[i];
                    // Later classes move up one position, so their stored index drops by one to
                    // match; the item is written back into the list after the change.
                    r.Index--;
                    this.Symbology.rampRangeString[i] = r;
                }
                this.Symbology.rampPointMarkers.RemoveAt(index);
                this.Symbology.rampPointMarkerSizes.RemoveAt(index);
            }

            Prepare();
            RecreateOrderedLists();
        }

        public string SerializeDataToString()
        {
            StringWriter stringWriter = new StringWriter();
            // Writes <data> with one <point x= y= z= group=/> per vertex, each coordinate passed
            // through Toolbox.FloatToInt.
            XmlTextWriter writer = new XmlTextWriter(stringWriter);
            writer.Formatting = Formatting.Indented;
            writer.WriteStartElement(XMLTagNames.Root);
            int i = 0;
            // i walks the table rows alongside the vertices, pairing each point with its group by
            // position.
            Points.AllVertices.ForEach(delegate(Vector3 p)
            {
                writer.WriteStartElement(XMLTagNames.Point);
                writer.WriteAttributeString(XMLTagNames.PointAttrX, Toolbox.FloatToInt(p.X).ToString());
                writer.WriteAttributeString(XMLTagNames.PointAttrY, Toolbox.FloatToInt(p.Y).ToString());
                writer.WriteAttributeString(XMLTagNames.PointAttrZ, Toolbox.FloatToInt(p.Z).ToString());
                writer.WriteAttributeString(XMLTagNames.PointAttrGroup, DbfDataTable.Rows[i++][0].ToString());
                writer.WriteEndElement();
            }
            );
            writer.WriteEndElement();
            // The writer is closed before the text is read so all of its output is in the string
            // writer.
            writer.Close();
            return stringWriter.ToString();
        }

        public override void SetSymbology(Symbology2 symbology)
        {
            base.SetSymbology(symbology);
            // Basing the counter on the class count keeps generated names apart from the numbered
            // names a loaded symbology may already hold.
            this.GroupCounter = symbology.ClassCount + 1;
        }
    }

    public class ImageLayer : BaseLayer
    {
        /// <summary>
        /// Built by RecreateMeshes with one attribute per face naming its tile; null until then and
        /// after Clear.
        /// </summary>
        protected Mesh layerMesh;
        protected BufferedData bufferedData;

        public BufferedData BufferedData { get { return bufferedData; } }

        /// <summary>
        /// Vertices with texture coordinates, filled by Prepare; RecreateMeshes and AssignZValues
        /// read them.
        /// </summary>
        private CustomVertex.PositionTextured[] PositionTextured;

        public static readonly int MaxGridResolution = 16;
        
        /// <summary>
        /// One entry means each tile has exactly one texture level, index 0.
        /// </summary>
        public static readonly int[] MipLevelResolutions = new int[] { 256 }; // MipLevelResolutions[0] is the regular resolution

        protected string[][] mipTexturesFileNames;
        protected Texture[][] dxTextures; // how to read this out: [x+y*GridResolution][mip], x,y are the grid coordinates, usually loop over x then y

        /// <summary>
        /// Number of tiles per side; the image is GridResolution × GridResolution tiles.
        /// </summary>
        public int GridResolution { get; private set; }

        public ImageLayer()
            : base(false)
        {
            // Holds the vertices and triangle indices the mesh is built from.
            this.bufferedData = new BufferedData(false, false);
            Capabilites.CanExtrude = false;
            Capabilites.CanUseForeignZ = true;
            Capabilites.HasZValues = false;
            Capabilites.SymbologyCapabilities.SupportsColor = false;
            Capabilites.SymbologyCapabilities.SupportsDbAttributes = false;
            Capabilites.SymbologyCapabilities.SupportsGradient = false;
            Capabilites.SymbologyCapabilities.SupportsPointMarker = false;
            Capabilites.SymbologyCapabilities.SupportsSingle = false;
            Capabilites.SymbologyCapabilities.SupportsTexture = false;
            Capabilites.SymbologyCapabilities.SupportsUniqueValues = false;
        }

        public void SetImageResolution(int gridResolution)
        {
            // One slot per tile, each holding a file name per mip level; calling again drops names
            // set before.
            this.mipTexturesFileNames = new string[gridResolution * gridResolution][];
            for (int i = 0; i < this.mipTexturesFileNames.Length; i++)
                this.mipTexturesFileNames[i] = new string[MipLevelResolutions.Length];
            // this.dxTextures will be initialized in SetSymbology (ie. when the mipTexturesFileNames are already set)
            // also because we don't know yet the D3D Device
            this.GridResolution = gridResolution;
        }

        public void SetImagePartName(int x, int y, string fileName)
        {
            // For GridResolution 4, x = 1 and y = 2 give slot 1 + 2 × 4 = 9.
            mipTexturesFileNames[x + y * GridResolution][0] = fileName; // it means set the mip level 0
        }

        public override void AddVertex(Vector3 v)
        {
            // The vertex goes both to the base layer and to bufferedData, whose copy is the one
            // the mesh uses.
            base.AddVertex(v);
            this.BufferedData.AddVertex(v);
        }

        public override bool IsEmpty
        {
            // Emptiness is judged by the mesh vertices, not by the base layer's data.
            get { return this.bufferedData.AllVertices.Count == 0; }
        }

        public override void Clear()
        {
            base.Clear();
            this.bufferedData.Dispose();
            if (layerMesh != null)
                this.layerMesh.Dispose();
            if (this.mipTexturesFileNames != null)
            {
                // Textures are disposed tile by tile and level by level; with no file name slots
                // there are none to dispose.
                for (int i = 0; i < this.mipTexturesFileNames.Length; i++)
                    for (int j = 0; j < mipTexturesFileNames[i].Length; j++)
                        if (dxTextures != null)
                            dxTextures[i][j].Dispose();
            }
            // Forgotten once disposed, so nothing draws or disposes them again and the next
            // SetSymbology loads the textures anew.
            this.layerMesh = null;
            this.dxTextures = null;
        }

        public override void Prepare()
        {
            base.Prepare();
            // Triangle indices must be built here, since RecreateMeshes reads them and needs
            // PositionTextured filled.
            this.bufferedData.BuildIndex();
            this.PositionTextured = this.bufferedData.ToPositionTexturedArray();
            for (int i = 0; i < this.PositionTextured.Length; i++)
            {
                CustomVertex.PositionTextured t = PositionTextured[i];
                // Coordinates run from 0 to GridResolution across the extent, one unit per tile;
                // e.g. GridResolution 4, MinX 0, DeltaX 100 and X 60 give Tu = 60 / 25 = 2.4.
                t.Tv = (t.Y - this.Extent.MinY) / (this.Extent.DeltaY / GridResolution);
                t.Tu = (t.X - this.Extent.MinX) / (this.Extent.DeltaX / GridResolution);
                PositionTextured[i] = t;
            }
        }

        public override void DrawLayer()
        {
            if (this.layerMesh == null)
                return;
            DXDevice.RenderState.Lighting = false;
            // Mirror addressing maps texture coordinates past 1 back into the texture, as the
            // coordinates from Prepare exceed 1 outside the first tile.
            DXDevice.SetSamplerState(0, SamplerStageStates.AddressU, (int)TextureAddress.Mirror);
            DXDevice.SetSamplerState(0, SamplerStageStates.AddressV, (int)TextureAddress.Mirror);
            // One subset per attribute value, so each tile is drawn with its own texture.
            for (int i = 0, cnt = layerMesh.GetAttributeTable().Length; i != cnt; i++)
            {
                // Subset i is the tile with index i, drawn with its mip level 0 texture, or
                // untextured until SetSymbology has loaded the textures.
                DXDevice.SetTexture(0, this.dxTextures == null ? null : this.dxTextures[i][0]);
                layerMesh.DrawSubset(i);
                DXDevice.SetTexture(0, null);
            }
            // Lighting and Wrap addressing are restored so layers drawn afterwards see the usual
            // device state.
            DXDevice.RenderState.Lighting = true;
            DXDevice.SetSamplerState(0, SamplerStageStates.AddressU, (int)TextureAddress.Wrap);
            DXDevice.SetSamplerState(0, SamplerStageStates.AddressV, (int)TextureAddress.Wrap);
        }

        protected virtual void RecreateMeshes()
        {
            if (this.layerMesh != null)
                this.layerMesh.Dispose();
            // Face count is indices / 3 and the vertex count comes from PositionTextured, so
            // Prepare must have run; indices are 32-bit.
            Mesh m = new Mesh(this.BufferedData.Indices.Count / 3, PositionTextured.Length, MeshFlags.Managed | MeshFlags.Use32Bit, CustomVertex.PositionTextured.Format, this.DXDevice);
            m.SetVertexBufferData(PositionTextured, LockFlags.None); // WriteOnly does not work if we want to make the adjacency list
            m.SetIndexBufferData(this.BufferedData.Indices.ToArray(), LockFlags.None);
            int[] adjacency = new int[m.NumberFaces * 3];
            int[] indices = this.BufferedData.Indices.ToArray(); // simply a faster way to access indices values
            int[] attributeBuffer = m.LockAttributeBufferArray(LockFlags.Discard);
            // The attribute buffer has one entry per face; each face gets the tile holding the
            // largest X and Y of its three corners.
            for (int i = 0; i < attributeBuffer.Length; i++)
            {
                CustomVertex.PositionTextured v1 = PositionTextured[indices[i * 3]]; // the face i, points 0, 1, 2
                CustomVertex.PositionTextured v2 = PositionTextured[indices[i * 3 + 1]];
                CustomVertex.PositionTextured v3 = PositionTextured[indices[i * 3 + 2]];
                
                float x1 = v1.X - this.Extent.MinX;
                float x2 = v2.X - this.Extent.MinX;
                float x3 = v3.X - this.Extent.MinX;
                float y1 = v1.Y - this.Extent.MinY;
                float y2 = v2.Y - this.Extent.MinY;
                float y3 = v3.Y - this.Extent.MinY;
                float xmax = Math.Max(x1, Math.Max(x2, x3));
                float ymax = Math.Max(y1, Math.Max(y2, y3));

                // E.g. GridResolution 4, DeltaX 100 and xmax 60 give floor(2.4) = 2; DeltaY 100
                // and ymax 80 give yy = 4 - 1 - 3 = 0, so row 0 is the top tile and the attribute
                // is 2.
                int xx = Convert.ToInt32(Math.Floor(xmax / this.Extent.DeltaX * GridResolution));
                int yy = GridResolution - 1 - Convert.ToInt32(Math.Floor(ymax / this.Extent.DeltaY * GridResolution));

                // A corner on the maximum X or Y edge would give column GridResolution or row -1;
                // both are clamped to the last valid tile.
                if (xx >= GridResolution)
                    xx = GridResolution - 1;
                if (yy < 0)
                    yy = 0;

                attributeBuffer[i] = xx + yy * GridResolution;
            }
            m.UnlockAttributeBuffer(attributeBuffer);
            m.GenerateAdjacency(0.5f, adjacency);
            // The vertex-cache optimization also sorts faces by attribute, which yields the
            // attribute table DrawLayer walks.
            m.OptimizeInPlace(MeshFlags.OptimizeVertexCache, adjacency);
            this.layerMesh = m;
        }

        public override void SetSymbology(Symbology2 symbology)
        {
            if (this.dxTextures != null) // symbology does not support changing
                return;
            // Every slot needs a file name and DXDevice must be set, because all tiles load here.
            // A mesh not yet built by EndUpdate then needs Prepare to have filled PositionTextured.
            this.dxTextures = new Texture[this.GridResolution * this.GridResolution][];
            for (int i = 0; i < this.dxTextures.Length; i++)
            {
                this.dxTextures[i] = new Texture[MipLevelResolutions.Length];
                for (int j = 0; j < MipLevelResolutions.Length; j++)
                    this.dxTextures[i][j] = TextureLoader.FromFile(DXDevice, mipTexturesFileNames[i][j]);
            }
            // A mesh already built in EndUpdate is kept; only the textures are new.
            if (this.layerMesh == null)
                RecreateMeshes();
        }

        public override void AssignZValues(float newZ)
        {
            base.AssignZValues(newZ);
            // With a mesh, Z is written into its vertex buffer; without one, into PositionTextured
            // so a mesh built later starts with the new Z.
            if (this.layerMesh != null)
            {
                CustomVertex.PositionTextured[] vertices = (CustomVertex.PositionTextured[])this.layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionTextured), 0, layerMesh.NumberVertices);
                for (int i = 0; i < vertices.Length; i++)
                    vertices[i].Z = newZ;
                this.layerMesh.VertexBuffer.Unlock();
            }
            else
            {
                for (int i = 0; i < PositionTextured.Length; i++)
                {
                    CustomVertex.PositionTextured t = PositionTextured[i];
                    t.Z = newZ;
                    PositionTextured[i] = t;
                }
            }
        }

        public override void AssignZValues(MeshLayer source)
        {
            base.AssignZValues(source);
            float z;
            // Needs the mesh to exist; each vertex takes the source's Z at its X and Y.
            CustomVertex.PositionTextured[] vertices = (CustomVertex.PositionTextured[])this.layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionTextured), 0, layerMesh.NumberVertices);
            for (int i = 0; i < vertices.Length; i++)
            {
                if (!source.GetZValue(vertices[i].X, vertices[i].Y, out z))
                    z = 0; // whatever this behavior, should not happen here
                vertices[i].Z = z;
            }
            this.layerMesh.VertexBuffer.Unlock();
        }

        public override void AddZOffset(float offset)
        {
            // Taken before the base call runs; vertices move by the difference from the current
            // offset, e.g. current 2 and new 5 raise every Z by 3.
            float diff = offset - ZOffset;
            base.AddZOffset(offset);
            CustomVertex.PositionTextured[] vertices = (CustomVertex.PositionTextured[])this.layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionTextured), 0, layerMesh.NumberVertices);
            for (int i = 0; i < vertices.Length; i++)
                vertices[i].Z += diff;
            this.layerMesh.VertexBuffer.Unlock();
        }

        public override void EndUpdate()
        {
            base.EndUpdate();
            if (layerMesh == null) // in case when we've not loaded the symbology and we don't have the mesh created yet
                RecreateMeshes();
        }
    }
}
