// Stand-in for iTextSharp's PdfReader and PdfTextExtractor (not served): hands on to PdfPig.
using System;
using UglyToad.PdfPig;

namespace iTextSharp.text.pdf
{
    public partial class PdfReader : IDisposable
    {
        internal readonly PdfDocument Document;

        public PdfReader(string filename) { Document = PdfDocument.Open(filename); }

        public int NumberOfPages => Document.NumberOfPages;

        public void Dispose() => Document.Dispose();
    }
}

namespace iTextSharp.text.pdf.parser
{
    public static partial class PdfTextExtractor
    {
        // Pages are numbered from 1.
        public static string GetTextFromPage(PdfReader reader, int pageNumber) => reader.Document.GetPage(pageNumber).Text;
    }
}
