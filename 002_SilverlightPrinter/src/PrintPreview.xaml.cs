/*
 * Builds a PDF in memory with PDFsharp and shows it in a C1 PDF viewer once the control loads,
 * passing it through an isolated-storage file that is removed again on unload. Callers lay out
 * content through a cursor (CurrentX, CurrentY) kept inside a margin rectangle. NewPage must run
 * before SetMargine, PrtTxt or PrtImg, since these read the current page or its XGraphics. Bitmaps
 * are re-encoded as JPEG with FluxJpeg so PDFsharp can load them as an XImage.
 */
using System;
using System.IO;
using System.IO.IsolatedStorage;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;


using PdfSharp.Pdf;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Internal;

using System.Windows.Media.Imaging;
using FluxJpeg.Core;
using FluxJpeg.Core.Encoder;

using C1.Silverlight.PdfViewer;

namespace SilverlightPrinter
{
    public partial class PrintPreview : UserControl
    {
        /// <summary>
        /// The same storage name is deleted both at construction and on unload, so the viewer never
        /// picks up a file left by an earlier run.
        /// </summary>
        string Filename = "teststore.pdf";
        string DefaultFontName = "msgothic";
        double DefaultFontSize = 12;

        IsolatedStorageFile store;
        PdfDocument document =null;
        PdfPage page = null;
        XGraphics gfx =null;
        XFont font = null;


        /// <summary>
        /// Drawing cursor in points. NewPage resets it to the top-left corner of Margine, and
        /// PrtTxt, enter and PrtImg move it forward.
        /// </summary>
        double CurrentX;
        double CurrentY;
        Rect Margine;

        public PrintPreview()
        {
            InitializeComponent();
            InitPdfDocument();
            this.Loaded += new RoutedEventHandler(PrintPreview_Loaded);
            this.Unloaded += new RoutedEventHandler(PrintPreview_Unloaded);
        }

        void InitPdfDocument()
        {
            store = IsolatedStorageFile.GetUserStoreForApplication();
            if(store.FileExists(Filename)) store.DeleteFile(Filename);

            document = new PdfDocument();
            document.Info.Title = "Silverlight Printer";
            document.Info.Author = "jalridor";
            document.Info.Subject = "Created with Silverlight Printer";
            document.Info.Keywords = "Silverlight, Printer";
            // An empty name and zero size make SetFont choose the defaults, so a font exists
            // before any caller picks one.
            SetFont("", 0);
        }

        void PrintPreview_Loaded(object sender, RoutedEventArgs e)
        {
            // The document is saved in full and the stream closed before it is reopened for
            // reading, so the viewer sees a complete file. A document with no page yet gets a blank
            // one, because PDFsharp saves no document without pages.
            if(document.PageCount == 0) document.AddPage();
            using(IsolatedStorageFileStream stream = store.CreateFile(Filename))
            {
                document.Save(stream);
            }

            using(IsolatedStorageFileStream stream = store.OpenFile(Filename, System.IO.FileMode.Open ) )
            {
                C1PdfViewer1.LoadDocument(stream);
            }


        }

        void PrintPreview_Unloaded(object sender, RoutedEventArgs e)
        {
            if(store.FileExists(Filename)) store.DeleteFile(Filename);
            store.Dispose();
        }

        public void SetMargine(double top , double Bottom, double Left, double Right)
        {
            Point pStart = new Point(Left, top );
            // The right and bottom margins are taken from the page edges. On a 595 by 842 point
            // page with 15 on each side, the rectangle runs from (15,15) to (580,827), which makes
            // it 565 wide and 812 high.
            Point pGoal = new Point( page.Width.Point - Right, page.Height.Point - Bottom);
            Margine = new Rect(pStart, pGoal);
        }

        public void NewPage()
        {
            // The page has to be assigned before SetMargine runs, because the margins are computed
            // from its size. The XGraphics is then created for this page, so all later drawing
            // lands on it.
            page = document.AddPage();
            SetMargine(15,15,15,15);
            CurrentX = Margine.Left;
            CurrentY = Margine.Top;

            gfx = XGraphics.FromPdfPage(page);
        }

