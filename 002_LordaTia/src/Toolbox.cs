/*
 * Static helpers: plane interpolation over a triangle, tolerant vertex comparers, ListView legends
 * for color ramps and symbologies, and camera angle math for turning and orbiting. They also cover
 * color and bitmap gradients, thousandths fixed-point conversion and error text. The multi-color
 * and base-color gradient overloads both end in the two-color interpolation, which TerrainColors
 * reaches through the base-color one. The bitmap gradients return new bitmaps for the caller to
 * dispose, except the single-step case of the ramp overload.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Collections;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using SearchAThing.ShapeFileNS;

namespace LordaTia
{
    public class Toolbox
    {
        /// <summary>
        /// Z:
        ///       V3
        ///     /   |
        ///   /     |
        /// V1 ---- V2
        /// </summary>
		public static float GetZFromTriangle(float x,
                                                 float y,
                                                 Vector3 v1,
                                                 Vector3 v2,
                                                 Vector3 v3)
		{
            // Solves the plane z = A·x + B·y + C through the three vertices from the edge vectors
            // a = v2 − v1 and b = v3 − v1, then evaluates it at (x, y). Example: v1 (0,0,0), v2
            // (1,0,0) and v3 (1,1,1) give A = 0, B = 1, C = 0, so (0.5, 0.5) yields 0.5.
            float x1 = v1.X;
            float x2 = v2.X;
            float x3 = v3.X;

            float y1 = v1.Y;
            float y2 = v2.Y;
            float y3 = v3.Y;

            float z1 = v1.Z;
            float z2 = v2.Z;
            float z3 = v3.Z;

            float a1 = x2 - x1;
            float a2 = y2 - y1;
            float a3 = z2 - z1;
            
            float b1 = x3 - x1;
            float b2 = y3 - y1;
            float b3 = z3 - z1;


            // When the vertices are collinear in XY (a2·b1 − b2·a1 is zero) or v1 and v2 share an
            // X (a1 is zero), the division below would be by zero, so v1's Z is returned instead.
            if ((a1 * (a2 * b1 - b2 * a1) == 0) || (a2 * b1 - b2 * a1) == 0)
                return z1;

            // B comes from eliminating A between a3 = A·a1 + B·a2 and b3 = A·b1 + B·b2; A is then
            // (a3 − B·a2) / a1 over a common denominator.
            float A    = ((a3 * (a2 * b1 - b2 * a1)) - (a2 * ((a3 * b1) - b3 * a1))) / (a1 * (a2 * b1 - b2 * a1));
            float B    = ((a3 * b1) - b3 * a1) / (a2 * b1 - b2 * a1);
            float C    = z1 - A * x1 - B * y1;


			return A * x + B * y + C;
        }

        /// <summary>
        /// Orders by X, then Y, then Z, but reports equality only when all three components differ
        /// by less than 0.001. So (1.0, 5, 0) against (1.0005, 2, 0) returns −1 from the raw X
        /// comparison, even though the X values are within tolerance.
        /// </summary>
        public class Vector3Comparer : IComparer<Vector3>
        {
            public int Compare(Vector3 x, Vector3 y)
            {
                if (Math.Abs(x.X - y.X) < 0.001 && Math.Abs(x.Y - y.Y) < 0.001 && Math.Abs(x.Z - y.Z) < 0.001)
                    return 0;
                else if (x.X > y.X)
                    return 1;
                else if (x.X < y.X)
                    return -1;
                else if (x.Y > y.Y)
                    return 1;
                else if (x.Y < y.Y)
                    return -1;
                else if (x.Z > y.Z)
                    return 1;
                else if (x.Z < y.Z)
                    return -1;
                return 0;
            }
        }

        /// <summary>
        /// Same ordering as Vector3Comparer with a tighter 0.0001 tolerance, on position only;
        /// texture coordinates never affect the result.
        /// </summary>
        public class PositionTexturedComparer : IComparer<CustomVertex.PositionTextured>
        {
            public int Compare(CustomVertex.PositionTextured x, CustomVertex.PositionTextured y)
            {
                if (Math.Abs(x.X - y.X) < 0.0001 && Math.Abs(x.Y - y.Y) < 0.0001 && Math.Abs(x.Z - y.Z) < 0.0001)
                    return 0;
                else if (x.X > y.X)
                    return 1;
                else if (x.X < y.X)
                    return -1;
                else if (x.Y > y.Y)
                    return 1;
                else if (x.Y < y.Y)
                    return -1;
                else if (x.Z > y.Z)
                    return 1;
                else if (x.Z < y.Z)
                    return -1;
                return 0;
            }
        }

        /// <summary>
        /// Position-only comparison like PositionTexturedComparer; color and texture coordinates
        /// are ignored.
        /// </summary>
        public class PositionColoredTexturedComparer : IComparer<CustomVertex.PositionColoredTextured>
        {
            public int Compare(CustomVertex.PositionColoredTextured x, CustomVertex.PositionColoredTextured y)
            {
                if (Math.Abs(x.X - y.X) < 0.0001 && Math.Abs(x.Y - y.Y) < 0.0001 && Math.Abs(x.Z - y.Z) < 0.0001)
                    return 0;
                else if (x.X > y.X)
                    return 1;
                else if (x.X < y.X)
                    return -1;
                else if (x.Y > y.Y)
                    return 1;
                else if (x.Y < y.Y)
                    return -1;
                else if (x.Z > y.Z)
                    return 1;
                else if (x.Z < y.Z)
                    return -1;
                return 0;
            }
        }
        
        /// <summary>
        /// Rebuilds the list as a color-ramp legend: one 16×16 swatch per class in a new image
        /// list, then one "from - to" item per class whose ImageIndex matches its swatch.
        /// BeginUpdate and EndUpdate hold repainting until both passes finish.
        /// </summary>
        public static void CreateSymbologyForLayer(ColorRamp colors, ListView listView)
        {
            listView.BeginUpdate();
            listView.Items.Clear();

            // As in CreateSymbologyLegend, the old image list is released before it is replaced.
            if (listView.SmallImageList != null)
                listView.SmallImageList.Dispose();

            ImageList iListColors = new ImageList();
            iListColors.ColorDepth = ColorDepth.Depth32Bit;
            for (int i = 0; i < colors.ClassCount; i++)
            {
                Bitmap bm = new Bitmap(16, 16, PixelFormat.Format32bppArgb);
                Graphics g = Graphics.FromImage(bm);

                ColorRamp.ColorRange c = colors[i];

                SolidBrush brush = new SolidBrush(c.Color);
                g.FillRectangle(brush, 0, 0, 16, 16);
                iListColors.Images.Add(bm);
                brush.Dispose();
                g.Dispose();
            }
            listView.SmallImageList = iListColors;
          
            for (int i = 0; i < colors.ClassCount; ++i)
            {
                ListViewItem item = new ListViewItem();
                item.Text = colors[i].ValueFrom.ToString() + " - " + colors[i].ValueTo.ToString();
                item.ImageIndex = i;
                
                listView.Items.Add(item);
            }
            listView.EndUpdate();
        }

        /// <summary>
        /// Builds a legend from a symbology: one 16×16 swatch per class drawn according to its
        /// type, then either one item naming the type or one item per class labelled with its
        /// range.
        /// </summary>
        public static void CreateSymbologyLegend(Symbology2 symbology, ListView listView)
        {
            listView.BeginUpdate();
            listView.Items.Clear();

            if (listView.SmallImageList != null)
                listView.SmallImageList.Dispose();

            // Without a symbology the list stays cleared, and EndUpdate must still be called to
            // balance BeginUpdate.
            if (symbology == null)
            {
                listView.EndUpdate();
                return;
            }

            ImageList iListColors = new ImageList();
            iListColors.ImageSize = new Size(16, 16);
            iListColors.ColorDepth = ColorDepth.Depth32Bit;

            for (int i = 0; i < symbology.ClassCount; i++)
            {
                Bitmap bm = new Bitmap(iListColors.ImageSize.Width, iListColors.ImageSize.Height, PixelFormat.Format32bppArgb);
                Graphics g = Graphics.FromImage(bm);
                switch (symbology.Type)
                {
                    case SymbologyType.Color:
                        SolidBrush brush = new SolidBrush(symbology.rampColors[i]);
                        g.FillRectangle(brush, 0, 0, 16, 16);
                        brush.Dispose();
                        break;
                    case SymbologyType.Texture:
                        // A missing texture is drawn as a black box with a red cross, so the class
                        // still has a visible swatch.
                        if (symbology.rampBitmaps[i] != null)
                            g.DrawImage(symbology.rampBitmaps[i], new Rectangle(0, 0, 16, 16));
                        else
                        {
                            g.DrawRectangle(Pens.Black, new Rectangle(0, 0, 15, 15));
                            g.DrawLine(Pens.Red, 2, 2, 13, 13);
                            g.DrawLine(Pens.Red, 2, 13, 13, 2);
                        }
                        break;

                    case SymbologyType.PointMarker:
                        // The marker index is range-checked against Settings.PointMarkers;
                        // out-of-range indices get an empty black box.
                        if (symbology.rampPointMarkers[i] >= 0 && symbology.rampPointMarkers[i] < Settings.PointMarkers.Count)
                            g.DrawImage(Settings.PointMarkers[symbology.rampPointMarkers[i]], new Rectangle(0, 0, 16, 16));
                        else
                            g.DrawRectangle(Pens.Black, new Rectangle(0, 0, 15, 15));
                        break;
                }
                g.Dispose();
                iListColors.Images.Add(bm);
            }
            listView.SmallImageList = iListColors;

            // Large-icon and tile views read LargeImageList, so the same swatches are assigned
            // there too.
            switch (listView.View)
            {
                case View.LargeIcon:
                case View.Tile:
                    if (listView.LargeImageList != null)
                        listView.LargeImageList.Dispose();
                    listView.LargeImageList = iListColors;                    
                    break;

                default:
                    break;
            }
            
            // A single-class symbology shows one item using swatch 0, although ClassCount swatches
            // were built.
            if (symbology.Class == SymbologyClass.Single )
            {
                // single symbol
                ListViewItem item = new ListViewItem();
                if( listView.Groups.Count > 0 )
                item.Group = listView.Groups[0];
                switch (symbology.Type)
                {
                    case SymbologyType.Color:
                        item.Text = "Color";
                        break;
                    case SymbologyType.Texture:
                        item.Text = "Texture";
                        break;
                    case SymbologyType.PointMarker:
                        item.Text = "Point marker";
                        break;
                }
                item.ImageIndex = 0;

                listView.Items.Add(item);
            }
            else
            {
                for (int i = 0; i < symbology.ClassCount; ++i)
                {
                    ListViewItem item = new ListViewItem();
                    if (listView.Groups.Count > 0)
                        item.Group = listView.Groups[0];
                    // Float ranges print with three decimals, e.g. "0.500 - 12.000"; string
                    // classes show only ValueFrom.
                    switch (symbology.RangeDataType)
                    {
                        case RampRangeDataType.Float:
                            item.Text = symbology.rampRangeFloat[i].ValueFrom.ToString("F3") + " - " + symbology.rampRangeFloat[i].ValueTo.ToString("F3");
                            break;
                        case RampRangeDataType.Int:
                            item.Text = symbology.rampRangeInt[i].ValueFrom.ToString() + " - " + symbology.rampRangeInt[i].ValueTo.ToString();
                            break;
                        case RampRangeDataType.String:
                            item.Text = symbology.rampRangeString[i].ValueFrom;
                            break;
                    }
                    // When widths exist, each label gets a prefix such as "(w: 2)  0.500 -
                    // 12.000", so rampLineWidths needs at least ClassCount entries.
                    if (symbology.rampLineWidths.Count > 0)
                        item.Text = "(w: " + symbology.rampLineWidths[i].ToString() + ")  " + item.Text;
                    item.ImageIndex = i;

                    listView.Items.Add(item);
                }
            }
            listView.EndUpdate();
        }

		/// <summary>
		/// angleZ is 0 when the target lies along +Y and −π/2 when it lies along +X. angleY comes
		/// from the horizontal distance and the negated height difference: 0 straight down, π/2
		/// level, π straight up.
		/// </summary>
		public static void TurnToTarget(Vector3 observer, Vector3 target,
									out float angleZ, out float angleY)
		{
			Vector3 vr, ev;   

			vr  =  target - observer;
			ev = new Vector3(vr.X, vr.Y, 0);
			float len = ev.Length();

			angleZ = (float)Math.Atan2(-vr.X, vr.Y);
			angleY = (float)Math.Atan2(len, -vr.Z);			
		}

        /// <summary>
        /// Moves the observer around aroundPoint on a horizontal circle whose radius is their
        /// current horizontal distance, keeping the observer's Z.
        /// </summary>
        public static Vector3 RotateToPosition(Vector3 observer,
                                               Vector3 aroundPoint,
                                               float angleZ,
                                               float rotateAngle)
        {
            Vector3 vr;
            vr = aroundPoint - observer;
            Vector3 ev = new Vector3(vr.X, vr.Y, 0);
            float len = ev.Length();

            Vector3 newpoint = new Vector3(0, 0, observer.Z);

            // Subtracting π/2 turns the heading from TurnToTarget(observer, aroundPoint) into the
            // observer's direction as seen from aroundPoint. With rotateAngle 0 the observer's own
            // X and Y come back; positive rotateAngle turns counterclockwise.
            rotateAngle += angleZ - (float)(Math.PI / 2);
            newpoint.X = aroundPoint.X + len * (float)Math.Cos(rotateAngle);
            newpoint.Y = aroundPoint.Y + len * (float)Math.Sin(rotateAngle);

            return newpoint;
        }

        /// <summary>
        /// Yields the intermediate angles from alpha to beta in steps of twice
        /// Settings.MovementVelocities[4], wrapped into −π..π, with the last entry replaced by beta
        /// exactly. The result is empty when the two are already within one step.
        /// </summary>
        public static float[] IncrementalRotation(float alpha, float beta)
        {
            List<float> answers = new List<float>();

            float    incrementaConstant   = Settings.MovementVelocities[4] * 2.0f;
            float    piConstant           = (float)Math.PI;

            // With opposite signs the turn can pass through 0, costing |alpha| + |beta|, or
            // through ±π, costing (π − |alpha|) + (π − |beta|); the shorter way sets the step's
            // sign. Example with step 0.1: alpha −3 to beta 3 goes through π, giving −3.1, then
            // about 3.083 after wrapping, and the result [−3.1, 3].
            if (alpha * beta < 0)
            {
                // alpha and beta on opposite sites of x axis

                float firstAlpha  = Math.Abs(alpha);
                float firstBeta   = Math.Abs(beta);

                float secAlpha    = piConstant - firstAlpha;
                float secBeta     = piConstant - firstBeta;

                bool firstIsBetter = (firstAlpha + firstBeta < secAlpha + secBeta);

                if ((firstIsBetter && alpha > 0) || (!firstIsBetter && alpha < 0))
                    incrementaConstant = -incrementaConstant;                
                    

            }
            else if (alpha > beta)
                incrementaConstant = -incrementaConstant;

            while (Math.Abs(alpha - beta) > Math.Abs(incrementaConstant))
            {
                alpha += incrementaConstant;

                // Wrapping keeps alpha in −π..π, so the direct distance to beta in the loop
                // condition stays meaningful after crossing ±π.
                if (alpha < -piConstant)
                    alpha = 2 * piConstant + alpha;

                if (alpha > piConstant)
                    alpha -= 2 * piConstant;

                answers.Add(alpha);
            }

            if (answers.Count > 0)
                answers[answers.Count - 1] = beta;

            return answers.ToArray();

        }

        /// <summary>
        /// The offset is scaled, not normalised, so distance is a fraction of the way: 0 gives the
        /// observer, 1 the target, 0.5 the midpoint.
        /// </summary>
        public static Vector3 MoveInDirection(Microsoft.DirectX.Vector3 observer, Microsoft.DirectX.Vector3 target, float distance)
        {
            Vector3 vr;

            vr = target - observer;
            return observer + vr * distance;

        }

        /// <summary>
        /// Expands each neighbouring ramp pair to 100 interpolated colors, then samples classCount
        /// of them at rounded multiples of length / (classCount − 1), clamping the last. Example: 2
        /// ramp colors and 5 classes pick indices 0, 25, 50, 75 and 99. At least two ramp colors
        /// are needed when classCount is above 1.
        /// </summary>
        public static Color[] CreateGradient(Color[] ramp, int classCount)
        {
            Color[] result = new Color[classCount];

            if (classCount == 1)
                result[0] = ramp[0];
            else
            {
                Color[] gradient = new Color[(ramp.Length - 1) * 100];
                int i = 0;
                for (int r = 0; r < ramp.Length - 1; ++r)
                {
                    Color[] sgradient = CreateGradient(ramp[r], ramp[r + 1], 100);

                    foreach (Color c in sgradient)
                    {
                        gradient[i] = c;
                        i++;
                    }
                }

                // now select colors from gradient

                float space = (float)gradient.Length / (classCount - 1);

                i = 0;
                for (; i < classCount; ++i)
                {
                    int p = Convert.ToInt32(Math.Round(i * space));
                    if (p >= gradient.Length)
                        p = gradient.Length - 1;

                    result[i] = gradient[p];
                }
            }

            return result;
        }

        /// <summary>
        /// t = i / (steps − 1), so the ends are exactly one and two; 3 steps give t = 0, 0.5, 1.
        /// </summary>
        public static Color[] CreateGradient(Color one, Color two, int steps)
        {
            Color[] result = new Color[steps];
            if (steps == 1)
            {
                result[0] = one;
            }
            else if (steps == 2)
            {
                result[0] = one;
                result[1] = two;
            }
            else
            {
                float inc;
                for (int i = 0; i < steps; ++i)
                {
                    inc = 1.0f / (steps - 1) * i;
                    result[i] = Microsoft.DirectX.Direct3D.ColorOperator.Lerp(one, two, inc);
                }
            }

            return result;
        }

        /// <summary>
        /// Runs from a lighter to a darker shade of baseColor; a single step returns baseColor
        /// itself rather than either shade.
        /// </summary>
        public static Color[] CreateGradient(Color baseColor, int steps)
        {
            Color dark  = ControlPaint.Dark(baseColor, .5f);
            Color light = ControlPaint.Light(baseColor, 1f);
            if (steps == 1)
                return new Color[] { baseColor };
            else
                return CreateGradient(light, dark, steps);
        }

        /// <summary>
        /// The first bitmap is a copy of start and the last a copy of end, which is the only entry
        /// when steps is 1. Each one between is end drawn at opacity inc with start over it at 1 −
        /// inc, scaled to start's size; five steps give inc 0.25, 0.5 and 0.75.
        /// </summary>
        public static Bitmap[] CreateImageGradient(Bitmap start, Bitmap end, int steps)
        {
            Bitmap[] result = new Bitmap[steps];
            float inc = 0;
 
            if (steps > 1)
                result[0] = new Bitmap(start);
            result[steps - 1] = new Bitmap(end);

            for (int i = 1; i < steps - 1; ++i)
            {
                inc += 1f / (steps - 1);

                result[i] = new Bitmap(start.Width, start.Height, PixelFormat.Format32bppArgb);

                Graphics g = Graphics.FromImage(result[i]);

                Rectangle destRectangle = new Rectangle(0, 0, start.Width, start.Height);

                ColorMatrix cmXparent = new ColorMatrix();
                ImageAttributes iaXparnet = new ImageAttributes();

                // Matrix33 scales the alpha channel, which makes each draw partly transparent.
                cmXparent.Matrix33 = inc;
                iaXparnet.SetColorMatrix(cmXparent);
               
                g.DrawImage(end, destRectangle, 0, 0, end.Width, end.Height, GraphicsUnit.Pixel, iaXparnet);

                cmXparent.Matrix33 = 1 - inc;
                iaXparnet.SetColorMatrix(cmXparent);

                g.DrawImage(start, destRectangle, 0, 0, start.Width, start.Height, GraphicsUnit.Pixel, iaXparnet);

                iaXparnet.Dispose();
                g.Dispose();
            }

            return result;
        }

        /// <summary>
        /// Image counterpart of the color-ramp CreateGradient, using 20 blends per neighbouring
        /// pair. When steps is 1 the array holds the caller's own ramp[0]; otherwise every entry is
        /// a fresh clone, and the finally block disposes all intermediates even if a step throws.
        /// </summary>
        public static Bitmap[] CreateImageGradient(Bitmap[] ramp, int steps)
        {
            Bitmap[] result = new Bitmap[steps];
            result[0] = ramp[0];

            if (steps == 1)
                return result;

            Bitmap[] gradient = new Bitmap[(ramp.Length-1) * 20];
            try
            {
                // create gradient from all bitmaps

                int i = 0;
                for (int r = 0; r < ramp.Length - 1; ++r)
                {
                    Bitmap[] sgradient = CreateImageGradient(ramp[r], ramp[r + 1], 20);

                    foreach (Bitmap c in sgradient)
                    {
                        gradient[i] = c;
                        i++;
                    }
                }

                // select colors for gradients given

                float space = (float)gradient.Length / (steps - 1);

                i = 0;
                for (; i < steps; ++i)
                {
                    int p = Convert.ToInt32(Math.Round(i * space));
                    if (p >= gradient.Length)
                        p = gradient.Length - 1;
                        
                    Rectangle r = new Rectangle(0, 0, gradient[p].Width, gradient[p].Height);
                    // The clone outlives the disposal of every gradient image below.
                    result[i] = gradient[p].Clone(r, PixelFormat.Format32bppArgb);
                }
            }
            finally
            {
                // dispose gradient
                 for(int s=0; s<gradient.Length; s++ )
                    if (gradient[s] != null)
                        gradient[s].Dispose();

            }

            return result;
        }

        /// <summary>
        /// Fixed point in thousandths: 1234 becomes 1.234.
        /// </summary>
        public static float IntToFloat(long number)
        {
            return number / 1000f;
        }

        public static long FloatToInt(float number)
        {
            // Rounds to the nearest thousandth, so 1.2344 becomes 1234; Math.Round sends exact
            // midpoints to the even value.
            return Convert.ToInt64(Math.Round(number * 1000));
        }

        /// <summary>
        /// True when both arrays hold equal items in the same order; false when a is null.
        /// </summary>
        public static bool CompareArrays<T>(T[] a, T[] b)
        {
            // Also false when b is null, so two null arrays never compare equal; items use default
            // equality.
            return a != null && b != null && System.Linq.Enumerable.SequenceEqual(a, b);
        }

        /// <summary>
        /// Looks only one level into InnerException and replaces an out-of-memory error with a
        /// short fixed message.
        /// </summary>
        public static string GetHumanErrorMessage(Exception exception)
        {
            Exception e = exception;
            string message;
            if (e.InnerException != null)
                e = e.InnerException;

            if (e is System.OutOfMemoryException)
                message = "Out of memory.";            
            else
                message = e.Message;

            return message;
        }
   }
}
