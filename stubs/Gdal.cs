// Stand-in for GDAL's C# bindings (OSGeo.GDAL): a thin P/Invoke wrapper over the C API of
// Debian's libgdal32 (libgdal.so.32) with the members the viewer calls. Reading is real.
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace OSGeo.GDAL
{
    public enum Access { GA_ReadOnly = 0 }

    public enum CPLErr { CE_None = 0, CE_Failure = 3 }

    internal static class Native
    {
        const string Lib = "libgdal.so.32";

        [DllImport(Lib)] public static extern void GDALAllRegister();
        [DllImport(Lib)] public static extern IntPtr GDALOpen(byte[] utf8Path, Access access);
        [DllImport(Lib)] public static extern void GDALClose(IntPtr dataset);
        [DllImport(Lib)] public static extern int GDALGetRasterXSize(IntPtr dataset);
        [DllImport(Lib)] public static extern int GDALGetRasterYSize(IntPtr dataset);
        [DllImport(Lib)] public static extern int GDALGetRasterCount(IntPtr dataset);
        [DllImport(Lib)] public static extern CPLErr GDALGetGeoTransform(IntPtr dataset, [In, Out] double[] transform);
        [DllImport(Lib)] public static extern IntPtr GDALGetRasterBand(IntPtr dataset, int band);
        [DllImport(Lib)] public static extern double GDALGetRasterScale(IntPtr band, out int success);
        [DllImport(Lib)] public static extern double GDALGetRasterOffset(IntPtr band, out int success);
        [DllImport(Lib)] public static extern double GDALGetRasterNoDataValue(IntPtr band, out int success);
        [DllImport(Lib)] public static extern CPLErr GDALRasterIO(IntPtr band, int readWrite, int xOff, int yOff, int xSize, int ySize,
            IntPtr buffer, int bufXSize, int bufYSize, int dataType, int pixelSpace, int lineSpace);
        [DllImport(Lib)] public static extern void CPLErrorReset();
        [DllImport(Lib)] static extern IntPtr CPLGetLastErrorMsg();

        /// <summary>GDAL's last error message (UTF-8).</summary>
        public static string LastError()
        {
            IntPtr p = CPLGetLastErrorMsg();
            int n = 0;
            while (Marshal.ReadByte(p, n) != 0) n++;
            byte[] bytes = new byte[n];
            Marshal.Copy(p, bytes, 0, n);
            return Encoding.UTF8.GetString(bytes);
        }
    }

    public static class Gdal
    {
        public static void AllRegister()
        {
            Native.GDALAllRegister();
        }

        /// <summary>Opens a raster; throws ApplicationException with GDAL's message when it cannot.</summary>
        public static Dataset Open(string path, Access access)
        {
            Native.CPLErrorReset();
            IntPtr handle = Native.GDALOpen(Encoding.UTF8.GetBytes(path + "\0"), access);
            if (handle == IntPtr.Zero)
                throw new ApplicationException(Native.LastError());
            return new Dataset(handle);
        }
    }

    public class Dataset : IDisposable
    {
        IntPtr handle;

        internal Dataset(IntPtr handle)
        {
            this.handle = handle;
        }

        public int RasterXSize { get { return Native.GDALGetRasterXSize(handle); } }
        public int RasterYSize { get { return Native.GDALGetRasterYSize(handle); } }
        public int RasterCount { get { return Native.GDALGetRasterCount(handle); } }

        /// <summary>Fills the six affine coefficients; GDAL leaves 0,1,0,0,0,1 when the file has none.</summary>
        public void GetGeoTransform(double[] transform)
        {
            Native.GDALGetGeoTransform(handle, transform);
        }

        /// <summary>Band 1..RasterCount.</summary>
        public Band GetRasterBand(int number)
        {
            return new Band(Native.GDALGetRasterBand(handle, number));
        }

        public void Dispose()
        {
            if (handle != IntPtr.Zero)
                Native.GDALClose(handle);
            handle = IntPtr.Zero;
        }
    }

    /// <summary>A raster band; it belongs to its dataset and is valid until the dataset is disposed.</summary>
    public class Band
    {
        const int GDT_Byte = 1, GDT_Int32 = 5;
        readonly IntPtr handle;

        internal Band(IntPtr handle)
        {
            this.handle = handle;
        }

        // hasval is GDAL's pbSuccess, passed through unchanged: 0 when the band does not define the value.
        public void GetScale(out double val, out int hasval) { val = Native.GDALGetRasterScale(handle, out hasval); }
        public void GetOffset(out double val, out int hasval) { val = Native.GDALGetRasterOffset(handle, out hasval); }
        public void GetNoDataValue(out double val, out int hasval) { val = Native.GDALGetRasterNoDataValue(handle, out hasval); }

        /// <summary>Reads a window into buffer as Int32 (GDAL converts and rounds); throws on CE_Failure.</summary>
        public unsafe CPLErr ReadRaster(int xOff, int yOff, int xSize, int ySize, int[] buffer, int bufXSize, int bufYSize, int pixelSpace, int lineSpace)
        {
            fixed (int* p = buffer)
                return Read(xOff, yOff, xSize, ySize, (IntPtr)p, bufXSize, bufYSize, GDT_Int32, pixelSpace, lineSpace);
        }

        /// <summary>Reads a window into buffer as Byte; throws on CE_Failure.</summary>
        public unsafe CPLErr ReadRaster(int xOff, int yOff, int xSize, int ySize, byte[] buffer, int bufXSize, int bufYSize, int pixelSpace, int lineSpace)
        {
            fixed (byte* p = buffer)
                return Read(xOff, yOff, xSize, ySize, (IntPtr)p, bufXSize, bufYSize, GDT_Byte, pixelSpace, lineSpace);
        }

        CPLErr Read(int xOff, int yOff, int xSize, int ySize, IntPtr buffer, int bufX, int bufY, int type, int pixelSpace, int lineSpace)
        {
            CPLErr err = Native.GDALRasterIO(handle, 0, xOff, yOff, xSize, ySize, buffer, bufX, bufY, type, pixelSpace, lineSpace);
            if (err >= CPLErr.CE_Failure)
                throw new ApplicationException(Native.LastError());
            return err;
        }
    }
}
