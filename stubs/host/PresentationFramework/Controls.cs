// Run-time stand-in for WPF's PresentationFramework (see the project file): the control classes the
// Nexus plug-in's types derive from or hold, without any rendering.
using System.Reflection;
using System.Windows.Threading;

[assembly: AssemblyVersion("4.0.0.0")]

namespace System.Windows
{
    public class FrameworkElement : DispatcherObject
    {
        public object DataContext { get; set; }
    }

    public class Window : Controls.ContentControl
    {
        public string Title { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }
        /// <summary>
        /// ShowDialog always throws here, whereas WPF opens a modal window and returns its dialog
        /// result.
        /// </summary>
        public bool? ShowDialog() => throw new NotSupportedException("No windows under the stand-in");
    }

    public static class Application
    {
        /// <summary>
        /// Empty here; WPF loads the component's XAML.
        /// </summary>
        public static void LoadComponent(object component, Uri resourceLocator) { }
    }
}

namespace System.Windows.Controls
{
    public class Control : FrameworkElement { }
    public class ContentControl : Control { public object Content { get; set; } }
    public class UserControl : ContentControl { }
    public class HeaderedContentControl : ContentControl { public object Header { get; set; } }
    public class TabItem : HeaderedContentControl { }
    public class TabControl : Control { }
    public class Button : ContentControl { }
    public class TextBox : Control { public string Text { get; set; } public bool AcceptsReturn { get; set; } }
}
