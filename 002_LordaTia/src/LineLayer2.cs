/*
 * Turns polylines into a solid 3D ribbon mesh for drawing with Direct3D. AddLine stores each line
 * and registers its vertices with the base layer. When StoreZValues is set, it also records each
 * point's height in originalZValues in the same order. SetSymbology rebuilds the MeshLayer from
 * scratch: each segment becomes a flat top quad with two side walls dropped by LowerZ, sized by
 * the symbology's ramp width and baseWidth, and joints fill the gaps between segments. Each Z edit
 * rewrites the point heights in place and then calls ForceUpdate, which refreshes the extent's Z
 * range and rebuilds the mesh through SetSymbology.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
using LordaTia;


namespace LordaTia {
    public class LineLayer2 : BaseLayer {
        /// <summary>
        /// Holds one polyline and the data row it belongs to; the constructor copies the caller's
        /// array, so later changes to that array do not reach the line.
        /// </summary>
        public class Line {
            private Vector3[] points;
            public Line(Vector3[] points, int dataIndex) {
                this.points = points.ToArray();
                this.DataIndex = dataIndex;
            }

            public IEnumerable<Vector3> Points {
                get { return points; }
            }

            /// <summary>
            /// Returns the same array as Points, uncopied, so the AssignZValues overloads,
            /// AddZOffset and SetZScale change point heights in place through it.
            /// </summary>
            public Vector3[] PointsData {
                get { return points; }
            }

            public int DataIndex { get; private set; }
        }

        private List<Line> lines;
        public IEnumerable<Line> Lines {
            get { return lines; }
        }

        /// <summary>
        /// Null until the first SetSymbology call, so DrawLayer needs that call to have run unless
        /// an extruded layer is set.
        /// </summary>
        private MeshLayer mesh = null;
        /// <summary>
        /// One entry per point of every line, in AddLine order, filled only when StoreZValues is
        /// set; CreateMesh and AssignZValues() walk it with a running index.
        /// </summary>
        private List<float> originalZValues;
        /// <summary>
        /// Scales both the ribbon's width and its wall depth; NotifyExtent resets it, and a new
        /// value only shows in the next mesh rebuild.
        /// </summary>
        private float baseWidth = 10f;

        public LineLayer2(bool storeZValues) : base(storeZValues) {
            this.capabilities.SymbologyCapabilities.SupportsColor = true;
            this.capabilities.SymbologyCapabilities.SupportsTexture = true;
            this.capabilities.SymbologyCapabilities.SupportsPointMarker = false;
            this.capabilities.SymbologyCapabilities.SupportsSingle = true;
            this.capabilities.SymbologyCapabilities.SupportsDbAttributes = false;
            this.capabilities.SymbologyCapabilities.SupportsUniqueValues = true;
            this.capabilities.SymbologyCapabilities.SupportsGradient = false;

            this.capabilities.CanUseDataForZ = true;

            this.lines = new List<Line>();
            this.originalZValues = new List<float>();
        }

        /// <summary>
        /// Builds no mesh; the new line only appears once SetSymbology or a Z edit rebuilds the
        /// mesh.
        /// </summary>
        public void AddLine(Vector3[] line, int dataIndex) {
            this.lines.Add(new Line(line, dataIndex));

            foreach (Vector3 v in line) {
                base.AddVertex(v, dataIndex);
                if (this.StoreZValues) {
                    this.originalZValues.Add(v.Z);
                }
            }
        }

        public override bool IsEmpty {
            get {
                return lines.Count == 0;
            }
        }

        /// <summary>
        /// The old mesh is cleared and a new one is built from all lines, then prepared, fed this
        /// layer's data and given its own copy of the symbology.
        /// </summary>
        public override void SetSymbology(Symbology2 symbology) {
            base.SetSymbology(symbology);

            if (mesh != null) {
                mesh.Clear();  // Don't use dispose!
            }
            this.CreateMesh();
            mesh.Prepare();
            mesh.SetDataFromLayer(this);
            mesh.SetSymbology(symbology.Clone());
        }

        /// <summary>
        /// Offsets both ends of a segment sideways by half of baseWidth * width * 1.5 along the XY
        /// perpendicular, keeping Z. For (0,0) to (10,0) with baseWidth 10 and width 1, w is 15 and
        /// the unit perpendicular is (0,-1), so the deltas are (0,-7.5), giving va1 (0,7.5), va2
        /// (0,-7.5), vb1 (10,7.5) and vb2 (10,-7.5).
        /// </summary>
        protected void CalcVerticesForLine(Vector3 v1, Vector3 v2, float width, out Vector3 va1, out Vector3 va2, out Vector3 vb1, out Vector3 vb2) {
            double w = baseWidth * width * 1.5f;
            float deltaX, deltaY;

            double len = (v2 - v1).Length();
            double vx = v2.Y - v1.Y;
            double vy = -(v2.X - v1.X);

            // The length used for the unit normal is the XY length of the perpendicular, replacing
            // the 3D length computed above.
            len = Convert.ToSingle(Math.Sqrt(vx * vx + vy * vy));
            double cx = vx / len;
            double cy = vy / len;

            deltaX = (float)(w * cx) / 2f;
            deltaY = (float)(w * cy) / 2f;
            // When both points share X and Y, len is 0 and the division yields NaN, so a fixed
            // offset of 1 is used on each axis instead.
            if (Single.IsNaN(deltaX)) {
                deltaX = 1f;
            }
            if (Single.IsNaN(deltaY)) {
                deltaY = 1f;
            }

            va1 = v1;
            va2 = v1;
            vb1 = v2;
            vb2 = v2;

            // Shift to left
            va1.X -= deltaX;
            va1.Y -= deltaY;
            vb1.X -= deltaX;
            vb1.Y -= deltaY;

            // Shift to right
            va2.X += deltaX;
            va2.Y += deltaY;
            vb2.X += deltaX;
            vb2.Y += deltaY;
        }

        /// <summary>
        /// Gives the bottom edge of a side wall: Z drops by baseWidth times width, with width
        /// capped at 1, so with baseWidth 10 a width of 0.2 drops 2 and a width of 3 drops 10.
        /// </summary>
        protected Vector3 LowerZ(Vector3 v, float width) {
            Vector3 result = v;

            if (width > 1f) {
                width = 1f;
            }
            result.Z -= baseWidth * width;
            return result;
        }

        /// <summary>
        /// Tags each triangle with the line's DataIndex so the mesh can colour it from the layer's
        /// data; lines with fewer than two points add no triangles.
        /// </summary>
        protected void CreateMesh() {
            mesh = new MeshLayer(this.StoreZValues, true);
            mesh.DXDevice = this.DXDevice;

            int vertexIndex = 0;
            foreach (Line line in lines) {
                Vector3[] points = line.Points.ToArray();

                // Calculate corners
                Vector3 aLast = Vector3.Empty, bLast = Vector3.Empty;
                for (int i = 0; i < points.Length - 1; i++) {
                    object fieldValue;
                    // For elevation symbology the segment is classed by its start point's height
                    // divided by ZScale, read from the stored heights when the capabilities report
                    // Z values; otherwise the whole line is classed by its data value.
                    if (this.Symbology.FieldName == ParameterElevation) {
                        if (this.Capabilites.HasZValues) {
                            fieldValue = originalZValues[vertexIndex] / ZScale;
                        } else {
                            fieldValue = points[i].Z / ZScale;
                        }
                    } else {
                        fieldValue = this.GetDataValueForIndex(line.DataIndex);
                    }

                    int symbolIndex = this.Symbology.GetSymbolForData(fieldValue);
                    // Clamps the symbol index into the ramp width list, so a class past the last
                    // width reuses the last one and a negative index uses the first.
                    while (symbolIndex >= this.Symbology.rampLineWidths.Count) {
                        symbolIndex--;
                    }
                    if (symbolIndex < 0) {
                        symbolIndex = 0;
                    }
                    float lineWidth = this.Symbology.rampLineWidths[symbolIndex];
                    // A near-zero ramp width would collapse the ribbon to no width, so 0.20 is
                    // used instead.
                    if (lineWidth < 1e-3) {
                        lineWidth = 0.20f;
                    }

                    Vector3 va1, va2, vb1, vb2;
                    CalcVerticesForLine(points[i], points[i + 1], lineWidth, out va1, out va2, out vb1, out vb2);
                    Vector3 lowva1 = LowerZ(va1, lineWidth);
                    Vector3 lowvb1 = LowerZ(vb1, lineWidth);
                    Vector3 lowva2 = LowerZ(va2, lineWidth);
                    Vector3 lowvb2 = LowerZ(vb2, lineWidth);

                    // Closes the wedge between the previous segment's end edge (aLast, bLast) and
                    // this segment's start edge with two top triangles and two wall quads; the
                    // previous corners are lowered with this segment's width.
                    if (i > 0) {
                        // The joint gap with the previous segment
                        mesh.AddTriangle(aLast, bLast, va2, line.DataIndex);
                        mesh.AddTriangle(aLast, bLast, va1, line.DataIndex);
                        Vector3 lowaLast = LowerZ(aLast, lineWidth);
                        Vector3 lowbLast = LowerZ(bLast, lineWidth);
                        mesh.AddTriangle(aLast, lowaLast, va1, line.DataIndex);
                        mesh.AddTriangle(lowaLast, lowva1, va1, line.DataIndex);
                        mesh.AddTriangle(bLast, lowbLast, va2, line.DataIndex);
                        mesh.AddTriangle(lowbLast, lowva2, va2, line.DataIndex);
                    }

                    // The segment
                    mesh.AddTriangle(va1, va2, vb2, line.DataIndex);
                    mesh.AddTriangle(vb1, vb2, va1, line.DataIndex);
                    // Side walls join each long edge of the top quad to its lowered copy; no
                    // bottom or end caps are added.
                    mesh.AddTriangle(va1, vb1, lowva1, line.DataIndex);
                    mesh.AddTriangle(vb1, lowva1, lowvb1, line.DataIndex);
                    mesh.AddTriangle(va2, vb2, lowva2, line.DataIndex);
                    mesh.AddTriangle(vb2, lowva2, lowvb2, line.DataIndex);

                    // Keeps this segment's end corners so the next segment can fill the joint.
                    aLast = vb1;
                    bLast = vb2;
                    vertexIndex++;
                }
                // The stored heights hold one entry per point, so the line's last point, which
                // starts no segment, is skipped too.
                vertexIndex++;
            }
        }

        protected void ForceUpdate() {
            // Every Z edit ends here, so the extent's Z range follows the points' heights.
            this.Extent.SetZRange(lines.SelectMany(l => l.PointsData).Select(v => v.Z / ZScale));
            this.SetSymbology(this.Symbology);
        }

        /// <summary>
        /// When an extruded layer exists it is drawn instead of the ribbon mesh.
        /// </summary>
        public override void DrawLayer() {
            if (this.ExtrudedLayer != null) {
                this.ExtrudedLayer.DrawLayer();
                return;
            }

            // Lighting is switched off only for the mesh draw and then set back to the value in
            // Settings.
            DXDevice.RenderState.Lighting = false;
            mesh.DrawLayer();
            DXDevice.RenderState.Lighting = Settings.DXLightning;
        }

        public override void Clear() {
            if (mesh != null) {
                mesh.Clear();
            }
            base.Clear();
        }

        /// <summary>
        /// Restores the heights recorded by AddLine, which needs originalZValues to hold one entry
        /// per point in line order.
        /// </summary>
        public override void AssignZValues() {
            base.AssignZValues();

            int i = 0;
            foreach (Line l in lines) {
                for (int j = 0; j < l.PointsData.Length; j++) {
                    l.PointsData[j].Z = originalZValues[i];
                    i++;
                }
            }

            ForceUpdate();
        }

        public override void AssignZValues(float newZ) {
            base.AssignZValues(newZ);

            foreach (Line l in lines) {
                for (int j = 0; j < l.PointsData.Length; j++) {
                    l.PointsData[j].Z = newZ;
                }
            }

            ForceUpdate();
        }

        public override void AssignZValues(MeshLayer source) {
            base.AssignZValues(source);

            float z;
            foreach (Line line in lines) {
                for (int i = 0; i < line.PointsData.Length; i++) {
                    // Vector3 is a struct, so the copy is changed and then written back into the
                    // array.
                    Vector3 p = line.PointsData[i];
                    // Points for which the source surface gives no height are put at 0.
                    if (!source.GetZValue(p.X, p.Y, out z)) {
                        z = 0f;
                    }
                    p.Z = z;
                    line.PointsData[i] = p;
                }
            }

            ForceUpdate();
        }

        /// <summary>
        /// Every point of a line gets the single value at its DataIndex, so values needs an entry
        /// for each line's data index.
        /// </summary>
        public override void AssignZValues(string name, IList<float> values) {
            base.AssignZValues(name, values);

            foreach (Line l in lines) {
                for (int j = 0; j < l.PointsData.Length; j++) {
                    l.PointsData[j].Z = values[l.DataIndex];
                }
            }

            ForceUpdate();
        }

        public override void AddZOffset(float offset) {
            // offset is a new total, not an increment; the delta is taken before the base call, so
            // with ZOffset 5 and offset 8 each point rises by 3.
            float delta = offset - ZOffset;
            base.AddZOffset(offset);

            foreach (Line l in lines) {
                for (int j = 0; j < l.PointsData.Length; j++) {
                    l.PointsData[j].Z += delta;
                }
            }

            ForceUpdate();
        }

        public override void SetZScale(float scale) {
            // A change smaller than 0.0001 is ignored, which also skips the mesh rebuild.
            if (Math.Abs(this.ZScale - scale) < 0.0001) {
                // Nothing to do
                return;
            }
            float oldScale = this.ZScale;
            base.SetZScale(scale);
            // Heights are rescaled by the ratio of new to old scale, so going from 2 to 3
            // multiplies every Z by 1.5.
            scale /= oldScale;

            foreach (Line l in lines) {
                for (int j = 0; j < l.PointsData.Length; j++) {
                    l.PointsData[j].Z *= scale;
                }
            }

            ForceUpdate();
        }

        /// <summary>
        /// Picks baseWidth from the larger side of the extent: under 20000 gives 10, under 100000
        /// gives 21, anything larger gives 30, so a 50000 by 8000 extent gives 21.
        /// </summary>
        public override void NotifyExtent(Extent extent) {
            base.NotifyExtent(extent);

            float value = Math.Max(extent.DeltaX, extent.DeltaY);

            if (value < 20000) {
                baseWidth = 10f;
            } else if (value < 100000) {
                this.baseWidth = 21f;
            } else {
                baseWidth = 30f;
            }
        }
    }
    
}
