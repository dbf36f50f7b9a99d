// Stand-in for the AviFile library (a wrapper of Windows' AVIFIL32): a small writer of uncompressed
// AVI files (RIFF 'AVI ', one 24-bit BI_RGB video stream, idx1 index) with the members the viewer calls.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;

namespace AviFile
{
    /// <summary>Writes one AVI file. The file is created at once; headers and counts are written at Close.</summary>
    public class AviManager
    {
        readonly BinaryWriter writer;
        readonly List<long> frameOffsets = new List<long>();
        VideoStream stream;

        /// <summary>Creates fileName; open (reading an existing file) is not supported here.</summary>
        public AviManager(string fileName, bool open)
        {
            writer = new BinaryWriter(File.Create(fileName));
            writer.Seek(MoviDataStart, SeekOrigin.Begin);
        }

        /// <summary>Adds the video stream, all frames of firstFrame's size, and writes firstFrame.
        /// Frames are stored uncompressed whatever isCompressed says.</summary>
        public VideoStream AddVideoStream(bool isCompressed, double frameRate, Bitmap firstFrame)
        {
            stream = new VideoStream(this, frameRate, firstFrame.Width, firstFrame.Height);
            writer.Seek(MoviDataStart, SeekOrigin.Begin);
            stream.AddFrame(firstFrame);
            return stream;
        }

        /// <summary>Writes the index and the headers and closes the file; also valid before any frame.</summary>
        public void Close()
        {
            long moviEnd = writer.BaseStream.Position;
            Chunk("idx1", 16 * frameOffsets.Count);
            foreach (long offset in frameOffsets)
            {
                writer.Write(Encoding.ASCII.GetBytes("00db"));
                writer.Write(0x10); // AVIIF_KEYFRAME
                writer.Write((int)(offset - (MoviDataStart - 4)));
                writer.Write(stream.FrameSize);
            }
            long fileEnd = writer.BaseStream.Position;
            writer.Seek(0, SeekOrigin.Begin);
            WriteHeaders((int)(fileEnd - 8), (int)(moviEnd - MoviDataStart + 4));
            writer.Close();
        }

        int HdrlSize { get { return 4 + 8 + 56 + (stream == null ? 0 : 12 + 8 + 56 + 8 + 40); } }
        int MoviDataStart { get { return 12 + 8 + HdrlSize + 12; } }

        void WriteHeaders(int riffSize, int moviSize)
        {
            int frames = frameOffsets.Count;
            int width = stream == null ? 0 : stream.Width, height = stream == null ? 0 : stream.Height;
            int frameSize = stream == null ? 0 : stream.FrameSize;
            int microSeconds = stream == null ? 0 : (int)Math.Round(1000000 / stream.FrameRate);
            List("RIFF", riffSize, "AVI ");
            List("LIST", HdrlSize, "hdrl");
            Chunk("avih", 56);
            Ints(microSeconds, microSeconds == 0 ? 0 : (int)(frameSize * 1000000L / microSeconds), 0, 0x10 /* AVIF_HASINDEX */,
                frames, 0, stream == null ? 0 : 1, frameSize, width, height, 0, 0, 0, 0);
            if (stream != null)
            {
                List("LIST", 4 + 8 + 56 + 8 + 40, "strl");
                Chunk("strh", 56);
                writer.Write(Encoding.ASCII.GetBytes("vidsDIB "));
                // flags, priority and language, initial frames, scale, rate, start, length, buffer size,
                // quality, sample size, frame rectangle
                Ints(0, 0, 0, 1000, (int)Math.Round(stream.FrameRate * 1000), 0, frames, frameSize, -1, 0);
                writer.Write((short)0); writer.Write((short)0); writer.Write((short)width); writer.Write((short)height);
                Chunk("strf", 40);
                Ints(40, width, height); // BITMAPINFOHEADER, bottom-up rows
                writer.Write((short)1); writer.Write((short)24);
                Ints(0 /* BI_RGB */, frameSize, 0, 0, 0, 0);
            }
            List("LIST", moviSize, "movi");
        }

        internal void WriteFrame(byte[] data)
        {
            frameOffsets.Add(writer.BaseStream.Position);
            Chunk("00db", data.Length);
            writer.Write(data);
        }

        void List(string id, int size, string type)
        {
            Chunk(id, size);
            writer.Write(Encoding.ASCII.GetBytes(type));
        }

        void Chunk(string id, int size)
        {
            writer.Write(Encoding.ASCII.GetBytes(id));
            writer.Write(size);
        }

        void Ints(params int[] values)
        {
            foreach (int v in values)
                writer.Write(v);
        }
    }

    /// <summary>The video stream of an AviManager: 24-bit frames of a fixed size.</summary>
    public class VideoStream
    {
        readonly AviManager file;

        internal VideoStream(AviManager file, double frameRate, int width, int height)
        {
            this.file = file;
            FrameRate = frameRate;
            Width = width;
            Height = height;
        }

        internal double FrameRate { get; private set; }
        internal int Width { get; private set; }
        internal int Height { get; private set; }
        internal int Stride { get { return (Width * 3 + 3) & ~3; } }
        internal int FrameSize { get { return Stride * Height; } }

        /// <summary>Appends a frame; its top-left Width x Height pixels are written.</summary>
        public void AddFrame(Bitmap frame)
        {
            byte[] data = new byte[FrameSize];
            BitmapData bits = frame.LockBits(new Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
            try
            {
                // AVI's BI_RGB rows run bottom-up, GDI+'s top-down; both are BGR.
                for (int y = 0; y < Height; y++)
                    System.Runtime.InteropServices.Marshal.Copy(bits.Scan0 + y * bits.Stride, data, (Height - 1 - y) * Stride, Width * 3);
            }
            finally
            {
                frame.UnlockBits(bits);
            }
            file.WriteFrame(data);
        }
    }
}
