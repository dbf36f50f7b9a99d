/*
 * Collects vertices in the order they are added, optionally with each vertex's height and a
 * caller-supplied data index, and turns them into a DirectX PositionTextured array. The two extra
 * lists are created only when their constructor flag is set and otherwise stay null. BufferedData
 * overrides both AddVertex forms and adds de-duplication and an index list on top of this storage.
 */
using System;
using System.Collections.Generic;
using Microsoft.DirectX.Direct3D;
using Microsoft.DirectX;
using AviFile;

namespace LordaTia {
    /// <summary>
    /// đơn giản
    /// + thêm điểm
    /// + tạo customerVertices -&gt; Đưa lên DX ở  dạng trần
    /// </summary>
    public class RawData : IDisposable {
        private List<Vector3> allVertices;
        /// <summary>
        /// Entry i of these lists belongs to vertex i only when every vertex is added through the
        /// matching AddVertex form while the flag is set.
        /// </summary>
        private List<float> originalZValues;
        private bool storeZValues;
        private List<int> dataIndices;
        private bool storeDataIndices;
        protected bool StoreZValues { get { return storeZValues; } }
        protected bool StoreDataIndices { get  { return storeDataIndices; } }

        #region  properties to access data

        /// <summary>
        /// These return the live lists, not copies; BufferedData adds to and clears them directly.
        /// </summary>
        public List<Vector3> AllVertices {
            get { return allVertices; }
        }

        public List<float> OriginalZValues {
            get  { return originalZValues; } 
        }

        public List<int> DataIndices {
            get { return dataIndices; }
        }
        #endregion

        public RawData(bool storeZValues, bool storeDataIndices) {
            allVertices = new List<Vector3>();
            this.storeZValues = storeZValues;
            this.storeDataIndices = storeDataIndices;
            if (storeZValues) {
                originalZValues = new List<float>();
            }
            if (storeDataIndices) {
                dataIndices = new List<int>();
            }
        }
        #region  Reading/Storing Values

        /// <summary>
        /// adds a vertex
        /// </summary>
        /// <param name="v"></param>
        public virtual void AddVertex(Vector3 v) {
            this.AllVertices.Add(v);
            if (storeZValues) {
                this.OriginalZValues.Add(v.Z);
            }
        }

        public virtual void AddVertex(Vector3 v, int dataIndex) {
            // Virtual call, so a subclass override of the one-argument form runs here before the
            // data index is appended.
            this.AddVertex(v);
            if (storeDataIndices) {
                this.dataIndices.Add(dataIndex);
            }
        }
        #endregion

        #region IDisposable Members

        public virtual void Dispose() {
            AllVertices.Clear();
            // The null checks cover lists never created because their flag was false.
            if (OriginalZValues != null) {
                OriginalZValues.Clear();
            }
            if (DataIndices != null) {
                DataIndices.Clear();
            }
        }

        #endregion

        #region  Output methods

        /// <summary>
        /// converts the point list collection to an array for use with
        /// addmodifyvertices on the graphics device
        /// </summary>
        /// <returns></returns>
        public virtual CustomVertex.PositionTextured[] ToPositionTexturedArray() {
            CustomVertex.PositionTextured[] output = new CustomVertex.PositionTextured[allVertices.Count];
            for (int i = 0; i < allVertices.Count; i++) {
                // One element per stored vertex, each with texture coordinates 0, 0.
                output[i] = new CustomVertex.PositionTextured(allVertices[i], 0, 0);
            }
            return output;

        }
        #endregion


    }
}
