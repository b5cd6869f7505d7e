using System;
using System.Windows.Forms;
using CalraVia.Protocol.ProtocolManager.Model.Tests;

namespace calravia.GUIMaster.GUIControls
{
    /// <summary>
    /// The Modbus tests of the device: the list of tests and the parameters of the selected one.
    /// </summary>
    internal class ModbusTestControl : UserControl
    {
        private readonly ListBox _testList = new ListBox();
        private readonly PrpModbusTest _prpModbusTest = new PrpModbusTest();

        internal event EventHandler SelectedTestChanged;

        internal ModbusTestControl()
        {
            _testList.Dock = DockStyle.Left;
            _testList.Width = 180;
            _testList.DisplayMember = "Name";
            _testList.SelectedIndexChanged += TestList_SelectedIndexChanged;
            _prpModbusTest.Dock = DockStyle.Fill;
            Controls.Add(_prpModbusTest);
            Controls.Add(_testList);
        }

        /// <summary>
        /// The test chosen in the list, null when none is
        /// </summary>
        internal Test SelectedTest
        {
            get { return _testList.SelectedItem as Test; }
        }

        internal void Init(Tests tests)
        {
            _testList.Items.Clear();
            foreach (Test test in tests)
            {
                _testList.Items.Add(test);
            }
        }

        private void TestList_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (SelectedTest != null)
            {
                _prpModbusTest.Populate(SelectedTest);
            }
            if (SelectedTestChanged != null)
            {
                SelectedTestChanged(this, e);
            }
        }
    }
}
