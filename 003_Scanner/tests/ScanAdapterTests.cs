/*
 * Tests ScanAdapter end to end over a socat pseudo-terminal pair, with a ScannerStandIn process on
 * the far end, and tests its bitmap-writing and byte-to-image helpers on their own. MakeJpeg
 * builds half-black JPEGs, padded so that the frame ScannerStandIn wraps each one in ends at a
 * chosen offset within 1024-byte chunks. WaitFor polls the adapter's finishCapture flag. The
 * serial test needs socat and mono on the PATH and ScannerStandIn.exe in the test output folder.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;
using Scanner;
using Xunit;

namespace Scanner.Tests
{
    public class ScanAdapterTests
    {
        private static string NewFolder() =>
            Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;

        // A JPEG whose left half is black and right half white, padded after its end so that the
        // frame carrying it is `frameRest` bytes past a multiple of 1024.
        private static string MakeJpeg(string folder, string name, int width, int height, int frameRest)
        {
            var stream = new MemoryStream();
            using (var bmp = new Bitmap(width, height))
            using (var g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                g.FillRectangle(Brushes.Black, 0, 0, width / 2, height);
                bmp.Save(stream, ImageFormat.Jpeg);
            }
            // ScannerStandIn's frame is 7 header bytes plus 256 payload bytes plus the file. The
            // padding makes that length equal frameRest modulo 1024, and the second modulo is
            // needed because C# % keeps a negative sign. For a 1500-byte JPEG with frameRest 3:
            // 1763, then -1760 % 1024 = -736, then +1024 gives 288, so the frame is 2051 = 2·1024
            // + 3.
            int frameLength = 7 + 256 + (int)stream.Length;
            stream.SetLength(stream.Length + ((frameRest - frameLength) % 1024 + 1024) % 1024);
            string file = Path.Combine(folder, name);
            File.WriteAllBytes(file, stream.ToArray());
            return file;
        }

        private static Process Start(string file, string arguments) =>
            Process.Start(new ProcessStartInfo(file, arguments) { UseShellExecute = false });

        private static void WaitFor(Func<bool> done)
        {
            // Polls for at most 200 × 50 ms = 10 s, then asserts once more, so a timeout fails the
            // test instead of passing silently.
            for (int i = 0; i < 200 && !done(); i++) Thread.Sleep(50);
            Assert.True(done());
        }

        private static bool LeftIsDark(string file)
        {
            // Samples two pixels in from the left edge at mid-height, away from the black/white
            // boundary that JPEG compression blurs.
            using (var img = new Bitmap(file)) return img.GetPixel(2, img.Height / 2).GetBrightness() < 0.5;
        }

        [Fact]
        public void ScansAndCapturesThroughTheStandIn()
        {
            string folder = NewFolder(), portA = Path.Combine(folder, "A"), portB = Path.Combine(folder, "B");
            // The first frame ends 3 bytes into a 1024-byte read.
            string jpeg1 = MakeJpeg(folder, "in1.jpg", 64, 40, 3), jpeg2 = MakeJpeg(folder, "in2.jpg", 100, 30, 0);
            // socat links two raw ptys at paths A and B: the adapter opens A, and ScannerStandIn
            // reads B.
            var socat = Start("socat", $"pty,raw,echo=0,link={portA} pty,raw,echo=0,link={portB}");
            Process scanner = null;
            var adapter = new ScanAdapter();
            try
            {
                WaitFor(() => File.Exists(portA) && File.Exists(portB));
                // ScannerStandIn answers getversion and trigger with these two arguments and sends
                // the two JPEGs one per capture, in turn.
                scanner = Start("mono", $"\"{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScannerStandIn.exe")}\" {portB} V1.2-test 4711000123 \"{jpeg1}\" \"{jpeg2}\"");
                // Gives the mono process time to open portB before the adapter sends its first
                // command.
                Thread.Sleep(2000);

                adapter.Open(portA, "115200");
                Assert.Equal("V1.2-test", adapter.getversion());
                Assert.Equal("4711000123", adapter.trigger());
                adapter.distrigger();

                adapter.SetJpegImage();
                // in1 and in2 are both dark on the left, yet the asserts expect out1, captured
                // with true, to be light on the left and out2, captured with false, to stay dark,
                // so the flag changes the saved image.
                adapter.captureImage(folder, "out1.jpg", true);
                WaitFor(() => adapter.finishCapture == 1);
                adapter.captureImage(folder, "out2.jpg", false);
                WaitFor(() => adapter.finishCapture == 1);
                adapter.captureImageFinish();

                // Matching sizes show that both frames were fully reassembled, including the
                // first, whose end falls 3 bytes into a read.
                using (var img = Image.FromFile(Path.Combine(folder, "out1.jpg"))) Assert.Equal(new Size(64, 40), img.Size);
                using (var img = Image.FromFile(Path.Combine(folder, "out2.jpg"))) Assert.Equal(new Size(100, 30), img.Size);
                Assert.False(LeftIsDark(Path.Combine(folder, "out1.jpg")));
                Assert.True(LeftIsDark(Path.Combine(folder, "out2.jpg")));
            }
            finally
            {
                // scanner stays null if setup failed before it started, and killing both processes
                // here keeps a failed assert from leaving socat running.
                adapter.Close();
                scanner?.Kill();
                socat.Kill();
            }
        }

        [Fact]
        public void WritesAGreyBitmap()
        {
            string file = Path.Combine(NewFolder(), "grey.bmp");
            // A 30-byte ramp 0, 8, …, 232. The width of 10 is not a multiple of 4, so the
            // per-pixel check below also covers BMP row padding.
            byte[] pixels = Enumerable.Range(0, 10 * 3).Select(i => (byte)(i * 8)).ToArray();
            Assert.Equal(1, new ScanAdapter().WriteBitmapFile(file, 10, 3, pixels));
            using (var bmp = new Bitmap(file))
            {
                Assert.Equal(PixelFormat.Format8bppIndexed, bmp.PixelFormat);
                for (int y = 0; y < 3; y++)
                    for (int x = 0; x < 10; x++)
                        Assert.Equal(Color.FromArgb(pixels[y * 10 + x], pixels[y * 10 + x], pixels[y * 10 + x]).ToArgb(), bmp.GetPixel(x, y).ToArgb());
            }
        }

        [Fact]
        public void ReadsTheImageInTheBytes()
        {
            string folder = NewFolder();
            var image = new ScanAdapter().byteArrayToImage(File.ReadAllBytes(MakeJpeg(folder, "in.jpg", 30, 20, 0)));
            Assert.Equal(new Size(30, 20), image.Size);
            Assert.Equal(ImageFormat.Jpeg, image.RawFormat);
        }
    }
}
