using System;
using System.Drawing;
using System.IO;
using MapSuiteGeoRaster;
using MapSuiteGeoRasterPPC;
using Xunit;

namespace MapSuiteGeoRaster.Tests
{
    public class GeoImageTests
    {
        /// <summary>
        /// Writes a .sid as this machine's SidsWrapper stand-in reads it (binary PPM): 64 x 32
        /// pixels, red on the left half and blue on the right, with a green lower right quarter.
        /// </summary>
        private static string WriteSid()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".sid");
            using (Stream stream = File.Create(file))
            {
                byte[] header = System.Text.Encoding.ASCII.GetBytes("P6\n64 32\n255\n");
                stream.Write(header, 0, header.Length);
                for (int y = 0; y < 32; y++)
                {
                    for (int x = 0; x < 64; x++)
                    {
                        Color c = x < 32 ? Color.Red : (y < 16 ? Color.Blue : Color.Lime);
                        stream.Write(new byte[] { c.R, c.G, c.B }, 0, 3);
                    }
                }
            }
            return file;
        }

        [Fact]
        public void SidIsLoadedAndCutAtTheScaleAsked()
        {
            string file = WriteSid();
            try
            {
                GeoImage image = new GeoImage();
                Assert.True(image.LoadFile(file));
                Assert.Equal(64, image.GetWidth());
                Assert.Equal(32, image.GetHeight());

                // The whole image shrunk to a quarter (level -2).
                Bitmap whole = image.GetScaledBitmap(32, 16, 64, 32, 16, 8);
                Assert.Equal(new Size(16, 8), whole.Size);
                Assert.Equal(Color.Red.ToArgb(), whole.GetPixel(3, 4).ToArgb());
                Assert.Equal(Color.Blue.ToArgb(), whole.GetPixel(12, 1).ToArgb());
                Assert.Equal(Color.Lime.ToArgb(), whole.GetPixel(12, 6).ToArgb());

                // A 16 x 16 cut centred at (40, 16), at full size: blue above, green below.
                Bitmap cut = image.GetScaledBitmap(40, 16, 16, 16, 16, 16);
                Assert.Equal(Color.Blue.ToArgb(), cut.GetPixel(8, 4).ToArgb());
                Assert.Equal(Color.Lime.ToArgb(), cut.GetPixel(8, 12).ToArgb());

                // An 8 x 8 cut centred at (32, 16) enlarged 8 times (level 3): every pixel is
                // filled (the drawing blends only the outer ring), with the source's colours.
                Bitmap zoomed = image.GetScaledBitmap(32, 16, 8, 8, 64, 64);
                for (int y = 1; y < 63; y++)
                {
                    for (int x = 1; x < 63; x++)
                    {
                        Assert.Equal(255, zoomed.GetPixel(x, y).A);
                    }
                }
                Assert.Equal(Color.Red.ToArgb(), zoomed.GetPixel(16, 48).ToArgb());
                Assert.Equal(Color.Blue.ToArgb(), zoomed.GetPixel(48, 16).ToArgb());
                Assert.Equal(Color.Lime.ToArgb(), zoomed.GetPixel(60, 60).ToArgb());
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void UnsupportedExtensionsAreRefused()
        {
            Assert.Throws<Exception>(() => new GeoImage().LoadFile("map.tif"));
            Assert.Throws<Exception>(() => new GeoImage().LoadFile("map.png"));
        }

        [Fact]
        public void MrSidsReaderRefusesAnEmptyOrMissingFileName()
        {
            MapSuiteMrSidsPPC reader = new MapSuiteMrSidsPPC();
            Assert.Throws<ArgumentNullException>(() => reader.LoadFile(""));
            Assert.Throws<FileNotFoundException>(() => reader.LoadFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".sid")));
            Assert.False(reader.IsFileLoaded());
            reader.Dispose();
        }
    }
}
