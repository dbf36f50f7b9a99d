using System.Drawing;

namespace LordaTia
{
    /// <summary>
    /// A colour ramp shown as a strip: n classes of unit width with the gradient through the ramp's
    /// colours. Paint and ClassCount come from Symbology2.
    /// </summary>
    public class ColorRamp : Symbology2
    {
        public struct ColorRange
        {
            public Color Color;
            public float ValueFrom;
            public float ValueTo;
        }

        public ColorRamp(Color[] ramp, int classCount)
            : base(SymbologyType.Color, SymbologyClass.Classified, RampRangeDataType.Float)
        {
            rampColorsTemplate = ramp;
            rampColors.AddRange(Toolbox.CreateGradient(ramp, classCount));
            for (int i = 0; i < classCount; i++)
            {
                rampRangeFloat.Add(new RampRange<float>(i, i + 1, i));
            }
        }

        public ColorRange this[int index]
        {
            get
            {
                ColorRange range = new ColorRange();
                range.Color = rampColors[index];
                range.ValueFrom = rampRangeFloat[index].ValueFrom;
                range.ValueTo = rampRangeFloat[index].ValueTo;
                return range;
            }
        }
    }
}
