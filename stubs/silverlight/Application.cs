// Stand-in for the Silverlight runtime (System.Windows), which can't be had here: only the members that
// SilverlightPrinter uses, plus SilverlightHost, which does the browser plug-in's part.
namespace System.Windows
{
    public delegate void StartupEventHandler(object sender, StartupEventArgs e);

    public delegate void RoutedEventHandler(object sender, RoutedEventArgs e);

    public class StartupEventArgs : EventArgs { }

    public class RoutedEventArgs : EventArgs { }

    public class ApplicationUnhandledExceptionEventArgs(Exception ex, bool handled) : EventArgs
    {
        public Exception ExceptionObject { get; } = ex;
        public bool Handled { get; set; } = handled;
    }

    public class Application
    {
        public static Application Current { get; private set; }
        public UIElement RootVisual { get; set; }
        public event StartupEventHandler Startup;
        public event EventHandler Exit;
        public event EventHandler<ApplicationUnhandledExceptionEventArgs> UnhandledException;

        public Application() => Current = this;

        internal void OnStartup() => Startup?.Invoke(this, new StartupEventArgs());
        internal bool OnUnhandledException(Exception ex)
        {
            var args = new ApplicationUnhandledExceptionEventArgs(ex, false);
            UnhandledException?.Invoke(this, args);
            return args.Handled;
        }
    }

    public class Deployment
    {
        public static Deployment Current { get; } = new();
        public Dispatcher Dispatcher { get; } = new();
    }

    /// <summary>Work queued for the UI thread; the host runs it.</summary>
    public class Dispatcher
    {
        readonly Queue<Action> queue = new();
        public void BeginInvoke(Action a) { lock (queue) queue.Enqueue(a); }
        internal bool TryDequeue(out Action a) { lock (queue) return queue.TryDequeue(out a); }
    }

    public class UIElement { }

    public class FrameworkElement : UIElement
    {
        public event RoutedEventHandler Loaded;
        public event RoutedEventHandler Unloaded;
        internal void OnLoaded() => Loaded?.Invoke(this, new RoutedEventArgs());
        internal void OnUnloaded() => Unloaded?.Invoke(this, new RoutedEventArgs());
    }

    /// <summary>
    /// The browser plug-in's part: starts the application, puts its RootVisual on the page and takes it off,
    /// runs the dispatcher's queue; an exception thrown by a handler goes to Application.UnhandledException
    /// and is thrown on only when that leaves it unhandled.
    /// </summary>
    public static class SilverlightHost
    {
        public static void Start(Application app) => Guard(app.OnStartup);
        public static void Load() => Guard(() => (Application.Current.RootVisual as FrameworkElement)?.OnLoaded());
        public static void Unload() => Guard(() => (Application.Current.RootVisual as FrameworkElement)?.OnUnloaded());

        public static void RunDispatcher()
        {
            while (Deployment.Current.Dispatcher.TryDequeue(out var work)) Guard(work);
        }

        static void Guard(Action handler)
        {
            try { handler(); }
            catch (Exception ex) when (Application.Current.OnUnhandledException(ex)) { }
        }
    }

    public struct Point(double x, double y)
    {
        public double X { get; set; } = x;
        public double Y { get; set; } = y;
    }

    public struct Size
    {
        public double Width { get; set; }
        public double Height { get; set; }
    }

    public struct Rect(Point a, Point b)
    {
        public double Left { get; } = Math.Min(a.X, b.X);
        public double Top { get; } = Math.Min(a.Y, b.Y);
        public double Width { get; } = Math.Abs(b.X - a.X);
        public double Height { get; } = Math.Abs(b.Y - a.Y);
    }
}
