/*
 * Describes how a layer is drawn: a symbology kind (colour, texture or point marker), a class
 * mode, and the data type of its value ranges, plus per-class lists of ranges, colours, bitmaps,
 * markers and line widths that share one class index. The static factories build symbologies over
 * a layer's Z extent. GetSymbolForData maps a data value to a class index, Paint draws a legend
 * strip, and Clone and CreateEnhancedTextureSymbology derive new instances. SerializeToString
 * writes XML that CreateFromXML reads back in the same element order, while CreateFromXML_10 reads
 * a flat sequence of color, texture or pointMarkerIndex elements.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

namespace LordaTia
{
    public class Symbology2 : IDisposable
    {
        public static readonly string FieldNameElevation = "Elevation";

        private SymbologyType type;
        private SymbologyClass symClass;
        private RampRangeDataType rampRangeDataType;

        /// <summary>
        /// Only the list matching the range data type passed to the constructor is created; the
        /// other two stay null, so code must switch on RangeDataType before touching them.
        /// </summary>
        public List<RampRange<int>> rampRangeInt;
        public List<RampRange<float>> rampRangeFloat;
        public List<RampRange<string>> rampRangeString;

        /// <summary>
        /// These are the gradient stops the colours were built from; when built by
        /// CreateSurfaceSymbology, it need not have one entry per class.
        /// </summary>
        public Color[] rampColorsTemplate;
        /// <summary>
        /// Holds one colour per class, read by class index in Paint alongside the range list.
        /// </summary>
        public List<Color> rampColors;

        /// <summary>
        /// Bitmaps and their source file names are parallel lists; the bitmaps are owned by this
        /// instance and released in Dispose.
        /// </summary>
        public List<Bitmap> rampBitmaps;
        public List<string> rampBitmapFileNames;

        /// <summary>
        /// Marker indices and marker sizes are parallel lists, with one pair per class.
        /// </summary>
        public List<int> rampPointMarkers;
        public List<int> rampPointMarkerSizes;

        /// <summary>
        /// The factories fill this only for LineLayer2 layers, with a width of 1 per class;
        /// serialization writes it only when it is non-empty.
        /// </summary>
        public List<int> rampLineWidths;

        #region Properties

        public SymbologyType Type
        {
            get { return type; }
        }

        public SymbologyClass Class
        {
            get { return symClass; }
        }

        public RampRangeDataType RangeDataType
        {
            get { return rampRangeDataType; }
        }

        public string FieldName { get; set; }

        /// <summary>
        /// Counts the range list of the active data type, so this is the class count used by Paint,
        /// serialization and the resampling code; it returns -1 for any other data type.
        /// </summary>
        public int ClassCount
        {
            get
            {
                switch (RangeDataType)
                {
                    case RampRangeDataType.Float:
                        return rampRangeFloat.Count;
                    case RampRangeDataType.Int:
                        return rampRangeInt.Count;
                    case RampRangeDataType.String:
                        return rampRangeString.Count;
                    default:
                        return -1;
                }
            }
        }

        public SymbologyTextueTileLevel TextureTileLevel { get; set; }

        #endregion

        /// <summary>
        /// Create a new Symbology2 class instance of the specified type and
        /// with the specified class type.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="symClass"></param>
        /// <param name="rangeDataType"></param>
        public Symbology2(SymbologyType type, SymbologyClass symClass, RampRangeDataType rangeDataType)
        {
            this.type = type;
            this.symClass = symClass;
            this.rampRangeDataType = rangeDataType;

            // Lists for the other kinds stay null, and only texture symbologies get a
            // TextureTileLevel here.
            switch (Type)
            {
                case SymbologyType.Color:
                    rampColors = new List<Color>();
                    break;
                case SymbologyType.Texture:
                    rampBitmaps = new List<Bitmap>();
                    rampBitmapFileNames = new List<string>();
                    this.TextureTileLevel =  SymbologyTextueTileLevel.Fine;
                    break;
                case SymbologyType.PointMarker:
                    rampPointMarkers = new List<int>();
                    rampPointMarkerSizes = new List<int>();
                    break;
            }

            switch (RangeDataType)
            {
                case RampRangeDataType.Float:
                    rampRangeFloat = new List<RampRange<float>>();
                    break;
                case RampRangeDataType.Int:
                    rampRangeInt = new List<RampRange<int>>();
                    break;
                case RampRangeDataType.String:
                    rampRangeString = new List<RampRange<string>>();
                    break;
            }

            // This list is created for every kind, so callers can add line widths without a null
            // check.
            rampLineWidths = new List<int>();
        }

        /// <summary>
        /// This function returns a clone of this symbol class instance.
        /// Clone returns is a deep clone of this class instance.
        /// </summary>
        /// <returns></returns>
        public Symbology2 Clone()
        {
            //Create the cloned result.
            Symbology2 result = new Symbology2(this.type, this.symClass, this.rampRangeDataType);
            // The new instance already has empty lists for the same kind and data type from its
            // constructor, so the steps below only fill them.
            result.FieldName = FieldName;

            //Clone the symbology based on the specificed type
            switch (this.Type)
            {
                case SymbologyType.Color:
                    // Color is a struct, so AddRange copies the colours themselves; the template
                    // array is cloned rather than shared.
                    result.rampColors.AddRange(rampColors);
                    if (rampColorsTemplate != null)
                    {
                        result.rampColorsTemplate = (Color[])rampColorsTemplate.Clone();
                    }
                    break;
                case SymbologyType.Texture:
                    result.rampBitmaps = new List<Bitmap>();
                    foreach (var image in this.rampBitmaps)
                    {
                        // Each bitmap is cloned, so the copy owns its own images and disposing
                        // either instance leaves the other's bitmaps usable.
                        result.rampBitmaps.Add((Bitmap)image.Clone());
                    }
                    result.rampBitmapFileNames.AddRange(this.rampBitmapFileNames);
                    result.TextureTileLevel = this.TextureTileLevel;
                    break;
                case SymbologyType.PointMarker:
                    result.rampPointMarkers.AddRange(this.rampPointMarkers);
                    result.rampPointMarkerSizes.AddRange(this.rampPointMarkerSizes);
                    break;
            }

            switch (this.RangeDataType)
            {
                case RampRangeDataType.Float:
                    result.rampRangeFloat.AddRange(rampRangeFloat);
                    break;
                case RampRangeDataType.Int:
                    result.rampRangeInt.AddRange(rampRangeInt);
                    break;
                case RampRangeDataType.String:
                    result.rampRangeString.AddRange(rampRangeString);
                    break;
            }

            result.rampLineWidths.AddRange(this.rampLineWidths);

            return result;
        }

        #region Create symbology helper functions

        /// <summary>
        /// This function creates the surface symbology based on the specified color 
        /// template and the number of classes.  A gradient is created between the 
        /// color stops that are specified in the color template.  The gradient has
        /// enough colors to all all of the specified classes in the desired gradient.
        /// Each color in the template does not nessarily specify a class to be
        /// created.
        /// 
        /// ColorTemplate specifies the color stops in the gradient.
        /// NumClasses specifies the number of ranges to be created between the min
        /// and max Z values on the surface.
        /// </summary>
        /// <param name="colorTemplate"></param>
        /// <param name="numClasses"></param>
        /// <returns></returns>
        public static Symbology2 CreateSurfaceSymbology(Color[] colorTemplate, int numClasses, BaseLayer surface)
        {
            Symbology2 result = new Symbology2(SymbologyType.Color, SymbologyClass.Classified, RampRangeDataType.Float);
            // Colours come from the gradient over the template stops; the template is kept so the
            // stops can be serialized as well.
            result.rampColors.AddRange(Toolbox.CreateGradient(colorTemplate, numClasses));
            result.rampColorsTemplate = (Color[])colorTemplate.Clone();
            result.FieldName = FieldNameElevation;

            //Calculate the delta for the class ranges
            float delta = (surface.Extent.MaxZ - surface.Extent.MinZ) / numClasses;
            // The ranges split MinZ..MaxZ into numClasses equal parts, and adjoining ranges share
            // a bound. MinZ 100, MaxZ 200 and 4 classes give a delta of 25 and the ranges 100-125,
            // 125-150, 150-175 and 175-200, with indices 0 to 3.
            for (int i = 0; i < numClasses; i++)
            {
                result.rampRangeFloat.Add(new RampRange<float>(
                                            surface.Extent.MinZ + i * delta,
                                            surface.Extent.MinZ + (i + 1) * delta, i));
                // Line layers get one width of 1 per class, so rampLineWidths stays in step with
                // the ranges for serialization, which writes ClassCount widths.
                if (surface is LineLayer2)
                {
                    result.rampLineWidths.Add(1);
                }
            }
            return result;
        }

       

        /// <summary>
        /// This function creates a single color symbology for the surface
        /// </summary>
        /// <param name="color"></param>
        /// <returns></returns>
        public static Symbology2 CreateSingleColorSymbology(Color color, BaseLayer surface)
        {
            Symbology2 result = new Symbology2(SymbologyType.Color, SymbologyClass.Single, RampRangeDataType.Float);
            result.rampColors.Add(color);
            result.rampColorsTemplate = new Color[] { color };
            result.FieldName = FieldNameElevation;
            // A single range spans the whole Z extent with class index 0, so every elevation in
            // the layer maps to the one colour.
            result.rampRangeFloat.Add(new RampRange<float>(surface.Extent.MinZ, surface.Extent.MaxZ, 0));
            if (surface is LineLayer2)
            {
                result.rampLineWidths.Add(1);
            }
            return result;
        }

        public static Symbology2 CreateSinglePointMarkerSymbology(int pointMarkerIndex, BaseLayer surface)
        {
            Symbology2 result = new Symbology2(SymbologyType.PointMarker, SymbologyClass.Single, RampRangeDataType.Float);
            result.FieldName = FieldNameElevation;
            result.rampPointMarkers.Add(pointMarkerIndex);
            // The size starts at Settings.PointMarkerDefaultSize; CreateFromXML_10 overwrites it
            // after calling this factory.
            result.rampPointMarkerSizes.Add(Settings.PointMarkerDefaultSize);
            result.rampRangeFloat.Add(new RampRange<float>(surface.Extent.MinZ, surface.Extent.MaxZ, 0));
            if (surface is LineLayer2)
            {
                result.rampLineWidths.Add(1);
            }
            return result;
        }

        #endregion
        /// <summary>
        /// Draws a legend strip of width by height pixels, with one filled rectangle per class from
        /// left to right in class order. Rectangles are proportional to each range's span when the
        /// ranges cover a non-zero span, and of equal width otherwise.
        /// </summary>
        public Bitmap Paint(int width, int height)
        {
            Bitmap bmp = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);

            // Only colour symbologies are drawn; for other kinds the new bitmap is returned
            // without any painting.
            if (type != SymbologyType.Color)
            {
                return bmp;
            }

            Graphics graphics = Graphics.FromImage(bmp);
            
            // This is the equal-width fallback, with one extra pixel so integer division leaves no
            // gap. Width 100 and 3 classes give w = 34 and rectangles at 0, 34 and 68, with the
            // last one clipped at the bitmap edge.
            int w = (width / ClassCount) + 1;
            int x; 
            float dx, ex, full;

            if(RangeDataType == RampRangeDataType.Float)
            {
                // The total span runs from the first range's start to the last range's end, which
                // expects the ranges in ascending order. String ranges have no numeric span and
                // get 0.
                full = rampRangeFloat[ClassCount - 1].ValueTo - rampRangeFloat[0].ValueFrom;
            }
            else if(RangeDataType == RampRangeDataType.Int)
            {
                full = Convert.ToSingle(rampRangeInt[ClassCount - 1].ValueTo - rampRangeInt[0].ValueFrom);
            }
            else
            {
                full = 0;
            }

            // Unique-value classes are drawn as equal stripes even for numeric ranges, because
            // forcing full to 0 selects the equal-width branch.
            if (Class == SymbologyClass.UniqueValues)
            {
                full = 0f;
            }

            if (Type == SymbologyType.Texture)
            {
                graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            }
            //Paint each class as a simple rectangle in the image...
            for (int i = 0; i < ClassCount; i++)
            {
                SolidBrush brush;

                switch (Type)
                {
                    default:
                        brush = new SolidBrush(rampColors[i]);

                        // The 0.001 threshold guards the divisions by full in this branch.
                        if (Math.Abs(full) > 0.001f)
                        {
                            //Get the min/max delta for the class (before we normalize it)
                            if (RangeDataType == RampRangeDataType.Float)
                            {
                                // dx is this class's offset from the first range's start and ex is
                                // its own span; both are scaled by width / full, and the width
                                // gets one extra pixel. Ranges 0-10 and 10-40 at width 100 give
                                // full = 40, so class 1 gets x = 100 * 10 / 40 = 25 and w = 100 *
                                // 30 / 40 + 1 = 76.
                                dx = rampRangeFloat[i].ValueFrom - rampRangeFloat[0].ValueFrom;
                                ex = rampRangeFloat[i].ValueTo - rampRangeFloat[i].ValueFrom;
                            }
                            else
                            {
                                dx = Convert.ToSingle(rampRangeInt[i].ValueFrom - rampRangeInt[0].ValueFrom);
                                ex = Convert.ToSingle(rampRangeInt[i].ValueTo - rampRangeInt[i].ValueFrom);
                            }

                            //Then normalize the ranges and convert to int
                            x = Convert.ToInt32((width) * dx / full);
                            w = Convert.ToInt32(((width) * (((ex) / full)))) + 1;
                        }
                        else
                        {
                            x = w * i;
                        }
                        graphics.FillRectangle(brush, x, 0, w, height);
                        // Brushes and the Graphics wrap GDI+ resources, so each is disposed as
                        // soon as drawing with it is done.
                        brush.Dispose();
                        break;
                }
            }
            

            graphics.Dispose();
            return bmp;
        }

        /// <summary>
        /// Releases only the bitmaps and empties their list; file names and all other lists are
        /// left as they are, so a disposed texture symbology still reports its class count and file
        /// names.
        /// </summary>
        public void Dispose()
        {
            if (this.rampBitmaps != null)
            {
                foreach (Bitmap b in this.rampBitmaps)
                {
                    if (b != null)
                    {
                        b.Dispose();
                    }
                }
                rampBitmaps.Clear();
            }
        }

        /// <summary>
        /// Returns the ramp for a given data value.  For instance,
        /// if you want to determine which color stop an elevation value
        /// would be used, you call this method.
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public int GetSymbolForData(object data)
        {
            // -1 is returned when no range matches or when the data type is none of the three.
            int index = -1;
            switch (rampRangeDataType)
            {
                case RampRangeDataType.Int:
                    // Both bounds are inclusive and FindIndex returns the first match, so a value
                    // on a shared bound goes to the lower class: with ranges 100-125 and 125-150,
                    // a value of 125 gives index 0.
                    index = rampRangeInt.FindIndex(v => v.ValueFrom <= Convert.ToInt32(data) && !(v.ValueTo < Convert.ToInt32(data)));
                    break;
                case RampRangeDataType.Float:
                    // Bounds and data are compared after Toolbox.FloatToInt, the same conversion
                    // SerializeToString applies to the stored bounds.
                    index = rampRangeFloat.FindIndex(v => Toolbox.FloatToInt(v.ValueFrom) <= Toolbox.FloatToInt(Convert.ToSingle(data)) && 
                        !(Toolbox.FloatToInt(v.ValueTo) < Toolbox.FloatToInt(Convert.ToSingle(data))));
                    break;
                case RampRangeDataType.String:
                    // String ranges match exactly on ValueFrom; ValueTo is not consulted.
                    index = rampRangeString.FindIndex(v => v.ValueFrom == data.ToString());
                    break;
            }
            return index;
        }

        

        /// <summary>
        /// This function will resample the current symbol and will create
        /// a symbol where the series between breaks is resampled to create
        /// a continuous series of interpolated colors and symbols.  Note
        /// that the number of classes will change after you resample.
        /// 
        /// This would be useful if you wanted to resample the surface symbols and
        /// then use floating point math shaders to blend the colors in the base surface
        /// layer to create a smooth surface without the overhead of having to draw more
        /// polygons.
        /// </summary>
        /// <returns></returns>
        public Symbology2 CreateEnhancedTextureSymbology()
        {
            // The result takes this instance's range data type, but the code reads and writes
            // rampRangeFloat on both instances. So this needs a Float data type and filled
            // rampBitmaps: a texture symbology with at least one class.
            Symbology2 result = new Symbology2(SymbologyType.Texture, SymbologyClass.Classified, this.rampRangeDataType);
            result.FieldName = this.FieldName;
            int sampleCount = 4;
            // The first class is copied unchanged; every later class i adds interpolated images
            // between bitmaps i - 1 and i and splits range i into five pieces.
            result.rampRangeFloat.Add(this.rampRangeFloat[0]);
            result.rampBitmaps.Add((Bitmap)rampBitmaps[0].Clone());
            // Every class after the first contributes sampleCount + 1 ranges, so n classes become
            // 1 + 5 * (n - 1) ranges; with 3 classes, that is 11.
            for(int i = 1; i < ClassCount; i++)
            {
                //Add a series of resampled ramp images...
                result.rampBitmaps.AddRange(
                            Toolbox.CreateImageGradient(this.rampBitmaps[i - 1], this.rampBitmaps[i], sampleCount + 1));

                //Add a series of resampled ramp ranges...
                float from = rampRangeFloat[i].ValueFrom;
                float to = rampRangeFloat[i].ValueTo;
                // The first 20% of the range is split into sampleCount equal pieces and the rest
                // forms one last piece. From 100 to 200, this gives delta = (100 * 0.2) / 4 = 5
                // and the ranges 100-105, 105-110, 110-115, 115-120 and 120-200, all keeping the
                // original class Index.
                float delta = ((to - from) * 0.20f) / sampleCount;
                for (int j = 0; j < sampleCount; j++)
                {
                    result.rampRangeFloat.Add(new RampRange<float>(
                        from + delta * j, from + delta * (j + 1), rampRangeFloat[i].Index));
                }
                result.rampRangeFloat.Add(new RampRange<float>(from + delta * sampleCount, to, rampRangeFloat[i].Index));
            }

            return result;
        }

        /// <summary>
        /// Writes the symbology as indented XML in a fixed element order: type, class, dataType,
        /// fieldName, rampRange, the kind-specific block, then lineWidths. CreateFromXML reads
        /// these elements by position, so the order here and there must change together.
        /// </summary>
        public string SerializeToString()
        {
            StringWriter sw = new StringWriter();
            System.Xml.XmlTextWriter writer = new System.Xml.XmlTextWriter(sw);

            //Format the XML so it is readable.
            writer.Formatting = System.Xml.Formatting.Indented;

            //Start the XML document
            writer.WriteStartElement(XMLTagNames.Root);

            //Write out the symbology specification
            writer.WriteElementString(XMLTagNames.Type, type.ToString());
            writer.WriteElementString(XMLTagNames.Class, symClass.ToString());
            writer.WriteElementString(XMLTagNames.DataType, rampRangeDataType.ToString());
            writer.WriteElementString(XMLTagNames.FieldName, FieldName.ToString());

            //Write out the ramp ranges of the symbology
            writer.WriteStartElement(XMLTagNames.rampRange);
            // The count attribute tells CreateFromXML how many range items to read.
            writer.WriteAttributeString(XMLTagNames.rampCount, ClassCount.ToString());
            for (int i = 0; i < ClassCount; i++)
            {
                string from = "", to = "", index="";
                switch (RangeDataType)
                {
                    case RampRangeDataType.Float:
                        // Float bounds are stored as the integers from Toolbox.FloatToInt;
                        // CreateFromXML turns them back with Toolbox.IntToFloat on a parsed long.
                        from = Toolbox.FloatToInt(rampRangeFloat[i].ValueFrom).ToString();
                        to = Toolbox.FloatToInt(rampRangeFloat[i].ValueTo).ToString();
                        index = rampRangeFloat[i].Index.ToString();
                        break;
                    case RampRangeDataType.Int:
                        from = rampRangeInt[i].ValueFrom.ToString();
                        to = rampRangeInt[i].ValueTo.ToString();
                        index = rampRangeInt[i].Index.ToString(); 
                        break;
                    case RampRangeDataType.String:
                        from = rampRangeString[i].ValueFrom;
                        to = rampRangeString[i].ValueTo;
                        index = rampRangeString[i].Index.ToString(); 
                        break;
                }

                writer.WriteStartElement(XMLTagNames.rampRangeItem);
                writer.WriteAttributeString(XMLTagNames.rampRangeAttrFrom, from);
                writer.WriteAttributeString(XMLTagNames.rampRangeAttrTo, to);
                writer.WriteAttributeString(XMLTagNames.rampRangeAttrIndex, index);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();

            //Next, write out each item in the ramp range
            switch (Type)
            {
                case SymbologyType.Color:
                    // The template block is optional and comes before rampColors; CreateFromXML
                    // detects it by the element name.
                    if (this.rampColorsTemplate != null)
                    {
                        writer.WriteStartElement(XMLTagNames.rampColorsTemplate);
                        writer.WriteAttributeString(XMLTagNames.rampCount, rampColorsTemplate.Length.ToString());
                        foreach (Color clr in this.rampColorsTemplate)
                        {
                            // Colours are stored as their signed 32-bit ARGB value, which
                            // Color.FromArgb restores when reading.
                            writer.WriteElementString(XMLTagNames.rampColorsTemplateItem,
                               clr.ToArgb().ToString());
                        }
                        writer.WriteEndElement();
                    }
                    writer.WriteStartElement(XMLTagNames.rampColors);
                    // This count is the colour list's own length, not ClassCount.
                    writer.WriteAttributeString(XMLTagNames.rampCount, rampColors.Count.ToString());
                    foreach (Color clr in this.rampColors)
                    {
                        writer.WriteElementString(XMLTagNames.rampColorsItem, clr.ToArgb().ToString());
                    }
                    writer.WriteEndElement();
                    break;
                case SymbologyType.Texture:
                    // Texture file names are written only when the first one is set, and
                    // ClassCount names are written, so there must be at least one file name per
                    // class.
                    if (this.rampBitmapFileNames.Count > 0 && rampBitmapFileNames[0] != null)
                    {
                        writer.WriteStartElement(XMLTagNames.rampBitmaps);
                        writer.WriteAttributeString(XMLTagNames.rampCount, this.ClassCount.ToString());
                        for (int i = 0; i < this.ClassCount; i++)
                        {
                            writer.WriteElementString(XMLTagNames.rampBitmapsItem, this.rampBitmapFileNames[i]);
                        }
                        writer.WriteEndElement();
                    }
                    break;
                case SymbologyType.PointMarker:
                    writer.WriteStartElement(XMLTagNames.rampPointMarkers);
                    writer.WriteAttributeString(XMLTagNames.rampCount, this.ClassCount.ToString());
                    // One marker element is written per class, with index and size as attributes,
                    // so both marker lists need at least ClassCount entries.
                    for (int i = 0; i < this.ClassCount; i++)
                    {
                        writer.WriteStartElement(XMLTagNames.rampPointMarkersItem);
                        writer.WriteAttributeString(XMLTagNames.rampPointMarkersItemAttrIndex, rampPointMarkers[i].ToString());
                        writer.WriteAttributeString(XMLTagNames.rampPointMarkersItemAttrSize, rampPointMarkerSizes[i].ToString());
                        writer.WriteEndElement();
                    }
                    writer.WriteEndElement();
                    break;
            }
            // Line widths are written only when present, again ClassCount of them.
            if (this.rampLineWidths.Count > 0)
            {
                writer.WriteStartElement(XMLTagNames.rampLineWidths);
                writer.WriteAttributeString(XMLTagNames.rampCount, this.ClassCount.ToString());
                for (int i = 0; i < this.ClassCount; i++)
                {
                    writer.WriteElementString(XMLTagNames.rampLineWidthItem, this.rampLineWidths[i].ToString());
                }
                writer.WriteEndElement();
            }
            //End the XML document
            writer.WriteEndElement();
            // Closing the writer flushes the XML into the StringWriter before its text is taken.
            writer.Close();

            return sw.ToString();
        }

        /// <summary>
        /// These are the element and attribute names of the XML format shared by SerializeToString
        /// and CreateFromXML; changing a value makes XML written with the old name unreadable by
        /// CreateFromXML.
        /// </summary>
        public class XMLTagNames
        {
            public static readonly string Root = "symbology";
            public static readonly string Type = "type";
            public static readonly string Class = "class";
            public static readonly string DataType = "dataType";
            public static readonly string FieldName = "fieldName";
            public static readonly string ClassCount = "classCount";

            public static readonly string rampRange = "rampRange";
            public static readonly string rampRangeItem = "range";
            public static readonly string rampRangeAttrFrom = "from";
            public static readonly string rampRangeAttrTo = "to";
            public static readonly string rampRangeAttrIndex = "index";

            public static readonly string rampColors = "rampColors";
            public static readonly string rampColorsItem = "color";

            public static readonly string rampColorsTemplate = "rampColorsTemplate";
            /// <summary>
            /// Shares the "color" tag with rampColorsItem.
            /// </summary>
            public static readonly string rampColorsTemplateItem = "color";

            public static readonly string rampBitmaps = "rampBitmaps";
            public static readonly string rampBitmapsItem = "bitmap";

            public static readonly string rampPointMarkers = "rampMarkers";
            public static readonly string rampPointMarkersItem = "marker";
            public static readonly string rampPointMarkersItemAttrIndex = "index";
            public static readonly string rampPointMarkersItemAttrSize = "size";

            /// <summary>
            /// This is the count attribute carried by every list element.
            /// </summary>
            public static readonly string rampCount = "count";

            public static readonly string rampLineWidths = "lineWidths";
            public static readonly string rampLineWidthItem = "item";
        }

        /// <summary>
        /// This function deserializes the symbology XML string and creates
        /// the symbology instance.
        /// </summary>
        /// <param name="xml"></param>
        /// <returns></returns>
        public static Symbology2 CreateFromXML(string xml)
        {
            //Determine the symbology type
            SymbologyType type;
            SymbologyClass symbologyClass;
            RampRangeDataType rangeDataType;

            StringReader sr = new StringReader(xml);
            System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(sr);
            // Setting XmlResolver to null stops the reader from resolving external resources such
            // as DTDs.
            reader.XmlResolver = null;
            // The four header elements are read in exactly the order SerializeToString writes
            // them; ReadElementString throws if a name differs or an element is missing.
            reader.ReadStartElement(XMLTagNames.Root);
            string symType = reader.ReadElementString(XMLTagNames.Type);
            string symClass = reader.ReadElementString(XMLTagNames.Class);
            string symDataType = reader.ReadElementString(XMLTagNames.DataType);
            string fieldName = reader.ReadElementString(XMLTagNames.FieldName);
            
            // The text is matched against the enum names as ToString gives them and anything else
            // throws, so renaming an enum member makes stored XML unreadable.
            if (symType == SymbologyType.Color.ToString())
            {
                type = SymbologyType.Color;
            }
            else if (symType == SymbologyType.Texture.ToString())
            {
                type = SymbologyType.Texture;
            }
            else if (symType == SymbologyType.PointMarker.ToString())
            {
                type = SymbologyType.PointMarker;
            }
            else
            {
                throw new Exception("Symbology format is not valid!  Type is missing or incorrect: " + symType);
            }
            
            if (symClass == SymbologyClass.Classified.ToString())
            {
                symbologyClass = SymbologyClass.Classified;
            }
            else if (symClass == SymbologyClass.Single.ToString())
            {
                symbologyClass = SymbologyClass.Single;
            }
            else if (symClass == SymbologyClass.UniqueValues.ToString())
            {
                symbologyClass = SymbologyClass.UniqueValues;
            }
            else
            {
                throw new Exception("Symbology format is not valid!  Type is missing or incorrect: " + symClass);
            }

            if (symDataType == RampRangeDataType.Float.ToString())
            {
                rangeDataType = RampRangeDataType.Float;
            }
            else if (symDataType == RampRangeDataType.Int.ToString())
            {
                rangeDataType = RampRangeDataType.Int;
            }
            else if (symDataType == RampRangeDataType.String.ToString())
            {
                rangeDataType = RampRangeDataType.String;
            }
            else
            {
                throw new Exception("Symbology format is not valid!  Type is missing or incorrect: " + symDataType);
            }
            //Now start reading the ramp range elements...
            int count;
            Symbology2 result = new Symbology2(type, symbologyClass, rangeDataType);
            result.FieldName = fieldName;
            reader.ReadToFollowing(XMLTagNames.rampRange);
            // The count attribute is read while the reader is still on the rampRange start tag,
            // since ReadStartElement moves past it.
            count = int.Parse(reader.GetAttribute(XMLTagNames.rampCount));
            reader.ReadStartElement(XMLTagNames.rampRange);
            for (int i = 0; i < count; i++)
            {
                // Range items are empty elements carrying only attributes, so each is located with
                // ReadToFollowing and read with GetAttribute.
                reader.ReadToFollowing(XMLTagNames.rampRangeItem);
                string fromString = "", toString = "", indexString="";
                fromString = reader.GetAttribute(XMLTagNames.rampRangeAttrFrom);
                toString = reader.GetAttribute(XMLTagNames.rampRangeAttrTo);
                indexString = reader.GetAttribute(XMLTagNames.rampRangeAttrIndex);
                switch (rangeDataType)
                {
                    case RampRangeDataType.Float:
                        // Float bounds are parsed as long and passed to Toolbox.IntToFloat,
                        // pairing with the FloatToInt used when writing.
                        result.rampRangeFloat.Add(new RampRange<float>(
                                Toolbox.IntToFloat(long.Parse(fromString)),
                                Toolbox.IntToFloat(long.Parse(toString)),
                                int.Parse(indexString)));
                        break;
                    case RampRangeDataType.Int:
                        result.rampRangeInt.Add(new RampRange<int>(int.Parse(fromString),
                                    int.Parse(toString),
                                    int.Parse(indexString)));
                        break;
                    case RampRangeDataType.String:
                        result.rampRangeString.Add(new RampRange<string>(fromString,
                                   toString,
                                   int.Parse(indexString)));
                        break;
                }
            }
            // Read steps off the last self-closed item, and ReadEndElement, which skips whitespace
            // first, consumes the closing rampRange tag, leaving the reader before the
            // kind-specific block.
            reader.Read();
            reader.ReadEndElement();

            //Now read each item in the ramp range and create the symbol
            switch (result.Type)
            {
                case SymbologyType.Color:
                    // Read moves on to the next node, which is either the optional template or
                    // rampColors itself; the Name check tells which.
                    reader.Read();
                    if (reader.Name == XMLTagNames.rampColorsTemplate)
                    {
                        count = int.Parse(reader.GetAttribute(XMLTagNames.rampCount));
                        result.rampColorsTemplate = new Color[count];
                        reader.ReadStartElement(XMLTagNames.rampColorsTemplate);
                        for (int i = 0; i < count; i++)
                        {
                            result.rampColorsTemplate[i] = Color.FromArgb(
                                    int.Parse(reader.ReadElementString(XMLTagNames.rampColorsTemplateItem)));
                        }
                        reader.ReadEndElement();
                        // After the template, ReadToFollowing puts the reader on the rampColors
                        // start tag, so both paths reach the count below in the same position.
                        reader.ReadToFollowing(XMLTagNames.rampColors);
                    }
                    count = int.Parse(reader.GetAttribute(XMLTagNames.rampCount));
                    reader.ReadStartElement(XMLTagNames.rampColors);
                    for (int i = 0; i < count; i++)
                    {
                        result.rampColors.Add(
                                Color.FromArgb(
                                    int.Parse(reader.ReadElementString(XMLTagNames.rampColorsItem))));
                    }
                    reader.ReadEndElement();
                    break;
                case SymbologyType.Texture:
                    // The bitmaps element is optional, as SerializeToString writes it only when
                    // there are file names.
                    if (!reader.ReadToFollowing(XMLTagNames.rampBitmaps))
                    {
                        // A false ReadToFollowing leaves the reader at the end of input, so the
                        // line-width step below also finds nothing.
                        break;
                    }
                    count = int.Parse(reader.GetAttribute(XMLTagNames.rampCount));
                    reader.ReadStartElement(XMLTagNames.rampBitmaps);
                    for (int i = 0; i < count; i++)
                    {
                        string file = reader.ReadElementString(XMLTagNames.rampBitmapsItem);
                        result.rampBitmapFileNames.Add(file);
                        // Bitmaps are loaded from the stored paths at read time; Image.FromFile
                        // throws when a file is missing or is not an image, which aborts the whole
                        // read.
                        result.rampBitmaps.Add((Bitmap)Bitmap.FromFile(file));
                    }
                    reader.ReadEndElement();
                    break;
                case SymbologyType.PointMarker:
                    reader.ReadToFollowing(XMLTagNames.rampPointMarkers);
                    count = int.Parse(reader.GetAttribute(XMLTagNames.rampCount));
                    reader.ReadStartElement(XMLTagNames.rampPointMarkers);
                    for (int i = 0; i < count; i++)
                    {
                        // Marker items are empty elements like the range items, so the same
                        // ReadToFollowing and GetAttribute pattern is used, followed by the same
                        // Read and ReadEndElement pair.
                        reader.ReadToFollowing(XMLTagNames.rampPointMarkersItem);
                        result.rampPointMarkers.Add(
                                int.Parse(reader.GetAttribute(XMLTagNames.rampPointMarkersItemAttrIndex)));
                        result.rampPointMarkerSizes.Add(int.Parse(reader.GetAttribute(XMLTagNames.rampPointMarkersItemAttrSize)));
                    }
                    reader.Read();
                    reader.ReadEndElement();
                    break;
            }

            //Finally, check if we have a linewidth definition...
            reader.ReadToFollowing(XMLTagNames.rampLineWidths);
            // ReadToFollowing leaves the reader at the end of input when there is no lineWidths
            // element, so EOF means the symbology has no line widths.
            if (!reader.EOF)
            {
                count = int.Parse(reader.GetAttribute(XMLTagNames.rampCount));
                reader.ReadStartElement(XMLTagNames.rampLineWidths);
                for (int i = 0; i < count; i++)
                {
                    string lineW = reader.ReadElementString(XMLTagNames.rampLineWidthItem);
                    int width;
                    // An unparsable width is stored as 0 instead of failing the load, which keeps
                    // one entry per item.
                    if (!int.TryParse(lineW, out width))
                    {
                        width = 0;
                    }
                    result.rampLineWidths.Add(width);
                }
                reader.Read();
                reader.ReadEndElement();
            }
            //Return the results
            reader.Close();
            return result;
        }
        
        /// <summary>
        /// Reads a fragment of sibling elements with no root: a run of color elements, one texture
        /// element holding an image path, or a pointMarkerIndex element followed by a size element.
        /// The class ranges come from the layer's Z extent through the factory methods rather than
        /// from the XML.
        /// </summary>
        public static Symbology2 CreateFromXML_10(string xml, BaseLayer layer)
        {
            Symbology2 symbology = null;
            // Wrapping the fragment in a root element lets the reader accept several top-level
            // siblings.
            xml = "<root>" + xml + "</root>";
            StringReader sr =  new StringReader(xml);
            System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(sr);
            reader.XmlResolver = null;
            // The first Read lands on the added root and the second on the first child element,
            // whose name picks the kind; this expects no whitespace between them.
            reader.Read(); reader.Read();
            string symType = reader.Name;
            if (symType == "color")
            {
                List<Color> colors = new List<Color>();
                do
                {
                    colors.Add(Color.FromArgb(int.Parse(reader.ReadString())));
                    // ReadString leaves the reader on the color end tag, so one Read moves to the
                    // next sibling; the loop stops at the first element not named color or at the
                    // closing root.
                    reader.Read();
                }
                while (reader.Name == symType);

                // One colour gives a single-class symbology. Several colours become both the
                // gradient stops and the class count, so 3 colours give 3 ranges over MinZ..MaxZ.
                if (colors.Count == 1)
                {
                    symbology = Symbology2.CreateSingleColorSymbology(colors[0], layer);
                }
                else
                {
                    symbology = Symbology2.CreateSurfaceSymbology(colors.ToArray(), colors.Count, layer);
                }
            }
            else if (symType == "texture")
            {
                // Only the texture path is stored in this format: one class over the whole
                // elevation range, as for a single colour.
                symbology = new Symbology2(SymbologyType.Texture, SymbologyClass.Single, RampRangeDataType.Float);
                symbology.FieldName = FieldNameElevation;
                symbology.rampRangeFloat.Add(new RampRange<float>(layer.Extent.MinZ, layer.Extent.MaxZ, 0));
                if (layer is LineLayer2)
                {
                    symbology.rampLineWidths.Add(1);
                }
                string textureImage = reader.ReadString();
                symbology.rampBitmapFileNames.Add(textureImage);
                // The texture is loaded from the stored path at once, so a missing file throws
                // here.
                symbology.rampBitmaps.Add((Bitmap)Bitmap.FromFile(textureImage));
            }
            else if (symType == "pointMarkerIndex")
            {
                symbology = Symbology2.CreateSinglePointMarkerSymbology(int.Parse(reader.ReadString()), layer);
                // Moves from the marker index end tag to the next element, whose text replaces the
                // default marker size.
                reader.Read();
                symbology.rampPointMarkerSizes[0] = int.Parse(reader.ReadString());
            }
            else
            {
                throw new Exception("Invalid symbology!  Project cannot be loaded.");
            }
            return symbology;
        }
    }
}
