// Stand-in for Syncfusion's DocIO, DocToPDFConverter and Pdf (paid packages that no registry here
// serves), holding only what SyveDor's NetWord calls. NPOI reads the .docx (only .docx), and
// PdfSharpCore writes each paragraph's text as one line of a PDF.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using NPOI.POIFS.Crypt;
using NPOI.POIFS.FileSystem;
using NPOI.XWPF.UserModel;
using PdfSharpCore.Drawing;
using PdfSharpCore.Pdf.Security;

namespace Syncfusion.DocIO.DLS
{
    public class WordDocument
    {
        internal XWPFDocument Document;

        public WordDocument(string fileName)
        {
            using (var stream = File.OpenRead(fileName))
                Document = new XWPFDocument(stream);
        }

        // A password-protected .docx is an OLE file holding the encrypted package.
        public WordDocument(string fileName, string password)
        {
            using (var stream = File.OpenRead(fileName))
            {
                var fileSystem = new POIFSFileSystem(stream);
                var decryptor = Decryptor.GetInstance(new EncryptionInfo(fileSystem));
                if (!decryptor.VerifyPassword(password))
                    throw new InvalidDataException("Wrong password.");
                using (var data = decryptor.GetDataStream(fileSystem))
                    Document = new XWPFDocument(data);
            }
        }

        public void Close()
        {
            Document?.Close();
            Document = null;
        }
    }
}

namespace Syncfusion.Pdf
{
    public class PdfDocument
    {
        private readonly PdfSharpCore.Pdf.PdfDocument pdf = new PdfSharpCore.Pdf.PdfDocument();

        internal PdfDocument(IEnumerable<string> lines)
        {
            const double margin = 40;
            var font = new XFont("DejaVu Sans", 11);
            var page = pdf.AddPage();
            var graphics = XGraphics.FromPdfPage(page);
            double y = margin;
            foreach (var line in lines)
            {
                if (y + font.GetHeight() > page.Height.Point - margin)
                {
                    graphics.Dispose();
                    page = pdf.AddPage();
                    graphics = XGraphics.FromPdfPage(page);
                    y = margin;
                }
                graphics.DrawString(line, font, XBrushes.Black, margin, y, XStringFormats.TopLeft);
                y += font.GetHeight();
            }
            graphics.Dispose();
        }

        /// <summary>
        /// Security here is PdfSharpCore's PdfSecuritySettings, not Syncfusion's PdfSecurity, so
        /// only PdfSharpCore's members exist on it.
        /// </summary>
        public PdfSecuritySettings Security => pdf.SecuritySettings;

        public void Save(string fileName) => pdf.Save(fileName);
    }
}

namespace Syncfusion.DocToPDFConverter
{
    public class DocToPDFConverter
    {
        /// <summary>
        /// Only body paragraphs are read, so text in tables, headers and footers is dropped;
        /// Syncfusion's converter lays out the whole document.
        /// </summary>
        public Pdf.PdfDocument ConvertToPDF(DocIO.DLS.WordDocument document) =>
            new Pdf.PdfDocument(document.Document.Paragraphs.Select(paragraph => paragraph.Text));
    }
}
