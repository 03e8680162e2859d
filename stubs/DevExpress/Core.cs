// Stand-in for DevExpress WPF core (windows, message box, splash screen, tabs) and the XAML
// namespaces the views use. Not the real product: only what the project calls, nothing draws.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/core", "DevExpress.Xpf.Core")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/docking", "DevExpress.Xpf.Docking")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/bars", "DevExpress.Xpf.Bars")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors.Settings")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/layoutcontrol", "DevExpress.Xpf.LayoutControl")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/pdf", "DevExpress.Xpf.PdfViewer")]

namespace DevExpress.Xpf.Core
{
    public class DXWindow : Window
    {
        public bool ShowBorder { get; set; } = true;
    }

    public static class DXMessageBox
    {
        /// <summary>
        /// Shows the plain WPF MessageBox, not the themed DevExpress message box window.
        /// </summary>
        public static MessageBoxResult Show(string messageBoxText) => MessageBox.Show(messageBoxText);
        public static MessageBoxResult Show(string messageBoxText, string caption) => MessageBox.Show(messageBoxText, caption);
    }

    /// <summary>One splash window at a time; SetState hands the text to the window as its DataContext.</summary>
    public static class DXSplashScreen
    {
        static Window ventana;
        public static bool IsActive => ventana != null;

        public static void Show<T>() where T : Window, new()
        {
            // Creates and shows the window on the calling thread, whereas the DevExpress
            // DXSplashScreen runs the splash screen on a separate thread.
            ventana = new T();
            ventana.Show();
        }

        public static void SetState(object state)
        {
            if (ventana != null) ventana.DataContext = state;
        }

        public static void Close()
        {
            ventana?.Close();
            ventana = null;
        }
    }

    public class DXTabItem : TabItem { }
}

namespace DevExpress.Xpf.PdfViewer
{
    public class PdfViewerControl : Control
    {
        public object DocumentSource { get; set; }
        public DevExpress.Xpf.DocumentViewer.CommandProvider CommandProvider { get; set; } = new DevExpress.Xpf.DocumentViewer.CommandProvider();
    }
}

namespace DevExpress.Xpf.DocumentViewer
{
    public class CommandProvider { }
}

namespace DevExpress.Xpf.Printing
{
    public class DocumentPreviewControl : Control
    {
        public object Model { get; set; }
    }
}

namespace DevExpress.Xpf.LayoutControl
{
    public class LayoutItem : ContentControl
    {
        public object Label { get; set; }
    }

    public class LayoutGroup : StackPanel { }
}
