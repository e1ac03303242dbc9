// Stand-in for FluxJpeg (FluxJpeg.Core), the JPEG encoder that Silverlight apps shipped with: the members
// that SilverlightPrinter calls, handing the encoding on to BitMiracle.LibJpeg.NET.
using BitMiracle.LibJpeg;

namespace FluxJpeg.Core
{
    public enum ColorSpace { RGB }

    public class ColorModel
    {
        public ColorSpace colorspace;
    }

    /// <summary>An image as bands of samples, each indexed [x, y].</summary>
    public class Image(ColorModel cm, byte[][,] raster)
    {
        public ColorModel ColorModel { get; } = cm;
        public byte[][,] Raster { get; } = raster;
        public int Width => Raster[0].GetLength(0);
        public int Height => Raster[0].GetLength(1);
    }
}

namespace FluxJpeg.Core.Encoder
{
    public class JpegEncoder(Image image, int quality, Stream outStream)
    {
        public void Encode()
        {
            int bands = image.Raster.Length;
            var rows = new SampleRow[image.Height];
            for (int y = 0; y < image.Height; y++)
            {
                var row = new byte[image.Width * bands];
                for (int x = 0; x < image.Width; x++)
                    for (int b = 0; b < bands; b++) row[x * bands + b] = image.Raster[b][x, y];
                rows[y] = new SampleRow(row, image.Width, 8, (byte)bands);
            }
            new JpegImage(rows, Colorspace.RGB).WriteJpeg(outStream, new CompressionParameters { Quality = quality });
        }
    }
}
