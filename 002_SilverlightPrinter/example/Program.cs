// Does the Silverlight host's part for App, and no more: starts it, draws on the root PrintPreview as the
// page would, puts it on the page (the viewer gets the document) and takes it off again.
// `Example FILE.pdf` writes the PDF that the viewer holds to FILE.pdf; with no file nothing is drawn, and
// the viewer gets one blank page.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using C1.Silverlight.PdfViewer;
using SilverlightPrinter;

var app = new App();
SilverlightHost.Start(app);
var preview = (PrintPreview)app.RootVisual;
var viewer = (C1PdfViewer)((Grid)preview.Content).Children[0];

if (args.Length > 0)
{
    preview.NewPage();
    preview.SetFont("", 0);
    preview.PrtTxt(1.5, "Silverlight Printer");
    preview.SetFont("msgothic", 10);
    Size area = preview.PageSize();
    preview.PrtTxt(1.2, $"Área imprimible: {area.Width} x {area.Height} puntos");
    preview.PrtTxt(1.2, "Factura G1 — 請求書");
    var bitmap = new WriteableBitmap(160, 80);
    for (int y = 0; y < bitmap.PixelHeight; y++)
        for (int x = 0; x < bitmap.PixelWidth; x++)
            bitmap.Pixels[y * bitmap.PixelWidth + x] = unchecked((int)0xFF000000) | (x * 255 / bitmap.PixelWidth) << 16 | (y * 255 / bitmap.PixelHeight) << 8 | 0x99;
    preview.PrtImg(bitmap);
}

SilverlightHost.Load();
SilverlightHost.RunDispatcher();
Console.WriteLine($"Páginas: {viewer.PageCount}");
if (args.Length > 0)
    File.WriteAllBytes(args[0], viewer.Document);
SilverlightHost.Unload();
