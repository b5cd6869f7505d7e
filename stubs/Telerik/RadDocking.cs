// Stand-in for Telerik.Windows.Controls.RadDocking (Telerik UI for WPF docking), which no registry serves:
// a DockPanel with the split containers docked at their initial positions around the document host.
// Pin/Unpin are raised when a pane inside is pinned or unpinned.
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Telerik.Windows.Controls.Docking;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Docks the split containers in a plain DockPanel at their InitialPosition, and any other
    /// UIElement item at the left; the document host is added last, so it fills the rest. Unlike
    /// Telerik's docking, there are no splitters, floating or dragging.
    /// </summary>
    [ContentProperty("Items")]
    public class RadDocking : ContentControl
    {
        private readonly DockPanel _panel = new DockPanel();
        private object _documentHost;

        public event EventHandler<StateChangeEventArgs> Pin;
        public event EventHandler<StateChangeEventArgs> Unpin;

        public RadDocking()
        {
            Items = new ObservableCollection<object>();
            Items.CollectionChanged += (s, e) => Arrange();
            Content = _panel;
        }

        public ObservableCollection<object> Items { get; private set; }

        public object DocumentHost
        {
            get { return _documentHost; }
            set
            {
                _documentHost = value;
                Arrange();
            }
        }

        internal void RaisePinChanged(RadPane pane)
        {
            EventHandler<StateChangeEventArgs> handler = pane.IsPinned ? Pin : Unpin;
            if (handler != null)
            {
                handler(this, new StateChangeEventArgs(new[] { pane }));
            }
        }

        private void Arrange()
        {
            _panel.Children.Clear();
            foreach (object item in Items)
            {
                UIElement element = item as UIElement;
                if (element == null)
                {
                    continue;
                }
                RadSplitContainer container = item as RadSplitContainer;
                DockState position = container != null ? container.InitialPosition : DockState.DockedLeft;
                DockPanel.SetDock(element, ToDock(position));
                _panel.Children.Add(element);
            }
            UIElement host = _documentHost as UIElement;
            if (host != null)
            {
                _panel.Children.Add(host);
            }
        }

        private static Dock ToDock(DockState position)
        {
            switch (position)
            {
                case DockState.DockedRight:
                    return Dock.Right;
                case DockState.DockedTop:
                    return Dock.Top;
                case DockState.DockedBottom:
                    return Dock.Bottom;
                default:
                    return Dock.Left;
            }
        }
    }
}
