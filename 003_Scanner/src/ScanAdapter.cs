/*
 * Talks to a device over a serial port: Open starts a background thread that polls for incoming
 * bytes and hands each chunk to DisplayText, which either stores the chunk as ASCII text in
 * scanResult or, while readfail is nonzero, collects it into a framed image buffer. Command
 * methods write bytes and then sleep so the receive thread can fill scanResult before it is
 * returned. captureImage sets readfail, the output location and the rotation before sending its
 * command; when a full frame arrives, the embedded image is decoded, optionally turned 180
 * degrees, saved as JPEG, and finishCapture is set to 1. WriteBitmapFile separately saves raw
 * 8-bit pixels as a grayscale bitmap.
 */
using System;
using System.Collections;
using System.Text;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Threading;

namespace Scanner
{
    public class ScanAdapter
    {

        /// <summary>
        /// Shared by the caller's thread, which writes commands, and the receive thread, which
        /// reads replies.
        /// </summary>
        SerialPort serialPort1 = new SerialPort();
        private bool receiving;
        private int totalLength = 0;
        private ArrayList imagearray = new ArrayList();
        /// <summary>
        /// Reassembly buffer for one image frame; its 365000-byte size caps the header length
        /// accepted by DisplayText.
        /// </summary>
        private byte[] combin = new byte[365000];
        /// <summary>
        /// Count of frame bytes stored in combin so far; reset to 0 once a frame is complete.
        /// </summary>
        public int arraylength = 0;
        /// <summary>
        /// Mode switch read by DisplayText: 0 means incoming chunks are text, any other value means
        /// they belong to an image frame.
        /// </summary>
        public int readfail = 0;
        /// <summary>
        /// Set to 1 by the receive thread after an image is saved and reset to 0 by captureImage,
        /// so a caller can poll it.
        /// </summary>
        public int finishCapture = 0;
        public string scanResult = "";
        public bool Ratote180 = true;
        private delegate void Display(byte[] data);
        private SerialPort comport;
        Thread t;
        private string path = @"C:\";
        private string filename = "test.bmp";
        private string bmpname = @"test.bmp";
        private int count = 0;
        /// <summary>
        /// True once the current frame's header has been parsed, so later chunks are only appended.
        /// </summary>
        private bool checkLength = false;
        public int bitmapLength = 0;


        public int Open(string PortNumber, string Baudrate)
        {
            serialPort1.PortName = PortNumber;
            // int.Parse throws FormatException when Baudrate is not a number.
            serialPort1.BaudRate = int.Parse(Baudrate);

            // The receive thread is started only when the port was closed, so the open path runs
            // one polling loop.
            if (!serialPort1.IsOpen)
            {
                serialPort1.Open();
                receiving = true;
                t = new Thread(DoReceive);
                t.IsBackground = true;
                t.Start();
            }
            return 0;
        }

        public int Close()
        {
            // t is only assigned by Open; before a successful Open there is no thread to abort.
            if (t != null)
            {
                t.Abort();
            }
            if (serialPort1.IsOpen)
            {
                serialPort1.Close();
            }
            return 0;
        }
        private void DoReceive()
        {
            // Polls instead of using the DataReceived event, sleeping 16 ms between checks.
            byte[] tBuffer = new byte[1024];
            while (receiving)
            {
                if (serialPort1.BytesToRead > 0)
                {
                    int i = serialPort1.Read(tBuffer, 0, tBuffer.Length);
                    // Shrinks the buffer to the count actually read so DisplayText sees the exact
                    // chunk length, then restores 1024 for the next read.
                    Array.Resize(ref tBuffer, i);
                    DisplayText(tBuffer);
                    Array.Resize(ref tBuffer, 1024);
                }
                Thread.Sleep(16);
            }
        }

        public Image byteArrayToImage(byte[] byteArrayIn)
        {
            // Image.FromStream needs its stream kept open for the image's lifetime, so the stream
            // is left to the image.
            return Image.FromStream(new MemoryStream(byteArrayIn));
        }

        private Image BufferToImage(byte[] Buffer)
        {
            byte[] mBuffer = null;
            Image newImage = null;
            System.IO.MemoryStream oStream = null;
            Bitmap oImage = null;
            // Works on a copy so the caller's array is not tied to the stream.
            mBuffer = (byte[])Buffer.Clone();

            try
            {
                oStream = new System.IO.MemoryStream(mBuffer);
                oStream.Position = 0;
                newImage = Image.FromStream(oStream);
                // Copying into a new Bitmap frees the result from the stream, which is closed in
                // the finally block; a decode failure is rethrown after that cleanup.
                oImage = new Bitmap(newImage);
                newImage.Dispose();
            }
            catch
            {
                throw;
            }
            finally
            {
                oStream.Close();
                oStream.Dispose();
                oStream = null;
            }
            return oImage;

        }

