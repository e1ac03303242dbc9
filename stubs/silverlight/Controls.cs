// Stand-in for the Silverlight runtime: controls, bitmaps and the browser bridge that SilverlightPrinter uses.
namespace System.Windows.Controls
{
    public class UserControl : FrameworkElement
    {
        public UIElement Content { get; set; }
    }

    public class Panel : FrameworkElement
    {
        public List<UIElement> Children { get; } = new();
    }

    public class Grid : Panel { }
}

namespace System.Windows.Media.Imaging
{
    public class WriteableBitmap(int pixelWidth, int pixelHeight)
    {
        public int PixelWidth { get; } = pixelWidth;
        public int PixelHeight { get; } = pixelHeight;
        /// <summary>Packed ARGB, row by row.</summary>
        public int[] Pixels { get; } = new int[pixelWidth * pixelHeight];
    }
}

namespace System.Windows.Browser
{
    public static class HtmlPage
    {
        public static HtmlWindow Window { get; } = new();
    }

    /// <summary>The page's window: a script it is given goes to standard error, as the page's console would show it.</summary>
    public class HtmlWindow
    {
        public object Eval(string code)
        {
            Console.Error.WriteLine(code);
            return null;
        }
    }
}

// Namespaces that SilverlightPrinter's files name in their usings and use nothing from.
namespace System.Windows.Ink
{
    public class Stroke { }
}

namespace System.Windows.Media.Animation
{
    public class Storyboard { }
}
