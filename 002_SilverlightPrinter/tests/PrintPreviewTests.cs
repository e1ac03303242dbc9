/*
 * Checks App and PrintPreview only from outside, through what the viewer in the root Grid receives
 * and what reaches isolated storage and standard error. Each test builds a fresh App with Start,
 * whose constructor makes it Application.Current, so the host calls that follow act on that test's
 * RootVisual. Positions are read back with PdfPig in PDF points, with y growing upward.
 */
using System.IO.IsolatedStorage;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using BitMiracle.LibJpeg;
using C1.Silverlight.PdfViewer;
using PdfSharp.Drawing;
using SilverlightPrinter;
using UglyToad.PdfPig;
using Xunit;

// Through App and PrintPreview as the host joins them: start, draw, put on the page (Loaded), take off (Unloaded).
public class PrintPreviewTests
{
    const string Filename = "teststore.pdf";

    static (App, PrintPreview, C1PdfViewer) Start()
    {
        var app = new App();
        SilverlightHost.Start(app);
        var preview = (PrintPreview)app.RootVisual;
        return (app, preview, (C1PdfViewer)((Grid)preview.Content).Children[0]);
    }

    [Fact]
    public void StartupMakesAPrintPreviewHoldingTheViewerTheRootVisual()
    {
        var (app, preview, _) = Start();
        Assert.Same(app, Application.Current);
        Assert.IsType<PrintPreview>(app.RootVisual);
        Assert.IsType<C1PdfViewer>(Assert.Single(Assert.IsType<Grid>(preview.Content).Children));
    }

    [Fact]
    public void TextPrintedOnAPageIsInThePdfTheViewerGetsLineByLine()
    {
        var (_, preview, viewer) = Start();
        preview.NewPage();
        // The printable area is the page less a 15-point margin per side: 595 - 30 = 565 and 842 -
        // 30 = 812.
        Assert.Equal((565.0, 812.0), (preview.PageSize().Width, preview.PageSize().Height));
        preview.PrtTxt(1.5, "Factura G1");
        preview.PrtTxt(1, "Total 2988.00");
        SilverlightHost.Load();
        SilverlightHost.Unload();

        using var pdf = PdfDocument.Open(viewer.Document);
        // Grouping words by baseline and sorting descending lists the lines from top to bottom.
        var lines = pdf.GetPage(1).GetWords().GroupBy(w => w.Letters[0].StartBaseLine.Y).OrderByDescending(g => g.Key).ToList();
        Assert.Equal(["Factura G1", "Total 2988.00"], lines.Select(l => string.Join(" ", l.Select(w => w.Text))));
        int height = new XFont("msgothic", 12).Height;
        Assert.Equal(842 - 15, lines[0].Key, 1);
        // The first baseline is at the top margin, 842 - 15 = 827; the next drops by the font
        // height times 1.5, the factor passed with the line above it.
        Assert.Equal(842 - 15 - height * 1.5, lines[1].Key, 1);
        Assert.Equal(15, lines[1].First().Letters[0].StartBaseLine.X, 1);
    }

    [Fact]
    public void PrtImgPutsAJpegOfTheBitmapAtTheCursor()
    {
        var (_, preview, viewer) = Start();
        preview.NewPage();
        var bitmap = new WriteableBitmap(40, 20);
        Array.Fill(bitmap.Pixels, unchecked((int)0xFF336699));
        preview.PrtImg(bitmap);
        SilverlightHost.Load();
        SilverlightHost.Unload();

        using var pdf = PdfDocument.Open(viewer.Document);
        var image = Assert.Single(pdf.GetPage(1).GetImages());
        Assert.Equal((40, 20), (image.WidthInSamples, image.HeightInSamples));
        Assert.Contains("DCTDecode", image.ImageDictionary.ToString());
        // On a fresh page the image's top left is the cursor, at the left and top margins.
        Assert.Equal((15, 842 - 15), (image.Bounds.Left, image.Bounds.Top));
        using var jpeg = new JpegImage(new MemoryStream(image.RawBytes.ToArray()));
        var pixel = jpeg.GetRow(10)[20];
        // 0xFF336699 is opaque red 0x33, green 0x66, blue 0x99; row 10, column 20 is mid-image,
        // and the ±3 range allows for JPEG's lossy rounding.
        Assert.All(new[] { (0x33, 0), (0x66, 1), (0x99, 2) }, c => Assert.InRange(pixel[c.Item2], c.Item1 - 3, c.Item1 + 3));
    }

    [Fact]
    public void LoadedHandsTheViewerTheWholeDocumentAndUnloadedDeletesTheFile()
    {
        var (_, preview, viewer) = Start();
        preview.NewPage();
        preview.PrtTxt(1, "uno");
        preview.NewPage();
        preview.PrtTxt(1, "dos");
        SilverlightHost.Load();

        Assert.Equal(2, viewer.PageCount);
        using (var store = IsolatedStorageFile.GetUserStoreForApplication())
        using (var file = store.OpenFile(Filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
        {
            var saved = new MemoryStream();
            file.CopyTo(saved);
            Assert.Equal(saved.ToArray(), viewer.Document);
        }
        SilverlightHost.Unload();
        using (var store = IsolatedStorageFile.GetUserStoreForApplication())
            Assert.False(store.FileExists(Filename));
    }

    [Fact]
    public void LoadedWithNoPageShowsABlankPage()
    {
        var (_, _, viewer) = Start();
        SilverlightHost.Load();
        SilverlightHost.Unload();
        Assert.Equal(1, viewer.PageCount);
    }

    [Fact]
    public void AnErrorInAHandlerIsHandledAndReportedToThePageOnceTheDispatcherRuns()
    {
        var (_, preview, _) = Start();
        // This handler runs alongside PrintPreview's own Loaded handler; Load would rethrow its
        // exception unless App's UnhandledException handler marks it handled.
        preview.Loaded += (sender, e) => throw new InvalidOperationException("Sin impresora");
        var page = new StringWriter();
        var console = Console.Error;
        // Standard error is restored in finally so that a failed assertion doesn't leave later
        // tests writing to the StringWriter.
        Console.SetError(page);
        try
        {
            SilverlightHost.Load();
            // Load returns without reporting anything; the report appears only after RunDispatcher
            // runs the work queued on the dispatcher.
            Assert.Equal("", page.ToString());
            SilverlightHost.RunDispatcher();
        }
        finally
        {
            Console.SetError(console);
        }
        SilverlightHost.Unload();
        Assert.StartsWith("throw new Error(\"Unhandled Error in Silverlight Application Sin impresora", page.ToString());
    }
}
