/*
 * Lets the user run a network device search without freezing the window, then drag a found device
 * out of the list. The search button stays disabled while the manager searches, and the returned
 * list replaces the list view's items.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalraVia.GUI.PlantManager.Model;

namespace CalraVia.GUI.UPNPSearcher.GUI
{
    /// <summary>
    /// Searcher panel: searches the network and lists the devices found, dragged on the plant manager.
    /// </summary>
    public partial class UPNPSearcherUserControl : UserControl
    {
        #region Private Members
        private readonly UPNPSearcherManager _manager;
        #endregion

        internal UPNPSearcherUserControl(UPNPSearcherManager manager)
        {
            InitializeComponent();
            _manager = manager;
        }

        private async void SearchButton_Click(object sender, RoutedEventArgs e)
        {
            searchButton.IsEnabled = false;
            // Search blocks for the whole search timeout, so it runs on a pool thread; the await
            // comes back on the UI thread, which the next lines need to touch the controls.
            List<Device> devices = await Task.Run(() => _manager.Search());
            devicesListView.ItemsSource = devices;
            searchButton.IsEnabled = true;
        }

        private void DevicesListView_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            Device device = devicesListView.SelectedItem as Device;
            // Without the button check, any mouse move over a selected row would start a drag.
            if (e.LeftButton != MouseButtonState.Pressed || device == null)
                return;

            // The data format is typeof(Device), so a drop target must ask for that same type to
            // read the device back.
            DragDrop.DoDragDrop(devicesListView, new DataObject(typeof(Device), device), DragDropEffects.Copy);
        }
    }
}
