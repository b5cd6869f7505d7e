// Stand-in for the drag-drop manager of Telerik UI for WPF (Telerik.Windows.Controls.DragDrop), which no
// registry serves: the query event, the native-drag switch and the desktop provider with its window host,
// as the docking workaround reaches them (the provider's host by reflection). It starts no drags itself.
using System;
using System.Windows;
using System.Windows.Media;

namespace Telerik.Windows.Controls.DragDrop
{
    public enum DragStatus
    {
        None,
        DragQuery,
        DragInProgress,
        DragComplete,
        DragCancel
    }

    public class DragDropOptions
    {
        public DragStatus Status { get; set; }
    }

    public class DragDropQueryEventArgs : RoutedEventArgs
    {
        public DragDropQueryEventArgs(RoutedEvent routedEvent, object source, DragDropOptions options)
            : base(routedEvent, source)
        {
            Options = options;
        }

        public DragDropOptions Options { get; private set; }
    }

    public static class RadDragAndDropManager
    {
        public static readonly RoutedEvent DragQueryEvent = EventManager.RegisterRoutedEvent(
            "DragQuery", RoutingStrategy.Bubble, typeof(EventHandler<DragDropQueryEventArgs>), typeof(RadDragAndDropManager));

        private static readonly DesktopDragDropProvider _provider = new DesktopDragDropProvider();

        public static bool EnableNativeDrag { get; set; }

        private static DesktopDragDropProvider DragDropProvider
        {
            get { return _provider; }
        }
    }

    internal class DesktopDragDropProvider
    {
        private Visual CurrentWindowHost { get; set; }
    }
}
