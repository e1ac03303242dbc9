// Stand-in for ComponentOne's Silverlight PDF viewer (C1.Silverlight.PdfViewer): a control that reads the PDF
// it is given with PDFsharp's reader and keeps what a viewer would show: its pages, and the bytes.
using System.Windows;
using PdfSharp.Pdf.IO;

namespace C1.Silverlight.PdfViewer
{
    public class C1PdfViewer : FrameworkElement
    {
        public int PageCount { get; private set; }
        public byte[] Document { get; private set; }

        public void LoadDocument(Stream stream)
        {
            var copy = new MemoryStream();
            stream.CopyTo(copy);
            copy.Position = 0;
            using (var pdf = PdfReader.Open(copy, PdfDocumentOpenMode.Import)) PageCount = pdf.PageCount;
            Document = copy.ToArray();
        }
    }
}