        private void SaveJpegImage(Image image, string path, string filename)
        {
            string savePath = Path.Combine(path, filename);
            image.Save(savePath, System.Drawing.Imaging.ImageFormat.Jpeg);
        }
        private void DisplayText(byte[] data)
        {
            if (data.Length == 0) { return; }
            // Each text chunk replaces scanResult, so a reply split over several reads leaves only
            // its last chunk.
            if (readfail == 0)
            {
                scanResult = System.Text.Encoding.ASCII.GetString(data);
            }
            else
            {
                try
                {
                    readfail = 1;
                    imagearray.Add(data);
                    if (!checkLength)
                    {
                        byte[] lengthBytes = new byte[4];
                        // Frame header is 7 bytes; bytes 3 to 6 hold the payload length
                        // big-endian, hence the reversal on little-endian hosts. Example: 00 00 10
                        // 00 gives 4096, so the frame ends once 4103 bytes are stored. The first
                        // chunk of a frame must carry all 7 header bytes.
                        Buffer.BlockCopy(data, 3, lengthBytes, 0, lengthBytes.Length);

                        if (BitConverter.IsLittleEndian)
                        {
                            Array.Reverse(lengthBytes);
                        }
                        int headerLength = BitConverter.ToInt32(lengthBytes, 0);
                        // Rejects lengths whose header plus payload would not fit in combin.
                        if (headerLength < 0 || headerLength > combin.Length - 7)
                        {
                            throw new InvalidDataException("Bitmap length out of range: " + headerLength);
                        }
                        bitmapLength = headerLength;
                    }
                    checkLength = true;

                    if (data.Length > combin.Length - arraylength)
                    {
                        throw new InvalidDataException("Received image data exceeds buffer size.");
                    }
                    Buffer.BlockCopy(data, 0, combin, arraylength, data.Length);
                    arraylength += data.Length;

                    // The frame is complete once the 7 header bytes and the header's length of
                    // payload have arrived.
                    if (arraylength >= bitmapLength + 7)
                    {
                        // Payload starts after the 7 header bytes; any bytes past its end are
                        // dropped when arraylength is reset.
                        byte[] tmp = new byte[bitmapLength];
                        Buffer.BlockCopy(combin, 7, tmp, 0, bitmapLength);

                        byte[] lengthBytes = new byte[4];
                        // Inside the payload, bytes 1 to 4 give the image length big-endian and
                        // the image itself starts at offset 256. Example: a length of 3000 needs a
                        // payload of at least 3256 bytes.
                        Buffer.BlockCopy(tmp, 1, lengthBytes, 0, lengthBytes.Length);
                        if (BitConverter.IsLittleEndian)
                        {
                            Array.Reverse(lengthBytes);
                        }
                        int imageLength = BitConverter.ToInt32(lengthBytes, 0);
                        if (imageLength < 0 || imageLength > tmp.Length - 256)
                        {
                            throw new InvalidDataException("Image length out of range: " + imageLength);
                        }
                        byte[] ImageData = new byte[imageLength];
                        Buffer.BlockCopy(tmp, 256, ImageData, 0, imageLength);

                        // Re-arms header parsing for the next frame.
                        checkLength = false;
                        arraylength = 0;
                        imagearray.Clear();
                        Image image2 = BufferToImage(ImageData);
                        if (Ratote180)
                        {
                            image2.RotateFlip(RotateFlipType.Rotate180FlipNone);
                        }
                        // path and filename come from the last captureImage call.
                        SaveJpegImage(image2, path, filename);
                        image2.Dispose();
                        finishCapture = 1;

                        // Same two-byte sequence as captureImageFinish, with a 200 ms gap here
                        // instead of 100 ms.
                        byte[] Close_MRD = new byte[] { 0x17 };
                        serialPort1.Write(Close_MRD, 0, Close_MRD.Length);
                        Thread.Sleep(200);

                        byte[] Measure = new byte[] { 0x18 };
                        serialPort1.Write(Measure, 0, Measure.Length);
                    }
                }
                catch (System.Exception exp)
                {
                    // Errors are only written to the console so the receive loop keeps running.
                    Console.Write("" + exp.Message);
                }
            }
        }