        public void SetFont(string FontName, double FontSize )
        {
            // Set font encoding to unicode
            XPdfFontOptions options = new XPdfFontOptions(PdfFontEncoding.Unicode,
                   PdfFontEmbedding.Default);

   
            if(FontName == "") FontName = DefaultFontName;
            // Zero or negative sizes fall back to DefaultFontSize (12).
            if(FontSize <= 0) FontSize = DefaultFontSize;
            font = new XFont(FontName, FontSize,XFontStyleEx.Regular, options);

        }

        public Size PageSize()
        {
            // This is the printable area inside the margins, not the full page size.
            return new Size(){Height = Margine.Height, Width = Margine.Width};
        }

        public void PrtTxt( double AfterLineSpacing, string strTxt)
        {
            gfx.DrawString(strTxt, font,XBrushes.Black,
                CurrentX, CurrentY);
            enter(AfterLineSpacing);
        }

        public void enter(double AfterLineSpacing )
        {
            // The line advance scales the font height. With a height of 16 and AfterLineSpacing of
            // 1.5, CurrentY moves down by 24, and X returns to the left margin.
            int height = font.Height;
            CurrentY += height * AfterLineSpacing;
            CurrentX = Margine.Left;
            
        }

        public void PrtTable()
        {
        }

        public void PrtImg( System.Windows.Media.Imaging.WriteableBitmap wb)
        {
            // The JPEG bytes come back as Base64 and are decoded here into the same byte sequence
            // for XImage.FromStream.
            byte[] buff = Convert.FromBase64String(GetBase64Image(wb));

            using (MemoryStream ms = new MemoryStream(buff))
            {
                XImage image = XImage.FromStream(ms);
                gfx.DrawImage(image, CurrentX, CurrentY );
                // The cursor moves by the image's size in points along both axes.
                CurrentY += image.PointHeight;
                CurrentX += image.PointWidth;
            }

        }


        private string GetBase64Image(WriteableBitmap bitmap)
        {
            int width = bitmap.PixelWidth, height = bitmap.PixelHeight; //Extract width & height
            int bands = 3; //RGB
            byte[][,] raster = new byte[bands][,]; //3 Dimention

            for (int i = 0; i < bands; i++)
            {
                raster[i] = new byte[width, height];        //Create new Byte array for each RGB
            }


            //populate array from bitmap data
            for (int row = 0; row < height; row++)
            {
                for (int col = 0; col < width; col++)
                {
                    //Convert Colour code from Hex to R, G, B and store
                    int i = bitmap.Pixels[width * row + col];
                    // Each Silverlight pixel is a packed ARGB int, and the byte cast keeps only
                    // the low 8 bits after each shift. For example, 0xFF336699 gives R 0x33, G
                    // 0x66 and B 0x99, and alpha is dropped.
                    raster[0][col, row] = (byte)(i >> 16);
                    raster[1][col, row] = (byte)(i >> 8);
                    raster[2][col, row] = (byte)(i >> 0);
                }
            }

            //Encode the Raster array to a Jpeg Image Array Object.
            FluxJpeg.Core.ColorModel cm = new FluxJpeg.Core.ColorModel() { colorspace = ColorSpace.RGB };
            FluxJpeg.Core.Image img = new FluxJpeg.Core.Image(cm, raster);

            MemoryStream m = new MemoryStream(); //Stream to recieve Image
            // A quality of 100 requests the highest JPEG quality.
            JpegEncoder encoder = new JpegEncoder(img, 100, m); //Encode
            encoder.Encode();

            // Encoding leaves the position at the end of the stream, so without this rewind Read
            // would copy nothing.
            m.Seek(0, SeekOrigin.Begin);        //Reset the Reader
            byte[] b = new byte[m.Length];      //Create a Buffer
            m.Read(b, 0, (int)m.Length); //Read the Byte from Stream
            return Convert.ToBase64String(b, 0, b.Length); //Convert byte to Base64 string
        }
    }
}
