/*
 * Holds the display and elevation settings for one map layer: its file name, where Z values come
 * from, offset, extrusion, scale, symbology, colour ramp and draped image. The constructor fills
 * every setting except the draped image name with a default, taking only the file name from the
 * given layer.
 */
namespace LordaTia
{
    public class LayerProperties
    {
        public string FileName
        {
            get;
            set;
        }

        public ZValues ZValues
        {
            get;
            set;
        }

        public float ZUserDefined
        {
            get;
            set;
        }

        public MeshLayer ZFromLayer
        {
            get;
            set;
        }

        public float ZOffset
        {
            get;
            set;
        }

        public bool Extrusion
        {
            get;
            set;
        }

        public float ExtrusionValue
        {
            get;
            set;
        }

        public float ZScale
        {
            get;
            set;
        }

        public Symbology Symbology
        {
            get;
            set;
        }

        public ColorRamp ColorRamp
        {
            get;
            set;
        }

        /// <summary>
        /// The constructor does not set this, so it stays null until assigned.
        /// </summary>
        public string DrapedImageFileName
        {
            get;
            set;
        }

        /// <summary>
        /// The constructor copies the layer's FileName once, so a later change to layer.FileName
        /// does not update FileName here.
        /// </summary>
        private BaseLayer layer;

        /// <summary>
        /// The layer must not be null, because its FileName is read at once and a null layer throws
        /// a NullReferenceException.
        /// </summary>
        public LayerProperties(BaseLayer layer) 
        {
            this.layer = layer;
            this.FileName = layer.FileName;
            this.ZValues = ZValues.FromShapeFile;
            this.ZUserDefined = 0.0f;
            this.ZFromLayer = null;
            this.ZOffset = 0.0f;
            this.Extrusion = false;
            this.ExtrusionValue = 0.0f;
            this.ZScale = 1.0f;
            this.Symbology = Symbology.Color;
            this.ColorRamp = null;
        }
    }
}
