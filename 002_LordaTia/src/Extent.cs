using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.DirectX;

namespace LordaTia
{
    /// <summary>
    /// Bounding box of a layer's vertices. An empty extent is all zeros; the first vertex sets
    /// every bound, and SetZRange moves the Z bounds after the heights change.
    /// </summary>
    public class Extent
    {
        private bool isEmpty = true;

        public float MinX { get; private set; }
        public float MinY { get; private set; }
        public float MinZ { get; private set; }
        public float MaxX { get; private set; }
        public float MaxY { get; private set; }
        public float MaxZ { get; private set; }

        public float DeltaX
        {
            get { return MaxX - MinX; }
        }

        public float DeltaY
        {
            get { return MaxY - MinY; }
        }

        public float DeltaZ
        {
            get { return MaxZ - MinZ; }
        }

        public void Add(Vector3 v)
        {
            if (isEmpty)
            {
                MinX = MaxX = v.X;
                MinY = MaxY = v.Y;
                MinZ = MaxZ = v.Z;
                isEmpty = false;
                return;
            }
            MinX = Math.Min(MinX, v.X);
            MinY = Math.Min(MinY, v.Y);
            MinZ = Math.Min(MinZ, v.Z);
            MaxX = Math.Max(MaxX, v.X);
            MaxY = Math.Max(MaxY, v.Y);
            MaxZ = Math.Max(MaxZ, v.Z);
        }

        /// <summary>
        /// Sets the Z bounds to the range of heights; no heights leave them as they are.
        /// </summary>
        public void SetZRange(IEnumerable<float> heights)
        {
            if (!heights.Any())
                return;
            MinZ = heights.Min();
            MaxZ = heights.Max();
        }

        /// <summary>
        /// Raises the lower Z bound to minZ; the upper bound is kept at least as high.
        /// </summary>
        public void SetMinZ(float minZ)
        {
            MinZ = Math.Max(MinZ, minZ);
            MaxZ = Math.Max(MaxZ, MinZ);
        }
    }
}
