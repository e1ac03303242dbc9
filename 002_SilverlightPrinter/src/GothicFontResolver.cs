using System.IO;
using PdfSharp.Fonts;

namespace SilverlightPrinter
{
    /// <summary>
    /// PDFsharp finds no fonts by itself here: IPAGothic (Debian's fonts-ipafont-gothic, metric-compatible with
    /// MS Gothic) serves the default "msgothic" and any other family.
    /// </summary>
    class GothicFontResolver : IFontResolver
    {
        const string Face = "IPAGothic";
        const string FontFile = "/usr/share/fonts/opentype/ipafont-gothic/ipag.ttf";

        public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic) => new FontResolverInfo(Face);

        public byte[] GetFont(string faceName) => File.ReadAllBytes(FontFile);
    }

    public partial class PrintPreview
    {
        // Set once, before the first XFont is made.
        static PrintPreview()
        {
            if (GlobalFontSettings.FontResolver == null) GlobalFontSettings.FontResolver = new GothicFontResolver();
        }
    }
}
