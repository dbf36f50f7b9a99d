/*
 * Builds and keeps a Direct3D triangle mesh for a layer and styles its faces with ramp or class
 * textures. Vertices enter through AddTriangle and AddVertex into bufferedData. Prepare indexes
 * them and copies them into the positionTextured list. RecreateMeshes, run from EndUpdate,
 * SetSymbology and the height edits, turns that list into the mesh, sets a texture id per face,
 * optionally simplifies, then optimizes and adds normals. SetSymbology rebuilds the textures and
 * texture coordinates, and height edits patch both the list and the locked vertex buffer, falling
 * back to a rebuild when no mesh exists and no update is running.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.DirectX.Direct3D;
using Microsoft.DirectX;
using System.Drawing;
using BriveLia;
using PositionTexturedComparer = LordaTia.Toolbox.PositionTexturedComparer;

namespace LordaTia
{
    /// <summary>
    /// Holds three copies of the vertices: bufferedData with source coordinates, positionTextured
    /// with scaled Z and texture coordinates in the same order, and the mesh vertex buffer, which
    /// the optimizer reorders. Each edit must keep all three in step.
    /// </summary>
    public class MeshLayer : BaseLayer
    {
        #region Variables
        /// <summary>
        /// Mesh object
        /// </summary>
        protected Mesh layerMesh;
        /// <summary>
        /// Used to handle indexed meshes and vertex data
        /// </summary>
        protected BufferedData bufferedData;

        
        /// <summary>
        /// particular texture for each face.
        /// </summary>
        protected List<Texture> SymbologyTextures;
        /// <summary>
        /// The actual symbology as a bitmap
        /// </summary>
        protected Bitmap drapeImage;
        /// <summary>
        /// helper array for identification.
        /// ASSUMES identical X, Y for all faces in same array position
        /// </summary>
        private List<CustomVertex.PositionTextured> positionTextured;
        #endregion

        #region Properties
        /// <summary>
        /// Indexed by (int)symbology.TextureTileLevel; gives how many texture tiles span the
        /// extent. At index 2 (10) with DeltaX 1000, a vertex 250 units past MinX gets Tu 2.5. A
        /// new array is built on each read.
        /// </summary>
        protected virtual float[] TextureTileMeasures
        {
            get
            {
                return new float[] { 1, 4, 10, 24 };
            }
        }
        /// <summary>
        /// The actual symbology as a bitmap
        /// </summary>
        public Bitmap Image
        {
            get
            {
                return drapeImage;
            }
        }
        /// <summary>
        /// The buffered data object that has all the buffered lat/long/(z) values
        /// for each vertex for each triangle
        /// </summary>
        public BufferedData BufferedData
        {
            get
            {
                return bufferedData;
            }
        }
        /// <summary>
        /// Underlying 3D mesh object
        /// </summary>
        public Mesh Mesh
        {
            get
            {
                return layerMesh;
            }
        }
        /// <summary>
        /// List of all vertices in which all applicable z values are assigned in the texture coordinates
        /// </summary>
        public List<CustomVertex.PositionTextured> PositionTexturedVertices
        {
            get
            {
                return positionTextured;
            }
        }
        /// <summary>
        /// Turns an existing mesh into a faster to draw one
        /// </summary>
        public bool Simplified
        {
            get
            {
                // maxFaces is -1 when simplification is off and holds the face target once
                // Simplify has set it.
                return maxFaces > -1;
            }
        }
        /// <summary>
        /// Set the max number of faces that the simplified layer should have.
        /// </summary>
        public int SimplifiedCount
        {
            get
            {
                return maxFaces;
            }
        }
        /// <summary>
        /// enhanced symbology used for texture symbologies that are key-value (i.e. no enhancement necessary)
        /// </summary>
        protected Symbology2 EnhancedTextureSymbology { get; set; }
        /// <summary>
        /// Defaults to true in the constructor; SetSymbology checks it before building an enhanced
        /// symbology for classified float texture styling.
        /// </summary>
        public bool CreateEnhancedTextureSymbology { get; set; }
        #endregion

        /// <summary>
        /// -1 means no simplification. Simplify sets it, and Restore or a failed simplification in
        /// RecreateMeshes puts it back to -1.
        /// </summary>
        private int maxFaces = -1;
        #region Constructors
        /// <summary>
        /// Creates a Mesh Layer (Triangle Based)
        /// </summary>
        /// <param name="storeZValues">Determines whether lat/long/forced zero z values will be stored in bufferedData</param>
        /// <param name="storeDataIndices">Determines whether to store a data index value for every vertex.</param>
        public MeshLayer(bool storeZValues, bool storeDataIndices)
            : base(storeZValues)
        {
            // Takes the same Z and data-index flags as the layer, so DataIndices is only filled
            // when storeDataIndices is true.
            bufferedData = new BufferedData(storeZValues, storeDataIndices);

            positionTextured = new List<CustomVertex.PositionTextured>();
            SymbologyTextures = new List<Texture>();

            capabilities.SymbologyCapabilities.SupportsColor = true;
            capabilities.SymbologyCapabilities.SupportsTexture = true;
            // Point markers are off here, and SetSymbology also throws when given one.
            capabilities.SymbologyCapabilities.SupportsPointMarker = false;
            capabilities.SymbologyCapabilities.SupportsSingle = true;
            capabilities.SymbologyCapabilities.SupportsDbAttributes = false;
            capabilities.SymbologyCapabilities.SupportsUniqueValues = true;
            capabilities.SymbologyCapabilities.SupportsGradient = true;
            CreateEnhancedTextureSymbology = true;
        }
        #endregion

        #region Support Functions

        /// <summary>
        /// Disposes and empties the textures so that the next ones added start again at index 0,
        /// which must line up with the face attribute ids that DrawLayer uses as subset numbers.
        /// </summary>
        protected void DisposeTextures()
        {
            foreach (Texture t in SymbologyTextures)
            {
                t.Dispose();
            }
            SymbologyTextures.Clear();
        }
        /// <summary>
        /// recreates the mesh and the simplified mesh if required
        /// </summary>
        protected virtual void RecreateMeshes()
        {
            // The old mesh is released before a new one is built, because layerMesh is replaced at
            // the end.
            if (layerMesh != null)
            {
                layerMesh.Dispose();
            }
            // The index list is a triangle list, so 300 indices make 100 faces. Use32Bit matches
            // the int indices, and the vertex count comes from the list that Prepare filled.
            Mesh newMesh = new Mesh(BufferedData.Indices.Count / 3, PositionTexturedVertices.Count, MeshFlags.Use32Bit | MeshFlags.Managed, CustomVertex.PositionTextured.Format, DXDevice);
            // Before optimization, mesh vertex n is list entry n, and the list keeps
            // bufferedData's order.
            newMesh.SetVertexBufferData(PositionTexturedVertices.ToArray(), LockFlags.None);
            newMesh.SetIndexBufferData(this.BufferedData.Indices.ToArray(), LockFlags.None);
            // Three entries per face, one neighbour per edge, as GenerateAdjacency needs.
            int[] adjBuffer = new int[newMesh.NumberFaces * 3];

            if (Symbology != null)
            {
                // The enhanced symbology is preferred because SetSymbology made the textures from
                // its bitmaps, so its class ids match the texture indices.
                Symbology2 symbToLoop = (EnhancedTextureSymbology != null) ? EnhancedTextureSymbology : Symbology;
                // Face ids are only written for multi-class texture styling; in every other case
                // the attribute buffer is not touched here.
                if (Symbology.Type == SymbologyType.Texture && Symbology.Class != SymbologyClass.Single)
                {
                    int[] indexBuffer = this.BufferedData.Indices.ToArray();
                    int[] attribBuffer = newMesh.LockAttributeBufferArray(LockFlags.Discard);
                    // One attribute per face. Face i uses indices 3i, 3i+1 and 3i+2, read from the
                    // same list that was just written to the index buffer.
                    for (int i = 0; i < attribBuffer.Length; i++)
                    {
                        object data;
                        // different calculation if drapped on terrain
                        if (Symbology.FieldName != BaseLayer.ParameterElevation)
                        {
                            // The face takes the data value of its first vertex; AddTriangle with
                            // a dataIndex gives all three vertices the same index anyway.
                            data = GetDataValueForIndex(BufferedData.DataIndices[indexBuffer[i * 3]]);
                        }
                        else
                        {
                            // use the middle of the face's z range, unscaled as the classes are
                            CustomVertex.PositionTextured positionTextured1 = PositionTexturedVertices[indexBuffer[i * 3]];
                            CustomVertex.PositionTextured positionTextured2 = PositionTexturedVertices[indexBuffer[(i * 3) + 1]];
                            CustomVertex.PositionTextured positionTextured3 = PositionTexturedVertices[indexBuffer[(i * 3) + 2]];
                            float minZVal = Math.Min(positionTextured1.Z, Math.Min(positionTextured2.Z, positionTextured3.Z));
                            float maxZVal = Math.Max(positionTextured1.Z, Math.Max(positionTextured2.Z, positionTextured3.Z));
                            // At Z scale 1, a face with z values 2, 5 and 8 gets 5; a face with 2,
                            // 3 and 8 also gets 5.
                            data = (maxZVal + minZVal) / 2f / ZScale;
                        }
                        // The class id becomes the face's attribute, and DrawLayer draws subset n
                        // with SymbologyTextures[n].
                        attribBuffer[i] = symbToLoop.GetSymbolForData(data);
                    }
                    newMesh.UnlockAttributeBuffer(attribBuffer);
                }
            }

            #region Simplification
            if (Simplified)
            {
                Mesh simplifiedMesh = null ;
                SimplificationMesh simplificationMesh = null;
                try
                {
                    // Adjacency built with epsilon 0 is what SimplificationMesh is given to find
                    // shared edges.
                    newMesh.GenerateAdjacency(0, adjBuffer);
                    simplificationMesh = new SimplificationMesh(newMesh, adjBuffer);

                    // Collapses edges until at most SimplifiedCount faces remain.
                    simplificationMesh.ReduceFaces(SimplifiedCount);

                    // The clone adds a normal to each vertex so that ComputeNormals can fill it
                    // later, giving the same layout as the other mesh path.
                    simplifiedMesh = simplificationMesh.Clone(simplificationMesh.Options.Value, VertexFormats.Normal | VertexFormats.Position | VertexFormats.Texture1, DXDevice);
                    // Resized to the reduced face count, because the buffer is filled again below
                    // for the smaller mesh.
                    adjBuffer = new int[simplifiedMesh.NumberFaces * 3];
                }
                catch
                {
                    // Any failure turns simplification off and leaves simplifiedMesh null, so the
                    // full mesh is kept and Simplified reads false.
                    maxFaces = -1;
                }
                finally
                {
                    // The simplification mesh is only a working object and is released on success
                    // or failure.
                    if (simplificationMesh != null)
                    {
                        simplificationMesh.Dispose();
                    }
                }

                // The unsimplified mesh is dropped only when a reduced copy exists.
                if (simplifiedMesh != null)
                {
                    newMesh.Dispose();
                    newMesh = simplifiedMesh;
                }
            }
            #endregion

            // Adjacency here treats vertices within 0.5 units as shared; the call above used 0,
            // so only exactly equal positions were shared there.
            newMesh.GenerateAdjacency(0.5f, adjBuffer);
            // Vertex-cache optimization sorts faces by attribute and may reorder vertices. This
            // builds the attribute table that DrawSubset uses, and it is why mesh vertex order no
            // longer matches the list.
            newMesh.OptimizeInPlace(MeshFlags.OptimizeVertexCache, adjBuffer);
            // The clone gives PositionNormalTextured vertices, the layout that every later
            // VertexBuffer.Lock in this class assumes, and ComputeNormals then fills in the
            // normals.
            Mesh clonedMesh = newMesh.Clone(newMesh.Options.Value, VertexFormats.Normal | VertexFormats.Position | VertexFormats.Texture1, DXDevice);
            newMesh.Dispose();
            newMesh = clonedMesh;
            newMesh.ComputeNormals();
            layerMesh = newMesh;
        }

        /// <summary>
        /// Maps one data value to a Tu along a one-row ramp texture. For unique values, symbol 2 of
        /// 5 classes gives 2/5*1.1 = 0.44. For ranges, the value's place between the first class's
        /// start and the last class's end is used, plus 0.01: with ranges 0 to 100, the value 50
        /// gives 0.51.
        /// </summary>
        private float GetTextureU(int dataIndex)
        {
            int symbol;
            float retVal;

            object data = GetDataValueForIndex(dataIndex);

            symbol = Symbology.GetSymbolForData(data);
            if (Symbology.Class == SymbologyClass.UniqueValues)
            {
                retVal = ((float)symbol) / Symbology.ClassCount * 1.1f;
            }
            else
            {
                float deltaDataValue;
                float dataValue;
                int intDeltaDataValue;
                int intDataValue;

                if (Symbology.RangeDataType == RampRangeDataType.Float)
                {
                    RampRange<float> lastRampRange = Symbology.rampRangeFloat[Symbology.ClassCount - 1];
                    deltaDataValue = lastRampRange.ValueTo - Symbology.rampRangeFloat[0].ValueFrom;
                    dataValue = Convert.ToSingle(data);
                    retVal = (dataValue - Symbology.rampRangeFloat[0].ValueFrom) / (deltaDataValue) + 0.01f;
                }
                else
                {
                    RampRange<int> lastRampRange = Symbology.rampRangeInt[Symbology.ClassCount - 1];
                    intDeltaDataValue = lastRampRange.ValueTo - Symbology.rampRangeInt[0].ValueFrom;
                    intDataValue = Convert.ToInt32(data);
                    // The cast to float keeps a fraction. With ranges 0 to 10, the value 3 gives
                    // 0.31, where int division would give 0.01.
                    retVal = (intDataValue - Symbology.rampRangeInt[0].ValueFrom) / ((float)intDeltaDataValue) + 0.01f;
                }
            }
            // Only the top is clamped: values reaching 0.98 are held at 0.98, so 0.51 passes
            // unchanged and 1.01 becomes 0.98.
            if (retVal >= 0.98f)
            {
                retVal = 0.98f;
            }
            return retVal;
        }

        #endregion

        #region Abstract Method Implementations
        /// <summary>
        /// Restyles the layer: rebuilds the textures, recomputes Tu/Tv in both the list and the
        /// mesh vertex buffer, and for texture styling recomputes face ids. It only builds a mesh
        /// when none exists and no update is running.
        /// </summary>
        public override void SetSymbology(Symbology2 symbology)
        {
            bool changedAttrib = false;
            // This check reads the previous symbology before base.SetSymbology replaces it.
            // Leaving texture styling resets every face to attribute 0, because Color symbology
            // creates exactly one texture.
            if (this.Symbology != null && layerMesh != null && symbology.Type == SymbologyType.Color)
            {
                if (this.Symbology.Type == SymbologyType.Texture)
                {
                    int[] attribBuffer;
                    attribBuffer = layerMesh.LockAttributeBufferArray(LockFlags.Discard);
                    // set the attrib buffer to 0
                    for (int i = 0; i < attribBuffer.Length; i++)
                    {
                        attribBuffer[i] = 0;
                    }
                    layerMesh.UnlockAttributeBuffer(attribBuffer);
                    changedAttrib = true;
                }
            }
            base.SetSymbology(symbology);
            // Point-marker styling cannot be drawn on triangles; the capabilities set in the
            // constructor already mark it as unsupported.
            if (symbology.Type == SymbologyType.PointMarker)
            {
                throw new Exception("Trying to set PM symbology to a mesh!");
            }
            // Starts as the given symbology and is swapped for the enhanced one when that is
            // built, so the face ids below index the same bitmaps as the textures.
            Symbology2 symbToLoop = symbology;
            // Old textures must go first, so the new ones start at index 0.
            DisposeTextures();
            if (this.Symbology.Type == SymbologyType.Color)
            {
                // Color styling uses one 256x256 ramp texture, and faces pick their color through
                // Tu, so every face is drawn in subset 0.
                using (Bitmap ramp = this.Symbology.Paint(256, 256))
                {
                    SymbologyTextures.Add(new Texture(DXDevice, ramp, Usage.None, Pool.Managed));
                }
            }
            else
            {
                // Any earlier enhanced symbology is dropped, so it stays null unless rebuilt
                // below; RecreateMeshes then falls back to Symbology.
                if (EnhancedTextureSymbology != null)
                {
                    EnhancedTextureSymbology.Dispose();
                    EnhancedTextureSymbology = null;
                }
                // The enhanced symbology is built from float ranges only, so classes of whole
                // numbers are drawn as they are.
                if (CreateEnhancedTextureSymbology && symbology.Class == SymbologyClass.Classified && symbology.RangeDataType == RampRangeDataType.Float)
                {
                    // enhance symbology so bitmaps have more contrast
                    EnhancedTextureSymbology = this.Symbology.CreateEnhancedTextureSymbology();
                    symbToLoop = EnhancedTextureSymbology;
                }
                // One texture per ramp bitmap, in order, so class id n draws with bitmap n.
                foreach (Bitmap image in symbToLoop.rampBitmaps)
                {
                    SymbologyTextures.Add(new Texture(DXDevice, image, Usage.None, Pool.Managed));
                }
            }

            // Extent Z values are unscaled, so the vertex Z is divided by ZScale before use. With
            // extent 100 to 200 and ZScale 2, a vertex at Z 300 gives 150 and Tu 0.51. A zero
            // range sets Tu to 0 instead of dividing.
            float deltaZ = this.Extent.MaxZ - this.Extent.MinZ;
            bool isElevation = this.Symbology.FieldName == BaseLayer.ParameterElevation;
            // The vertices are structs, so each one is copied, changed and written back into the
            // list.
            for (int i = 0; i < PositionTexturedVertices.Count; i++)
            {
                CustomVertex.PositionTextured textureVertex = PositionTexturedVertices[i];
                if (this.Symbology.Type == SymbologyType.Color)
                {
                    if (isElevation)
                    {
                        // The ramp is sampled along a single row, so Tv stays 0.
                        textureVertex.Tv = 0;
                        if (deltaZ == 0)
                        {
                            textureVertex.Tu = 0;
                        }
                        else
                        {
                            textureVertex.Tu = ((textureVertex.Z / this.ZScale - this.Extent.MinZ) / (deltaZ)) + 0.01f;
                        }
                        if (textureVertex.Tu >= 0.98f)
                        {
                            textureVertex.Tu = 0.98f;
                        }
                    }
                    else
                    {
                        // List index i lines up with DataIndices[i], because Prepare built the
                        // list from bufferedData in order; GetTextureU already clamps the result.
                        textureVertex.Tu = GetTextureU(bufferedData.DataIndices[i]);
                    }
                }
                else if (IsExtrudedLayer)
                {
                    float x = textureVertex.X - this.Extent.MinX;
                    float y = textureVertex.Y - this.Extent.MinY;
                    // On extruded layers, Tv grows with the planar distance from the extent's min
                    // corner, using the mean of DeltaX and DeltaY as the span. With a span of 100
                    // and 4 tiles, a distance of 50 gives Tv 2.
                    textureVertex.Tv = (float)Math.Sqrt(x * x + y * y) / (((this.Extent.DeltaX + this.Extent.DeltaY) / 2) / TextureTileMeasures[(int)symbology.TextureTileLevel]);
                    // Tu follows height. With DeltaZ 20 and 4 tiles, a vertex 10 above MinZ gets
                    // Tu 2.
                    textureVertex.Tu = (textureVertex.Z - this.Extent.MinZ) / (this.Extent.DeltaZ / TextureTileMeasures[(int)symbology.TextureTileLevel]);
                }
                else
                {
                    // Flat layers project the texture straight down. Tu and Tv grow by 1 per tile
                    // across the extent's X and Y.
                    textureVertex.Tv = (textureVertex.Y - this.Extent.MinY) / (this.Extent.DeltaY / TextureTileMeasures[(int)symbology.TextureTileLevel]);
                    textureVertex.Tu = (textureVertex.X - this.Extent.MinX) / (this.Extent.DeltaX / TextureTileMeasures[(int)symbology.TextureTileLevel]);
                }
                PositionTexturedVertices[i] = textureVertex;
            }
            // With an existing mesh, the buffer is changed in place instead of being rebuilt,
            // which keeps any simplification. The lock returns NumberVertices
            // PositionNormalTextured values.
            if (layerMesh != null)
            {
                CustomVertex.PositionNormalTextured[] textureVertices = (CustomVertex.PositionNormalTextured[])layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionNormalTextured), 0, new int[] { layerMesh.NumberVertices });
                PositionTexturedComparer comparer = new PositionTexturedComparer();
                // The list keeps bufferedData's order, which height edits (a negative Z scale, for
                // one) take out of the comparer's order, so the search runs on a sorted copy that
                // keeps each entry's list index.
                CustomVertex.PositionTextured[] sortedVertices = positionTextured.ToArray();
                // Array.Sort moves listIndices along with the keys. A list [B, A] sorts to [A, B]
                // with listIndices [1, 0], so a match at sorted slot k maps back to list entry
                // listIndices[k].
                int[] listIndices = Enumerable.Range(0, sortedVertices.Length).ToArray();
                Array.Sort(sortedVertices, listIndices, comparer);
                for (int i = 0; i < textureVertices.Length; i++)
                {
                    if (this.Symbology.Type == SymbologyType.Color)
                    {
                        // Mesh vertices use the same ramp rules as the list; here the 0.98 clamp
                        // is applied to both elevation and data values.
                        textureVertices[i].Tv = 0;
                        if (isElevation)
                        {
                            if (deltaZ == 0)
                            {
                                textureVertices[i].Tu = 0;
                            }
                            else
                            {
                                textureVertices[i].Tu = ((textureVertices[i].Z / this.ZScale - this.Extent.MinZ) / (deltaZ)) + 0.01f;
                            }
                        }
                        else
                        {
                            CustomVertex.PositionTextured searchVertex = new CustomVertex.PositionTextured(textureVertices[i].X, textureVertices[i].Y, textureVertices[i].Z, 0, 0);
                            // The mesh vertex order does not follow the list, so the source entry
                            // is found by position in the sorted copy. A vertex with no exact
                            // match gives a negative index.
                            textureVertices[i].Tu = GetTextureU(bufferedData.DataIndices[listIndices[Array.BinarySearch(sortedVertices, searchVertex, comparer)]]);
                        }
                        if (textureVertices[i].Tu >= 0.98)
                        {
                            textureVertices[i].Tu = 0.98f;
                        }
                    }
                    else if (IsExtrudedLayer)
                    {
                        float x = textureVertices[i].X - this.Extent.MinX;
                        float y = textureVertices[i].Y - this.Extent.MinY;
                        // As in the list: Tv follows the planar distance from the extent's min
                        // corner and Tu the height.
                        textureVertices[i].Tv = (float)Math.Sqrt(x * x + y * y) / (((this.Extent.DeltaX + this.Extent.DeltaY) / 2) / TextureTileMeasures[(int)symbology.TextureTileLevel]);
                        textureVertices[i].Tu = (textureVertices[i].Z - this.Extent.MinZ) / (this.Extent.DeltaZ / TextureTileMeasures[(int)symbology.TextureTileLevel]);
                    }
                    else
                    {
                        textureVertices[i].Tv = (textureVertices[i].Y - this.Extent.MinY) / (this.Extent.DeltaY / TextureTileMeasures[(int)symbology.TextureTileLevel]);
                        textureVertices[i].Tu = (textureVertices[i].X - this.Extent.MinX) / (this.Extent.DeltaX / TextureTileMeasures[(int)symbology.TextureTileLevel]);
                    }
                }
                // Texture classes may have changed, so every face's id is worked out again from
                // the locked buffers.
                if (this.Symbology.Type == SymbologyType.Texture)
                {
                    int[] indexBuffer;
                    int[] attribBuffer;

                    // The index buffer is read as ints because the mesh was created with Use32Bit;
                    // there are NumberFaces*3 entries, three per face.
                    indexBuffer = (int[])layerMesh.LockIndexBuffer(typeof(int), LockFlags.None, new int[] { layerMesh.NumberFaces * 3 });
                    attribBuffer = layerMesh.LockAttributeBufferArray(LockFlags.Discard);

                    // With one class every face is id 0. With more, each face is classed by its
                    // unscaled mid height for elevation styling, or by its first vertex's data
                    // value otherwise.
                    if (this.Symbology.ClassCount > 1)
                    {
                        if (this.Symbology.FieldName == BaseLayer.ParameterElevation)
                        {
                            for (int i = 0; i < attribBuffer.Length; i++)
                            {
                                CustomVertex.PositionNormalTextured textureVertex1 = textureVertices[indexBuffer[i * 3]];
                                CustomVertex.PositionNormalTextured textureVertex2 = textureVertices[indexBuffer[(i * 3) + 1]];
                                CustomVertex.PositionNormalTextured textureVertex3 = textureVertices[indexBuffer[(i * 3) + 2]];
                                // The middle of the face's unscaled z range, as in RecreateMeshes;
                                // 2, 3 and 8 give 5 at Z scale 1.
                                float minZVal = Math.Min(textureVertex1.Z, Math.Min(textureVertex2.Z, textureVertex3.Z));
                                float maxZVal = Math.Max(textureVertex1.Z, Math.Max(textureVertex2.Z, textureVertex3.Z));
                                attribBuffer[i] = symbToLoop.GetSymbolForData((maxZVal + minZVal) / 2f / ZScale);
                            }
                        }
                        else
                        {
                            for (int i = 0; i < attribBuffer.Length; i++)
                            {
                                // The first vertex's position is looked up in the sorted copy to
                                // recover its data index, because the mesh order differs from the
                                // list.
                                CustomVertex.PositionTextured textureVertex = new CustomVertex.PositionTextured(textureVertices[indexBuffer[i * 3]].X, textureVertices[indexBuffer[i * 3]].Y, textureVertices[indexBuffer[i * 3]].Z, 0, 0);
                                attribBuffer[i] = symbToLoop.GetSymbolForData(GetDataValueForIndex(BufferedData.DataIndices[listIndices[Array.BinarySearch(sortedVertices, textureVertex, comparer)]]));
                            }
                        }
                    }
                    else
                    {
                        for (int i = 0; i < attribBuffer.Length; i++)
                        {
                            attribBuffer[i] = 0;
                        }
                    }
                    // Index and attribute buffers are released before the vertex buffer, which
                    // stays locked until the end of the block.
                    layerMesh.UnlockIndexBuffer();
                    layerMesh.UnlockAttributeBuffer(attribBuffer);

                    changedAttrib = true;
                }
                layerMesh.VertexBuffer.Unlock();
                // New ids leave faces out of attribute order. Optimizing again regroups them and
                // rebuilds the attribute table, so each DrawSubset call finds its faces.
                if (changedAttrib)
                {
                    int[] adjBuffer = new int[layerMesh.NumberFaces * 3];
                    layerMesh.GenerateAdjacency(0.5f, adjBuffer);
                    layerMesh.OptimizeInPlace(MeshFlags.OptimizeVertexCache, adjBuffer);
                }
            }
            else
            {
                // During an update the build is deferred; EndUpdate builds the mesh once the
                // update ends.
                if (!IsUpdating)
                {
                    RecreateMeshes();
                }
            }
        }
        /// <summary>
        /// Adds one face as three consecutive vertices; the triangle index is built later, in
        /// Prepare.
        /// </summary>
        public void AddTriangle(Vector3 v1, Vector3 v2, Vector3 v3)
        {
            AddVertex(v1);
            AddVertex(v2);
            AddVertex(v3);
        }
        /// <summary>
        /// Add a vertex to this layer
        /// </summary>
        public override void AddVertex(Vector3 v)
        {
            // Each vertex goes both to the base layer and to bufferedData, which RecreateMeshes
            // and the height edits read back.
            base.AddVertex(v);
            this.BufferedData.AddVertex(v);
        }
        /// <summary>
        /// All three vertices carry the same data index, so the face has one value whichever vertex
        /// is read.
        /// </summary>
        public void AddTriangle(Vector3 v1, Vector3 v2, Vector3 v3, int dataIndex)
        {
            AddVertex(v1, dataIndex);
            AddVertex(v2, dataIndex);
            AddVertex(v3, dataIndex);
        }
        /// <summary>
        /// Add a vertex to this layer with associated data
        /// </summary>
        public override void AddVertex(Vector3 v, int dataIndex)
        {
            base.AddVertex(v);
            this.BufferedData.AddVertex(v, dataIndex);
        }

        /// <summary>
        /// Clear the layer of all data
        /// </summary>
        public override void Clear()
        {
            // Nulling the mesh makes the next EndUpdate or SetSymbology build a fresh one.
            base.Clear();
            if (layerMesh != null)
            {
                layerMesh.Dispose();
                layerMesh = null;
            }
            this.BufferedData.Dispose();
            this.positionTextured.Clear();
            DisposeTextures();
            if (this.Symbology != null)
            {
                this.Symbology.Dispose();
            }
        }
        /// <summary>
        /// Draw the layer using the DXDevice associated with this layer, this.DXDevice.
        /// </summary>
        public override void DrawLayer()
        {
            if (layerMesh != null)
            {
                // Point filtering stops the sampler from blending neighbouring ramp texels, so
                // each face keeps its class color.
                if (this.Symbology.Type == SymbologyType.Color)
                {
                    DXDevice.SamplerState[0].MinFilter = TextureFilter.Point;
                    DXDevice.SamplerState[0].MagFilter = TextureFilter.Point;
                }
                // One subset per texture: subset n is drawn with SymbologyTextures[n]. A class with
                // no faces leaves its id out of the attribute table, so the table's length can be
                // less than the highest id in use.
                int attributes = SymbologyTextures.Count;
                for (int currentAttribute = 0; currentAttribute < attributes; currentAttribute++)
                {
                    // symbologytextures.count will take into account the mesh drawing only 1 texture for each attribute...just consider this the texture norm
                    DXDevice.SetTexture(0, SymbologyTextures[currentAttribute]);
                    // DrawSubset draws only the faces whose attribute equals currentAttribute,
                    // using the texture just set.
                    layerMesh.DrawSubset(currentAttribute);
                    DXDevice.SetTexture(0, null);
                }
                DXDevice.SetTexture(0, null);
                // Linear filtering is restored for whatever is drawn after this layer.
                DXDevice.SamplerState[0].MinFilter = TextureFilter.Linear;
                DXDevice.SamplerState[0].MagFilter = TextureFilter.Linear;
            }
        }

        public override bool IsEmpty
        {
            get
            {
                // Emptiness depends on the stored vertices, not on whether a mesh has been built.
                return bufferedData.AllVertices.Count == 0;
            }
        }
        /// <summary>
        /// Identify an X, Y coordinate location on this layer using the underlying Mesh
        /// </summary>
        /// <param name="x">X Coordinate</param>
        /// <param name="y">Y Coordinate</param>
        /// <param name="position">The position of the ray-mesh intersection point on the layer returned</param>
        /// <returns>Whether the point was on the layer</returns>
        public bool IdentifyPosition(int x, int y, out Vector3 position)
        {
            // Unprojecting the screen point at depth 0 and depth 1 gives the near and far points
            // of the pick ray in world space.
            Vector3 nearClippingPlane = Vector3.Unproject(new Vector3(x, y, 0), DXDevice.Viewport, DXDevice.Transform.Projection, DXDevice.Transform.View, DXDevice.Transform.World);
            Vector3 farClippingPlane = Vector3.Unproject(new Vector3(x, y, 1), DXDevice.Viewport, DXDevice.Transform.Projection, DXDevice.Transform.View, DXDevice.Transform.World);
            // The direction is not normalized, so the hit distance is a fraction of the
            // near-to-far segment, and near + direction*Dist gives the hit point.
            Vector3 directionRay = Vector3.Subtract(farClippingPlane, nearClippingPlane);
            IntersectInformation information;
            bool retVal = false;
            position = Vector3.Empty;
            if (layerMesh != null)
            {
                if (layerMesh.Intersect(nearClippingPlane, directionRay, out information))
                {
                    position = nearClippingPlane + (directionRay * information.Dist);
                    retVal = true;
                }
            }
            return retVal;
        }
        /// <summary>
        /// Casts a vertical ray down through (x, y), starting 1 above the scaled top. With MaxZ 50
        /// and ZScale 2 it starts at 101. The returned z is in mesh units. Without a mesh or a hit
        /// it returns false with z 0.
        /// </summary>
        public virtual bool GetZValue(float x, float y, out float z)
        {
            Vector3 nearClippingPlane = new Vector3(x, y, Extent.MaxZ * ZScale + 1);
            Vector3 farClippingPlane = new Vector3(x, y, Extent.MinZ - 1);
            Vector3 directionRay = Vector3.Subtract(farClippingPlane, nearClippingPlane);
            Vector3 position;
            IntersectInformation information;
            bool retVal = false;
            position = Vector3.Empty;
            if (layerMesh != null)
            {
                if (layerMesh.Intersect(nearClippingPlane, directionRay, out information))
                {
                    position = nearClippingPlane + (directionRay * information.Dist);
                    retVal = true;
                }
            }
            z = position.Z;
            return retVal;
        }
        /// <summary>
        /// Prepare this layer to be drawn
        /// </summary>
        public override void Prepare()
        {
            // BuildIndex has to run before the list is filled, and RecreateMeshes needs both the
            // index and the list.
            base.Prepare();
            this.bufferedData.BuildIndex();
            this.positionTextured.AddRange(this.bufferedData.ToPositionTexturedArray());
        }
        public override void SetZScale(float scale)
        {
            // Changes smaller than 0.0001 are ignored, so nothing is rewritten or rebuilt.
            if (Math.Abs(ZScale - scale) < 0.0001)
                return;
            float existingZ = ZScale;
            base.SetZScale(scale);
            for (int i = 0; i < PositionTexturedVertices.Count; i++)
            {
                CustomVertex.PositionTextured positionTextured = PositionTexturedVertices[i];
                // List heights come from the unscaled source, so a source Z of 10 at scale 3
                // becomes 30.
                positionTextured.Z = bufferedData.AllVertices[i].Z * scale;
                PositionTexturedVertices[i] = positionTextured;
            }
            if (layerMesh != null)
            {
                CustomVertex.PositionNormalTextured[] textureVertices = (CustomVertex.PositionNormalTextured[])layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionNormalTextured), 0, new int[] { layerMesh.NumberVertices });
                for (int i = 0; i < textureVertices.Length; i++)
                {
                    // Mesh vertices are reordered, so they can't be matched to the source by
                    // index. Each Z is rescaled from the old scale instead: 20 at scale 2 becomes
                    // 30 at scale 3.
                    textureVertices[i].Z = textureVertices[i].Z / existingZ * scale;
                }
                layerMesh.VertexBuffer.Unlock();
                // Changed heights change the slopes, so the normals are computed again.
                layerMesh.ComputeNormals();
            }
            else if (!IsUpdating)
            {
                RecreateMeshes();
            }
        }
        /// <summary>
        /// Builds the mesh that edits skipped while IsUpdating was set; an existing mesh is left as
        /// it is.
        /// </summary>
        public override void EndUpdate()
        {
            base.EndUpdate();
            if (layerMesh == null)
            {
                RecreateMeshes();
            }
        }
        /// <summary>
        /// Sets every vertex to one height. The extent's Z range is then taken from the list,
        /// divided by ZScale so that it stays unscaled.
        /// </summary>
        public override void AssignZValues(float newZ)
        {
            base.AssignZValues(newZ);

            for (int i = 0; i < PositionTexturedVertices.Count; i++)
            {
                CustomVertex.PositionTextured positionTextured = PositionTexturedVertices[i];
                positionTextured.Z = newZ;
                PositionTexturedVertices[i] = positionTextured;
            }
            Extent.SetZRange(PositionTexturedVertices.Select(v => v.Z / ZScale));
            if (layerMesh != null)
            {
                CustomVertex.PositionNormalTextured[] textureVertices = (CustomVertex.PositionNormalTextured[])layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionNormalTextured), 0, new int[] { layerMesh.NumberVertices });
                for (int i = 0; i < textureVertices.Length; i++)
                {
                    textureVertices[i].Z = newZ;
                }
                layerMesh.VertexBuffer.Unlock();
            }
            else if (!IsUpdating)
            {
                RecreateMeshes();
            }
        }
        /// <summary>
        /// Drapes this layer on another by sampling source.GetZValue at each vertex's X and Y;
        /// misses become 0. Mesh vertices are sampled on their own because their order differs from
        /// the list.
        /// </summary>
        public override void AssignZValues(MeshLayer source)
        {
            base.AssignZValues(source);

            for (int i = 0; i < PositionTexturedVertices.Count; i++)
            {
                CustomVertex.PositionTextured positionTextured = PositionTexturedVertices[i];
                float newZ;
                if (!source.GetZValue(positionTextured.X, positionTextured.Y, out newZ))
                {
                    newZ = 0;
                }
                positionTextured.Z = newZ;
                PositionTexturedVertices[i] = positionTextured;
            }
            Extent.SetZRange(PositionTexturedVertices.Select(v => v.Z / ZScale));
            if (layerMesh != null)
            {
                CustomVertex.PositionNormalTextured[] textureVertices = (CustomVertex.PositionNormalTextured[])layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionNormalTextured), 0, new int[] { layerMesh.NumberVertices });
                for (int i = 0; i < textureVertices.Length; i++)
                {
                    float newZ;
                    if (!source.GetZValue(textureVertices[i].X, textureVertices[i].Y, out newZ))
                    {
                        newZ = 0;
                    }
                    textureVertices[i].Z = newZ;
                }
                layerMesh.VertexBuffer.Unlock();
            }
            else if (!IsUpdating)
            {
                RecreateMeshes();
            }
        }
        /// <summary>
        /// Puts the list back to the stored source heights and always rebuilds the mesh;
        /// RecreateMeshes disposes of any existing one.
        /// </summary>
        public override void AssignZValues()
        {
            base.AssignZValues();

            for (int i = 0; i < PositionTexturedVertices.Count; i++)
            {
                CustomVertex.PositionTextured positionTextured = PositionTexturedVertices[i];
                positionTextured.Z = bufferedData.AllVertices[i].Z;
                PositionTexturedVertices[i] = positionTextured;
            }
            Extent.SetZRange(PositionTexturedVertices.Select(v => v.Z / ZScale));

            RecreateMeshes();
        }
        public override void AddZOffset(float offset)
        {
            // The offset is an absolute target. The step is taken against ZOffset before
            // base.AddZOffset runs, so going from 5 to 8 moves every vertex up by 3.
            float delta = offset - ZOffset;
            base.AddZOffset(offset);

            for (int i = 0; i < PositionTexturedVertices.Count; i++)
            {
                CustomVertex.PositionTextured positionTextured = PositionTexturedVertices[i];
                positionTextured.Z = positionTextured.Z + delta;
                PositionTexturedVertices[i] = positionTextured;
            }
            Extent.SetZRange(PositionTexturedVertices.Select(v => v.Z / ZScale));
            if (layerMesh != null)
            {
                CustomVertex.PositionNormalTextured[] textureVertices = (CustomVertex.PositionNormalTextured[])layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionNormalTextured), 0, new int[] { layerMesh.NumberVertices });
                for (int i = 0; i < textureVertices.Length; i++)
                {
                    textureVertices[i].Z += delta;
                }
                layerMesh.VertexBuffer.Unlock();
            }
            else if (!IsUpdating)
            {
                RecreateMeshes();
            }
        }
        /// <summary>
        /// Raises every height below minZ to minZ in all three copies. The source copy is changed
        /// too, so later rescales and restores keep the floor. RecreateModels only matters when
        /// there is no mesh.
        /// </summary>
        public override void SetZMinimum(float minZ, bool RecreateModels)
        {
            base.SetZMinimum(minZ, RecreateModels);
            for (int i = 0; i < this.bufferedData.AllVertices.Count; i++)
            {
                Vector3 vertex = this.bufferedData.AllVertices[i];
                if (vertex.Z < minZ)
                {
                    vertex.Z = minZ;
                }
                this.bufferedData.AllVertices[i] = vertex;
                CustomVertex.PositionTextured positionTextured = this.PositionTexturedVertices[i];
                if (positionTextured.Z < minZ)
                {
                    positionTextured.Z = minZ;
                }
                this.PositionTexturedVertices[i] = positionTextured;
            }
            if (layerMesh != null)
            {
                CustomVertex.PositionNormalTextured[] textureVertices = (CustomVertex.PositionNormalTextured[])layerMesh.VertexBuffer.Lock(0, typeof(CustomVertex.PositionNormalTextured), 0, new int[] { layerMesh.NumberVertices });
                for (int i = 0; i < textureVertices.Length; i++)
                {
                    if (textureVertices[i].Z < minZ)
                    {
                        textureVertices[i].Z = minZ;
                    }
                }
                layerMesh.VertexBuffer.Unlock();
            }
            else if (!IsUpdating)
            {
                if (RecreateModels)
                {
                    RecreateMeshes();
                }
            }
        }

        /// <summary>
        /// Rebuilds only when the target changes; passing -1 turns simplification off the same way
        /// Restore does.
        /// </summary>
        public virtual void Simplify(int maxFaces)
        {
            if (this.maxFaces != maxFaces)
            {
                this.maxFaces = maxFaces;
                RecreateMeshes();
            }
        }
        /// <summary>
        /// Rebuilds at full detail only if a simplification was set.
        /// </summary>
        public virtual void Restore()
        {
            if (maxFaces != -1)
            {
                maxFaces = -1;
                RecreateMeshes();
            }
        }
        #endregion

        /// <summary>
        /// Each vertex takes the value chosen by its data index: DataIndices[i] = 4 gives
        /// values[4]. The mesh is then rebuilt from the list.
        /// </summary>
        public override void AssignZValues(string name, IList<float> values)
        {
            base.AssignZValues(name, values);

            for (int i = 0; i < PositionTexturedVertices.Count; i++)
            {
                CustomVertex.PositionTextured positionTextured = PositionTexturedVertices[i];
                positionTextured.Z = values[bufferedData.DataIndices[i]];
                PositionTexturedVertices[i] = positionTextured;
            }
            Extent.SetZRange(PositionTexturedVertices.Select(v => v.Z / ZScale));

            RecreateMeshes();
        }
    }
}
