// Stand-in for Telerik.Windows.Controls.RadPane (Telerik UI for WPF), which no registry serves:
// a tab with its title and a pin button; an unpinned pane hides its content, and the docking raises Pin/Unpin.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// A tab whose header is the title text and a toggle bound to IsPinned. Unlike Telerik's pane,
    /// unpinning only collapses the content in place rather than moving the pane to an auto-hide
    /// strip, and CanFloat, CanUserClose, CanDockInDocumentHost and ContextMenuTemplate change
    /// nothing.
    /// </summary>
    public class RadPane : TabItem
    {
        public static readonly DependencyProperty IsPinnedProperty = DependencyProperty.Register(
            "IsPinned", typeof(bool), typeof(RadPane), new FrameworkPropertyMetadata(true,
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsPinnedChanged));

        private readonly TextBlock _title = new TextBlock();

        public RadPane()
        {
            ToggleButton pin = new ToggleButton { Content = "pin", Margin = new Thickness(4, 0, 0, 0) };
            pin.SetBinding(ToggleButton.IsCheckedProperty, new Binding("IsPinned") { Source = this });
            StackPanel header = new StackPanel { Orientation = Orientation.Horizontal };
            header.Children.Add(_title);
            header.Children.Add(pin);
            Header = header;
        }

        public object Title
        {
            get { return _title.Text; }
            set { _title.Text = value == null ? null : value.ToString(); }
        }

        public bool IsPinned
        {
            get { return (bool)GetValue(IsPinnedProperty); }
            set { SetValue(IsPinnedProperty, value); }
        }

        public bool CanFloat { get; set; }

        public bool CanUserClose { get; set; }

        public bool CanDockInDocumentHost { get; set; }

        public DataTemplate ContextMenuTemplate { get; set; }

        protected override void OnContentChanged(object oldContent, object newContent)
        {
            base.OnContentChanged(oldContent, newContent);
            ShowContent();
        }

        private static void OnIsPinnedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            RadPane pane = (RadPane)d;
            pane.ShowContent();
            DependencyObject parent = LogicalTreeHelper.GetParent(pane);
            while (parent != null && !(parent is RadDocking))
            {
                parent = LogicalTreeHelper.GetParent(parent);
            }
            if (parent != null)
            {
                ((RadDocking)parent).RaisePinChanged(pane);
            }
        }

        private void ShowContent()
        {
            UIElement content = Content as UIElement;
            if (content != null)
            {
                content.Visibility = IsPinned ? Visibility.Visible : Visibility.Collapsed;
            }
        }
    }
}
