/*
 * A mesh layer with unique-value and database-attribute symbology turned off. It answers height
 * queries from a SurfacePartitioning built in Prepare, so Prepare must run before GetZValue.
 */
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;

namespace LordaTia
{
    public class TerrainLayer : MeshLayer
    {
        private SurfacePartitioning surfacePartitioning;

        public TerrainLayer()
            : base(true, false)
        {
            capabilities.SymbologyCapabilities.SupportsUniqueValues = false;
            capabilities.SymbologyCapabilities.SupportsDbAttributes = false;
        }

        public override void Prepare()
        {
 	        base.Prepare();

            this.surfacePartitioning = new SurfacePartitioning(this);
        }

        public override bool GetZValue(float x, float y, out float z)
        {
            Vector3 v = surfacePartitioning.FindClosesPoint(x, y);

            // A Z of exactly zero is treated as no hit and falls back to the base lookup, so a
            // real height of zero does too.
            z = v.Z;
            if (z != 0f)
                return true;
            else
                return base.GetZValue(x, y, out z);
        }

    }
}