        public string trigger()
        {
            string firstCommand = "\x001B[DJ2\r"; //27 91 68 74 50 13
            byte[] firstCommandBytes = Encoding.ASCII.GetBytes(firstCommand);
            serialPort1.Write(firstCommandBytes, 0, firstCommandBytes.Length);
            // Clearing scanResult after this wait discards any reply to the first command, so only
            // the reply to the second is returned.
            Thread.Sleep(100);
            scanResult = "";
            string scanCommand = "\x001B+I[DL5\r"; //27 43 73 91 68 76 53 13
            byte[] scanCommandBytes = Encoding.ASCII.GetBytes(scanCommand);
            serialPort1.Write(scanCommandBytes, 0, scanCommandBytes.Length);
            Thread.Sleep(100);
            // Returns an empty string if no reply arrived within 100 ms; readfail is not changed
            // here, so replies are only stored as text when it is already 0.
            return scanResult;
        }
        public void distrigger()
        {
            string command = "+F\r\n";
            byte[] commandBytes = Encoding.ASCII.GetBytes(command);
            serialPort1.Write(commandBytes, 0, commandBytes.Length);
        }

        public string getversion()
        {
            scanResult = "";
            // Forces text mode so the reply lands in scanResult rather than in the image buffer.
            readfail = 0;
            string command = "\x001BZ1\r";
            byte[] commandBytes = Encoding.ASCII.GetBytes(command);
            serialPort1.Write(commandBytes, 0, commandBytes.Length);
            Thread.Sleep(500);
            return scanResult;
        }

        public void Beep()
        {
        }

        public void GoodLED()
        {
        }

        public void SetJpegImage()
        {
            string command = "\x001B[DE7Q6Q0Q0Q0Q0Q1[DE7Q5Q0Q0Q0Q0Q1\r";
            byte[] commandBytes = Encoding.ASCII.GetBytes(command);
            serialPort1.Write(commandBytes, 0, commandBytes.Length);

        }
        public void captureImage(string jpegpath, string jpegfileName , bool bRotate)

        {
            // Set before the command is written so the first reply chunk is already routed to the
            // image path.
            readfail = 1;
            finishCapture = 0;
            path = jpegpath;
            filename = jpegfileName;
            Ratote180 = bRotate;
            byte[] Template_Mode = new byte[] { 0x1B, 0x5B, 0x44, 0x45, 0x38, 0x51, 0x30, 0x0D };
            serialPort1.Write(Template_Mode, 0, Template_Mode.Length);
        }

        public void captureImageFinish()
        {

            byte[] Close_MRD = new byte[] { 0x17 };
            serialPort1.Write(Close_MRD, 0, Close_MRD.Length);
            Thread.Sleep(100);
            byte[] Measure = new byte[] { 0x18 };
            serialPort1.Write(Measure, 0, Measure.Length);
        }
        public int WriteBitmapFile(string filename, int width, int height, byte[] imageData)
        {
            using (Bitmap bmp = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format8bppIndexed))
            {
                BitmapData bmpData = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height),
                                                ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format8bppIndexed);

                int stride = bmpData.Stride;
                // For 8-bit pixels the stride is the width rounded up to a multiple of 4, for
                // example width 30 gives stride 32 and 2 padding bytes per row.
                int offset = stride - width;
                IntPtr iptr = bmpData.Scan0;
                int scanBytes = stride * height;
                int posScan = 0, posReal = 0;
                byte[] pixelValues = new byte[scanBytes];

                // imageData must hold at least width*height bytes, packed without padding.
                for (int row = 0; row < height; row++)
                {
                    for (int column = 0; column < width; column++)
                    {
                        pixelValues[posScan++] = imageData[posReal++];
                    }
                    // Skips each row's padding so every source row starts at a stride boundary.
                    posScan += offset; // Will be zero if no offset
                }
                System.Runtime.InteropServices.Marshal.Copy(pixelValues, 0, iptr, scanBytes);
                bmp.UnlockBits(bmpData);

                ColorPalette tempPalette;
                // The palette is taken from a throwaway bitmap because ColorPalette has no public
                // constructor.
                using (Bitmap tempBmp = new Bitmap(1, 1, System.Drawing.Imaging.PixelFormat.Format8bppIndexed))
                {
                    tempPalette = tempBmp.Palette;
                }
                for (int i = 0; i < 256; i++)
                {
                    // Maps each index i to gray level i, so pixel values read as brightness.
                    tempPalette.Entries[i] = Color.FromArgb(i, i, i);
                }

                // The palette must be assigned back, since editing the entries of a copy does not
                // change the bitmap.
                bmp.Palette = tempPalette;

                bmp.Save(filename);

                return 1;
            }

        }



    }
}
