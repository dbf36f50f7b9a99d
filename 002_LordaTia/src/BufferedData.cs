using System;
using System.Collections.Generic;
using Microsoft.DirectX;
using LordaTia;
using Microsoft.DirectX.Direct3D;

namespace LordaTia {
    /// <summary>
    /// thêm:
    /// + Indices
    /// + loại bỏ cặp trùng
    /// + sắp xếp các vertex
    /// </summary>
    public class BufferedData : RawData {
        /// <summary>
        /// Keeps the first occurrence of each vertex, in add order. DictUnique only tests
        /// membership, and its values are unused.
        /// </summary>
        private List<Vector3> uniqueVertices;
        private List<int> indices;
        private Dictionary<Vector3, int> DictUnique;

        public List<int> Indices {
            get { return indices; }
        }

        public BufferedData(bool storeZValues, bool storeDataIndices) : base(storeZValues, storeDataIndices) {
            uniqueVertices = new List<Vector3>();
            indices = new List<int>();
            DictUnique = new Dictionary<Vector3,int>();
        }
        #region  Reading/Storing Values

        /// <summary>
        /// adds a vertex
        /// </summary>
        /// <param name="v"></param>
        public override void AddVertex(Vector3 v) {
            
            // Duplicates still go into AllVertices so BuildIndex can give each one an index. Z
            // values are kept only for first occurrences, so they line up with uniqueVertices.
            this.AllVertices.Add(v);
            if (!DictUnique.ContainsKey(v)) {
                DictUnique.Add(v, 0);
                uniqueVertices.Add(v);
                if (StoreZValues) {
                    this.OriginalZValues.Add(v.Z);
                }
            }
        }

        /// <summary>
        /// For a repeated vertex, the first dataIndex is kept and later ones are discarded.
        /// </summary>
        public override void AddVertex(Vector3 v, int dataIndex) {
            
            this.AllVertices.Add(v);
            if (!DictUnique.ContainsKey(v)) {
                DictUnique.Add(v, 0);
                uniqueVertices.Add(v);
                if (StoreZValues) {
                    this.OriginalZValues.Add(v.Z);
                }
                if (StoreDataIndices) {
                    this.DataIndices.Add(dataIndex);
                }
            }
        }

        /// <summary>
        /// builds an index as you call
        /// </summary>
        public void BuildIndex() {
            //this build index is fairly inefficient for lists.
            //I use it when I want to store the Data Index

            //however, all the Zs are wrong
            //and it doesn't have to do the binary search,
            //because it can store the indices as 
            //it goes
            int index;
            Toolbox.Vector3Comparer comp = new Toolbox.Vector3Comparer();
            // These keep the pre-sort order, so that data indices can be moved to match the sorted
            // order.
            List<Vector3> uniqueTemp = new List<Vector3>();
            List<int> dataIndicesTemp = new List<int>();
            if (StoreDataIndices) {
                uniqueTemp.AddRange(this.uniqueVertices);
                dataIndicesTemp.AddRange(this.DataIndices);
            }

            uniqueVertices.Sort(comp);
            if (StoreZValues) {
                // The stored heights follow the sort as well, one per unique vertex, so each stays
                // with its vertex in AllVertices below.
                OriginalZValues.Clear();
                foreach (Vector3 v in uniqueVertices) {
                    OriginalZValues.Add(v.Z);
                }
            }

            foreach (Vector3 v in AllVertices) {

                // Indices gets one entry per added vertex, in add order. For example, adding A, B,
                // A where B sorts before A gives the sorted list [B, A] and Indices [1, 0, 1].
                index = uniqueVertices.BinarySearch(v, comp);
                this.Indices.Add(index);
            }

            if (StoreDataIndices) {
                // This moves the data index of each unique vertex to that vertex's sorted slot.
                // With the order [A, B] and data [7, 9], sorting to [B, A] gives [9, 7].
                for (int i = 0; i < uniqueTemp.Count; i++) {
                    index = uniqueVertices.BinarySearch(uniqueTemp[i], comp);
                    dataIndicesTemp[index] = DataIndices[i];
                }
                DataIndices.Clear();
                DataIndices.AddRange(dataIndicesTemp);
                dataIndicesTemp.Clear();
                uniqueTemp.Clear();
            }
            // Afterwards AllVertices holds the sorted unique vertices that Indices points into.
            DictUnique.Clear();
            AllVertices.Clear();
            AllVertices.AddRange(uniqueVertices);
            uniqueVertices.Clear();
        }
        #endregion

        #region IDisposable Members

        public override void Dispose() {
            base.Dispose();
            AllVertices.Clear();
            uniqueVertices.Clear();
            Indices.Clear();
            DictUnique.Clear();
        }

        #endregion


    }
}
