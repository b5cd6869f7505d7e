/*
 * Handles the drag query of every FrameworkElement. When IsEnabled and native drag are on, it uses
 * reflection to set the Telerik desktop drag provider's current window host to RootVisual. The
 * static constructor runs on first use of any static member, such as setting IsEnabled; it
 * registers the class handlers and looks up two non-public properties.
 */
using System;
using Telerik.Windows.Controls.DragDrop;
using System.Windows;
using System.Windows.Media;
using Telerik.Windows.Controls;
using System.Reflection;

namespace calravia.GUIMaster
{
    public class DragDropDockWorkaround
    {
        public static bool IsEnabled { get; set; }
        public static Visual RootVisual { get; set; }

        private static PropertyInfo DragProvider { get; set; }
        private static PropertyInfo CurrentHost { get; set; }

        static DragDropDockWorkaround()
        {
            EventManager.RegisterClassHandler(typeof(FrameworkElement), RadDragAndDropManager.DragQueryEvent, new EventHandler<DragDropQueryEventArgs>(OnDragQuery));
            EventManager.RegisterClassHandler(typeof(FrameworkElement), FrameworkElement.UnloadedEvent, new RoutedEventHandler(OnElementUnloaded));

            if (RadDragAndDropManager.EnableNativeDrag)
            {
                if (DragProvider == null || CurrentHost == null)
                {

                    // The provider type name comes from swapping the class name inside the
                    // assembly-qualified name. GetType with true throws if that type is absent.
                    DragProvider = typeof(RadDragAndDropManager).GetProperty("DragDropProvider", BindingFlags.NonPublic | BindingFlags.Static);
                    var soucreName = typeof(RadDragAndDropManager).AssemblyQualifiedName.Replace("RadDragAndDropManager", "DesktopDragDropProvider");
                    var type = Type.GetType(soucreName, true);
                    CurrentHost = type.GetProperty("CurrentWindowHost", BindingFlags.NonPublic | BindingFlags.Instance);
                }
            }
        }

        private static void OnElementUnloaded(object sender, RoutedEventArgs e)
        {
            // Marks every Unloaded event handled, so instance handlers added without
            // handledEventsToo are not invoked.
            e.Handled = true;
        }

        private static void OnDragQuery(object sender, DragDropQueryEventArgs e)
        {
            if (IsEnabled && RadDragAndDropManager.EnableNativeDrag)
            {
                if (e.Options.Status == DragStatus.DragQuery && RootVisual != null)
                {
                    CurrentHost.SetValue(DragProvider.GetValue(null, null), RootVisual, null);
                }
            }
        }
    }
}
