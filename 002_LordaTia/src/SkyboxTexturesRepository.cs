/*
 * Loads five sky image pairs from embedded PNG resources into two parallel static lists, sides and
 * tops, so the same index in both lists names one skybox. The static constructor runs on first use
 * of the class; a missing resource makes it throw, surfacing as a TypeInitializationException.
 */
using System;
using System.Collections.Generic;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;
using System.Drawing;

namespace LordaTia
{
    public class SkyboxTexturesRepository
    {
        static List<Bitmap> texSides;
        static List<Bitmap> texTops;

        /// <summary>
        /// Counts only the sides list, which the constructor always fills in step with the tops
        /// list.
        /// </summary>
        public static int GetTexturesCount
        {
            get { return texSides.Count; }
        }

        static SkyboxTexturesRepository()
        {
            texSides = new List<Bitmap>();
            texTops = new List<Bitmap>();

            Type type = typeof(SkyboxTexturesRepository);

            texSides.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.clearsky-sides.png")));
            texTops.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.clearsky-top.png")));

            texSides.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.skybox-sides2.png")));
            texTops.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.skybox-top.png")));

            texSides.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.highclouds-sides.png")));
            texTops.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.highclouds-top.png")));

            texSides.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.rainsky-sides.png")));
            texTops.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.rainsky-top.png")));

            texSides.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.nightsky-sides.png")));
            texTops.Add((Bitmap)Bitmap.FromStream(type.Assembly.GetManifestResourceStream("LordaTia.Resources.nightsky-top.png")));
        }

        /// <summary>
        /// Returns a new array of {sides, top} that shares the cached Bitmap objects rather than
        /// copies; an index outside 0 to count minus one throws ArgumentOutOfRangeException from
        /// the list indexer.
        /// </summary>
        public static Bitmap[] GetTexturesAt(int index)
        {
            return new Bitmap[] { texSides[index], texTops[index] };
        }
    }
}
