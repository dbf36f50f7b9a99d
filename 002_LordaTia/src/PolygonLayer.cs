using System;
using System.Collections.Generic;
using Microsoft.DirectX;
using ET.ShapeFile;

namespace LordaTia
{
    /// <summary>
    /// Polygons as a triangle mesh: each ring of a record is triangulated on its own by ear
    /// clipping, and every triangle carries the record's data index. PolygonRigns keeps each ring's
    /// points, closing point included, for the extrusion walls, and follows the layer's Z edits.
    /// </summary>
    public class PolygonLayer : MeshLayer
    {
        private List<List<Vector3>> polygonRings = new List<List<Vector3>>();
        private List<int> ringDataIndices = new List<int>();
        /// <summary>
        /// The source heights of each ring, to restore them.
        /// </summary>
        private List<float[]> ringOriginalZ = new List<float[]>();

        public List<List<Vector3>> PolygonRigns
        {
            get { return polygonRings; }
        }

        public PolygonLayer(bool storeZValues)
            : base(storeZValues, true)
        {
            capabilities.CanUseDataForZ = true;
        }

        /// <summary>
        /// A triangle record is a ring of its own too.
        /// </summary>
        public new void AddTriangle(Vector3 v1, Vector3 v2, Vector3 v3, int dataIndex)
        {
            AddRing(new List<Vector3> { v1, v2, v3, v1 }, dataIndex);
            base.AddTriangle(v1, v2, v3, dataIndex);
        }

        /// <summary>
        /// A 2D polygon lies at Settings.DXVertexMissingZ.
        /// </summary>
        public void AddPolygon(Polygon polygon, int dataIndex)
        {
            Vector3[] points = new Vector3[polygon.NumPoints];
            for (int i = 0; i < points.Length; i++)
                points[i] = new Vector3((float)polygon[i].X, (float)polygon[i].Y, Settings.DXVertexMissingZ);
            AddRings(points, polygon.Parts, dataIndex);
        }

        public void AddPolygon(PolygonZ polygon, int dataIndex)
        {
            Vector3[] points = new Vector3[polygon.NumPoints];
            for (int i = 0; i < points.Length; i++)
                points[i] = new Vector3((float)polygon[i].X, (float)polygon[i].Y, (float)polygon[i].Z);
            AddRings(points, polygon.Parts, dataIndex);
        }

        /// <summary>
        /// Part p runs from parts[p] to the next part's start, or to the last point.
        /// </summary>
        private void AddRings(Vector3[] points, int[] parts, int dataIndex)
        {
            for (int p = 0; p < parts.Length; p++)
            {
                int end = (p == parts.Length - 1) ? points.Length : parts[p + 1];
                List<Vector3> ring = new List<Vector3>();
                for (int i = parts[p]; i < end; i++)
                    ring.Add(points[i]);
                AddRing(ring, dataIndex);
                Triangulate(ring, dataIndex);
            }
        }

        private void AddRing(List<Vector3> ring, int dataIndex)
        {
            polygonRings.Add(ring);
            ringDataIndices.Add(dataIndex);
            float[] z = new float[ring.Count];
            for (int i = 0; i < z.Length; i++)
                z[i] = ring[i].Z;
            ringOriginalZ.Add(z);
        }

        /// <summary>
        /// Twice the signed area of triangle a, b, c in XY: positive when counter-clockwise.
        /// </summary>
        private static float Cross(Vector3 a, Vector3 b, Vector3 c)
        {
            return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X);
        }

        /// <summary>
        /// Ear clipping in XY, keeping the ring's winding. What is left when no ear is found (a
        /// degenerate ring) is fanned from its first point.
        /// </summary>
        private void Triangulate(List<Vector3> ring, int dataIndex)
        {
            List<Vector3> poly = new List<Vector3>(ring);
            if (poly.Count > 1 && poly[0] == poly[poly.Count - 1])
                poly.RemoveAt(poly.Count - 1);
            float area = 0;
            for (int i = 0; i < poly.Count; i++)
                area += Cross(Vector3.Empty, poly[i], poly[(i + 1) % poly.Count]);
            bool clipped = true;
            while (poly.Count > 3 && clipped)
            {
                clipped = false;
                int n = poly.Count;
                for (int i = 0; i < n && !clipped; i++)
                {
                    Vector3 a = poly[(i + n - 1) % n], b = poly[i], c = poly[(i + 1) % n];
                    // A reflex or flat corner is no ear.
                    if (Cross(a, b, c) * area <= 0)
                        continue;
                    bool empty = true;
                    for (int j = 0; j < n && empty; j++)
                    {
                        if (j == i || j == (i + 1) % n || j == (i + n - 1) % n)
                            continue;
                        float d1 = Cross(a, b, poly[j]), d2 = Cross(b, c, poly[j]), d3 = Cross(c, a, poly[j]);
                        empty = (d1 < 0 || d2 < 0 || d3 < 0) && (d1 > 0 || d2 > 0 || d3 > 0);
                    }
                    if (!empty)
                        continue;
                    base.AddTriangle(a, b, c, dataIndex);
                    poly.RemoveAt(i);
                    clipped = true;
                }
            }
            for (int i = 1; i < poly.Count - 1; i++)
                base.AddTriangle(poly[0], poly[i], poly[i + 1], dataIndex);
        }

        public override void Clear()
        {
            base.Clear();
            polygonRings.Clear();
            ringDataIndices.Clear();
            ringOriginalZ.Clear();
        }

        /// <summary>
        /// Draws the extrusion walls, if any, and the polygons.
        /// </summary>
        public override void DrawLayer()
        {
            if (ExtrudedLayer != null)
                ExtrudedLayer.DrawLayer();
            base.DrawLayer();
        }

        #region Z values of the rings
        private void SetRingZ(Func<int, int, Vector3, float> newZ)
        {
            for (int r = 0; r < polygonRings.Count; r++)
            {
                for (int i = 0; i < polygonRings[r].Count; i++)
                {
                    Vector3 v = polygonRings[r][i];
                    v.Z = newZ(r, i, v);
                    polygonRings[r][i] = v;
                }
            }
        }

        public override void AssignZValues()
        {
            base.AssignZValues();
            SetRingZ((r, i, v) => ringOriginalZ[r][i]);
        }

        public override void AssignZValues(float newZ)
        {
            base.AssignZValues(newZ);
            SetRingZ((r, i, v) => newZ);
        }

        public override void AssignZValues(MeshLayer source)
        {
            base.AssignZValues(source);
            SetRingZ((r, i, v) =>
            {
                float z;
                return source.GetZValue(v.X, v.Y, out z) ? z : 0;
            });
        }

        public override void AssignZValues(string name, IList<float> values)
        {
            base.AssignZValues(name, values);
            SetRingZ((r, i, v) => values[ringDataIndices[r]]);
        }

        public override void AddZOffset(float offset)
        {
            float delta = offset - ZOffset;
            base.AddZOffset(offset);
            SetRingZ((r, i, v) => v.Z + delta);
        }

        public override void SetZScale(float scale)
        {
            float ratio = scale / ZScale;
            base.SetZScale(scale);
            SetRingZ((r, i, v) => v.Z * ratio);
        }
        #endregion
    }
}
