// Stand-in for Telerik.Windows.Controls.RadSplitContainer (Telerik UI for WPF), which no registry serves:
// its pane groups share its room in one column.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using Telerik.Windows.Controls.Docking;

namespace Telerik.Windows.Controls
{
    /// <summary>
    /// Stacks its pane groups in equal rows of one column, with no splitters to resize them as
    /// Telerik's has.
    /// </summary>
    [ContentProperty("Items")]
    public class RadSplitContainer : ContentControl
    {
        private readonly UniformGrid _grid = new UniformGrid { Columns = 1 };

        public RadSplitContainer()
        {
            Items = new ObservableCollection<object>();
            Items.CollectionChanged += (s, e) =>
            {
                _grid.Children.Clear();
                foreach (object item in Items)
                {
                    UIElement element = item as UIElement;
                    if (element != null)
                    {
                        _grid.Children.Add(element);
                    }
                }
            };
            Content = _grid;
        }

        public ObservableCollection<object> Items { get; private set; }

        public DockState InitialPosition { get; set; }
    }
}
