// Stand-in for the barcode scanner that Scanner.ScanAdapter talks to, on the other end of a serial
// line (a socat pty pair). It answers what ScanAdapter sends:
//   ESC Z1 CR (getversion)          the version text
//   ESC +I[DL5 CR (trigger)         the barcode
//   ESC [DE8Q0 CR (captureImage)    one frame: 3 bytes, the payload's length N (4 bytes, big-endian),
//                                   then N payload bytes, holding at offset 1 the JPEG's length
//                                   (4 bytes, big-endian) and at offset 256 the JPEG
// and takes every other command (ESC [DJ2, +F, SetJpegImage, 0x17, 0x18) without a reply.
// Usage: mono ScannerStandIn.exe port version barcode jpegFile [jpegFile ...]
// The JPEG files are sent one per capture, in turn.
using System;
using System.IO;
using System.IO.Ports;
using System.Text;

namespace ScannerStandIn
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            var port = new SerialPort(args[0], 115200);
            port.Open();
            int captures = 0;
            var command = new StringBuilder();
            while (true)
            {
                int b = port.ReadByte();
                if (b == 0x17 || b == 0x18 || b == '\n') continue;
                if (b != '\r')
                {
                    command.Append((char)b);
                    continue;
                }
                byte[] reply = null;
                switch (command.ToString())
                {
                    case "\x1bZ1": reply = Encoding.ASCII.GetBytes(args[1]); break;
                    case "\x1b+I[DL5": reply = Encoding.ASCII.GetBytes(args[2]); break;
                    case "\x1b[DE8Q0": reply = Frame(File.ReadAllBytes(args[3 + captures++ % (args.Length - 3)])); break;
                }
                command.Clear();
                if (reply != null) port.Write(reply, 0, reply.Length);
            }
        }

        private static byte[] Frame(byte[] jpeg)
        {
            int payloadLength = 256 + jpeg.Length;
            var frame = new byte[7 + payloadLength];
            BigEndian(payloadLength, frame, 3);
            BigEndian(jpeg.Length, frame, 7 + 1);
            Buffer.BlockCopy(jpeg, 0, frame, 7 + 256, jpeg.Length);
            return frame;
        }

        private static void BigEndian(int value, byte[] buffer, int offset)
        {
            for (int i = 0; i < 4; i++) buffer[offset + i] = (byte)(value >> (24 - 8 * i));
        }
    }
}
