using System.IO;
using System.Windows.Forms;

namespace LordaTia
{
    /// <summary>
    /// Chooser of a layer file: shapefiles, rasters, or the ET TIN data file, which stands for
    /// the TIN folder that holds it. Built once and reused; it remembers the last folder in
    /// Settings.DefaultFolderLayers.
    /// </summary>
    public class OpenLayerDialog
    {
        /// <summary>
        /// The file of an ET TIN folder, with a leading backslash so that it can be compared with
        /// or appended to a path.
        /// </summary>
        public static string ETTinDataFile = "\\tdenv.adf";

        private OpenFileDialog ofdLayer;

        public OpenLayerDialog()
        {
            ofdLayer = new OpenFileDialog();
            ofdLayer.Filter = "All supported formats|*.shp;*.img;*.tif;*.jpg;*.adf;*.txt|Shape|*.shp|Raster|*.img;*.tif;*.jpg;*.adf;*.txt|All files|*.*";
        }

        /// <summary>
        /// The chosen file, or "" when nothing was chosen.
        /// </summary>
        public string FileName { get; private set; }

        public void SetPath(string folder)
        {
            ofdLayer.InitialDirectory = folder;
        }

        public DialogResult ShowDialog()
        {
            FileName = "";
            DialogResult result = ofdLayer.ShowDialog();
            if (result == DialogResult.OK)
            {
                FileName = ofdLayer.FileName;
                Settings.DefaultFolderLayers = Path.GetDirectoryName(FileName);
                SetPath(Settings.DefaultFolderLayers);
            }
            return result;
        }
    }
}
