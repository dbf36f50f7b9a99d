using System;
using System.Collections.Generic;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;

namespace LordaTia
{
    /// <summary>
    /// This data class is for terrain drawing using standard index buffers.
    /// For each vertex removing redundant data AT THE GIVEN Z-VALUE, we save only the distinct vertices,
    /// and store the indices together with a uniqueVertices list. 
    /// </summary>
    public class BufferredData : RawData
    {
        private List<CustomVertex.PositionColoredTextured> uniqueVertices;
        private List<int> indices;

        /// <summary>
        /// This uniqueVertices list is the actual vertices after we remove all xyz duplicates.
        /// This list is then used for the CustomVertex.PositionColoredTextured array that each DRAW call requires.
        /// </summary>
        public List<CustomVertex.PositionColoredTextured> UniqueVertices { get { return this.uniqueVertices; } }
        /// <summary>
        /// The list to store the indices of the unique vertices that satisfy the winding order.
        /// This list is then used for the index buffer that the DRAW call requires.
        /// </summary>
        public List<int> Indices { get { return this.indices; } }

        /// <summary>
        /// Use a dictionary to keep track of the duplicates. The key of the dictionary is the vertex.
        /// The value of the dictionary is not used.
        /// </summary>
        private Dictionary<CustomVertex.PositionColoredTextured, int> DictUnique;

        /// <summary>
        /// Determine whether or not to store the zvalues.
        /// This option is determined in the form interface.
        /// </summary>
        private bool storeZValues;

        /// <summary>
        /// The flag is passed to the base and also kept here, because BuildIndex decides on it
        /// whether to fill ZValuesStore.
        /// </summary>
        public BufferredData(bool storeZValues)
            : base(storeZValues)
        {
            this.uniqueVertices = new List<CustomVertex.PositionColoredTextured>();
            this.indices = new List<int>();
            this.DictUnique = new Dictionary<CustomVertex.PositionColoredTextured, int>();
            this.storeZValues = storeZValues;
        }

        /// <summary>
        /// Add a vertex passed in as a 3d vector.
        /// </summary>
        /// <param name="v"></param>
        public override void AddVertex(Vector3 v)
        {
            //the dummy color is not important. We just want the XYZ data to layout the shape.
            //In a later stage we will set the colors base on the color files the user provides in the form interface.
            //Because of this, for the UV values, we keep them the dummy value 0 at this stage.
            CustomVertex.PositionColoredTextured vertex = new CustomVertex.PositionColoredTextured(v, Settings.DXVertexDefaultColor.ToArgb(), 0, 0);
            // This comparer is not used in AddVertex.
            Toolbox.PositionColoredTexturedComparer vc = new Toolbox.PositionColoredTexturedComparer();

            //RawData class is responsible to actually maintain all vertices.
            //We are building the indices to feed the index buffer.
            //The index buffer (Indices list) are the indices of vertices to draw lines to build a shape.
            //Hence, although we add the rawData in this override method, we don't actuall store all the vertices,
            //but only the distinc ones for the indices. 
            //But since the outside user of this class doesn't really care about the detail, she can use the 
            //AllVertices method all the same to access all of the rawdata.
            AllVertices.Add(vertex);

            //add to the buffered data.
            if (!this.DictUnique.ContainsKey(vertex))
            {
                // Duplicates are judged by the vertex struct's equality, colour and UV included;
                // since colour and UV are fixed at this stage, only position decides.
                this.DictUnique.Add(vertex, 0); //the 0 is not important. We don't need the value for the dictionary.
                this.UniqueVertices.Add(vertex); //this is the actual list of vertex data that the index buffer use.
            }
        }

        /// <summary>
        /// This is the method that build the indexBuffer using a sorted list of the unique vertices.
        /// Note that we only need the xyz values to determine the shape. We need not worry about when to build the color palette.
        /// since the color will change based on each individually chosen pallte.
        /// </summary>
        public void BuildIndex()
        {
            //Build the indices using the sorted version of the uniqe vertices that we have built.
            int idx;
            Toolbox.PositionColoredTexturedComparer vc = new Toolbox.PositionColoredTexturedComparer();
            //the sorting takes time.
            this.UniqueVertices.Sort(vc);
            // Heights are taken after the sort, so ZValuesStore lines up one-to-one with the
            // sorted UniqueVertices.
            if (storeZValues)
            {
                //For existing RawData, use the XYZ values for the shapes first.
                //The colors will be done later when the user chooses a color palette.
                foreach (CustomVertex.PositionColoredTextured v in this.UniqueVertices)
                {
                    ZValuesStore.Add(v.Z);
                }
            }
            // Indices gets one entry per added vertex in insertion order; for example, adding A,
            // B, A with B sorting before A gives unique list [B, A] and indices 1, 0, 1.
            foreach (CustomVertex.PositionColoredTextured v in this.AllVertices)
            {
                // BinarySearch is only meaningful because UniqueVertices was just sorted with the
                // same comparer; every vertex in AllVertices was added to UniqueVertices, so a
                // match is expected, assuming the comparer and the dictionary agree on equality.
                idx = this.UniqueVertices.BinarySearch(v, vc);
                this.Indices.Add(idx);
            }
            // Clearing AllVertices here means a second call to BuildIndex adds no further indices,
            // and the per-vertex raw data is no longer available to callers afterwards.
            this.DictUnique.Clear();
            // Only UniqueVertices and Indices survive this call, so AddVertex after BuildIndex
            // starts a fresh AllVertices while the old Indices still point into the earlier sorted
            // list.
            this.AllVertices.Clear();
        }

        /// <summary>
        /// The base dispose has been overridden to also destory the references that the lists have.
        /// </summary>
        public override void Dispose()
        {
            // The base class is disposed first, then the lists owned here are emptied.
            base.Dispose();
            this.UniqueVertices.Clear();           
            this.Indices.Clear();
        }
    }
}
