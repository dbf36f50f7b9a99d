/*
 * Maps a height to a color by splitting a Z range into equal bands, each StepColor holding one
 * band's bounds and color. The constructors only create the bands and their colors: either a
 * light-to-dark gradient of one base color, or a copy of another instance's colors. ApplyZ must
 * then set the bounds before GetColorForZ is useful, and the layer copy constructor does this from
 * the layer's extent.
 */
using System;
using System.Drawing;

namespace LordaTia
{
    public class TerrainColors
    {
        public class StepColor
        {
            public float FromZ;
            public float ToZ;
            public Color Color;
        }

        public enum TerrainColorType
        {
            OneColor,
            TwoColors,
            Ramps
        }

        private int steps;
        private StepColor[] stepColors;
        private float zInc;
        private float minZ;
        private float maxZ;

        public StepColor this[int index]
        {
            get { return stepColors[index]; }
        }
        
        public Color ColorBase { get; set; }
        public TerrainColorType Type { get; set; }
        public int Count { get { return stepColors.Length; } }

        /// <summary>
        /// The band objects are new rather than shared with the source, and their bounds stay zero
        /// until ApplyZ runs.
        /// </summary>
        public TerrainColors(TerrainColors fromTerrainsColors)
            : this(fromTerrainsColors.Count)
        {
            Type = fromTerrainsColors.Type;
            ColorBase = fromTerrainsColors.ColorBase;
            for (int i = 0; i < Count; ++i)
            {
                this[i].Color = fromTerrainsColors[i].Color;                
            }
        }

        public TerrainColors(TerrainColors fromTerrainsColors, BaseLayer forLayer)
            : this(fromTerrainsColors)
        {
            ApplyZ(forLayer.Extent.MinZ, forLayer.Extent.MaxZ);
        }

        public TerrainColors(int numSteps)
        {
            steps = numSteps;
            stepColors = new StepColor[numSteps];
            for (int i = 0; i < numSteps; ++i)
            {
                stepColors[i] = new StepColor();
            }
        }

        public TerrainColors(int numSteps, Color baseColor)
            : this(numSteps)
        {
            // Index 0 gets the lightest shade, so after ApplyZ low heights are light and high
            // heights dark.
            Color[] colors = Toolbox.CreateGradient(baseColor, steps);
            for (int i = 0; i < steps; ++i)
            {
                stepColors[i].Color = colors[i];
            }

            Type = TerrainColorType.OneColor;
            ColorBase = baseColor;
        }

        /// <summary>
        /// Walks down from the middle band while ToZ is at least Z, then up from the middle while
        /// FromZ is below Z, keeping the last color visited. With 4 bands over 0..100, Z = 50 gives
        /// band 1 and Z = 80 gives band 3; out-of-range heights clamp to the first or last band.
        /// </summary>
        public Color GetColorForZ(float Z)
        {
            Color c = Color.Black;
            int i = steps / 2;
            while (i >= 0 && stepColors[i].ToZ >= Z)
            {
                c = stepColors[i].Color;                    
                i--;
            }

            i = steps/2;           
            while( i < steps && stepColors[i].FromZ < Z )
            {
                c = stepColors[i].Color;
                i++;
            }

            return c;
        }

        public int GetColorForZArgb(float Z)
        {
            return GetColorForZ(Z).ToArgb();
        }

        public void ApplyZ(float minZ, float maxZ)
        {
            this.minZ   = minZ;
            this.maxZ   = maxZ;

            // A flat range keeps only band 0, with zero width, which every Z then maps to. Steps
            // stays 1 for later ApplyZ calls on this instance.
            if (minZ == maxZ) { steps = 1; }

            zInc = (maxZ - minZ) / steps;
            for (int i = 0; i < steps; ++i)
            {
                stepColors[i].FromZ = minZ + i * zInc;
                stepColors[i].ToZ = minZ + (i + 1) * zInc;                
            }
        }
    }
}
