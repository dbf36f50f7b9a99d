/*
 * Buckets every vertex of a terrain layer into a 50 by 50 grid over the layer's X/Y extent, so a
 * nearest-vertex lookup scans one cell instead of all vertices. The constructor fills the cells
 * once. GetPartitionLocation maps any point to a cell column and row, GetPartitionForVector turns
 * that into the cell's list, and FindClosesPoint searches that list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.DirectX;

namespace LordaTia
{
    public class SurfacePartitioning
    {
        /// <summary>
        /// Cells are stored row by row: the cell at column X and row Y sits at index Y * resolution
        /// + X.
        /// </summary>
        private List<Vector3>[] partitions;
        private int resolution = 50;
        private Extent extent;

        public SurfacePartitioning(TerrainLayer layer)
        {
            partitions = new List<Vector3>[resolution * resolution];
            for (int i = 0; i < partitions.Length; i++)
            {
                partitions[i] = new List<Vector3>();
            }
            extent = layer.Extent;


            foreach (Vector3 v in layer.BufferedData.AllVertices)
            {
                Point point = GetPartitionLocation(v);
                partitions[point.Y * resolution + point.X].Add(v);
            }
        }

        /// <summary>
        /// Scales the point's offset from the extent minimum to the range 0..resolution and floors
        /// it; Z is ignored. The divisor is DeltaX + 1 rather than DeltaX: with MinX 0, DeltaX 99
        /// and X 99, floor(99 / 100 * 50) gives column 49, the last one.
        /// </summary>
        protected Point GetPartitionLocation(Vector3 v)
        {
            return new Point(
                        Convert.ToInt32(Math.Floor(((v.X - extent.MinX) / (extent.DeltaX + 1)) * resolution)),
                        Convert.ToInt32(Math.Floor(((v.Y - extent.MinY) / (extent.DeltaY + 1)) * resolution)));
        }

        public List<Vector3> GetPartitionForVector(Vector3 v)
        {
            Point point = GetPartitionLocation(v);
            int partitionNum = point.Y * resolution + point.X;
            // Query points outside the extent give a column or row outside the grid (the index
            // alone could land in a neighbouring row); those return null.
            if ((point.X >= 0) && (point.X < resolution) && (point.Y >= 0) && (point.Y < resolution))
            {
                return partitions[partitionNum];
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Only vertices in the query's own cell are compared, by X/Y distance, so a closer vertex
        /// just across a cell border is not found. An empty cell or a point outside the grid gives
        /// Vector3.Empty.
        /// </summary>
        public Vector3 FindClosesPoint(float x, float y)
        {
            float dx, dy, dist;
            float minDist = float.MaxValue;
            int minIndex = -1;
            List<Vector3> vectors = GetPartitionForVector(new Vector3(x, y, 0));
            if (vectors != null)
            {
                for (int i = 0; i < vectors.Count; i++)
                {
                    dx = vectors[i].X - x;
                    dy = vectors[i].Y - y;
                    dist = (float)Math.Sqrt(dx * dx + dy * dy);
                    if (dist < minDist)
                    {
                        minDist = dist;
                        minIndex = i;
                    }
                }
            }
            if (minIndex > -1)
            {
                return vectors[minIndex];
            }
            else
            {
                return Vector3.Empty;
            }
        }
    }
}
