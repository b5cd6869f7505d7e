/*
 * Shows a dialog that lists Modbus tests and runs the selected one. Init must be called after
 * construction: it stores the ProtocolManager, themes the form, fills the test control and
 * subscribes to events. UnInit removes them again. A run happens in two ways. The Run button
 * executes the test through the ProtocolManager and reports the outcome. In addition, the static
 * TestSimulator events may start and end runs from other threads, and these are marshalled to the
 * UI thread before the form reacts. A running flag, set through SetRunningStatus, disables both
 * buttons and suppresses selection handling while a test is active.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using calravia.GUIMaster.Utilities;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Model;
using CalraVia.Protocol.ProtocolManager.Model.Tests;

namespace calravia.GUIMaster
{
    internal class ModbusTestForm : DevComponents.DotNetBar.Office2007Form
    {
        /// <summary>
        /// True while a test is active. While it is set, a selection change does not re-enable the
        /// buttons.
        /// </summary>
        private bool _isTestRunning;
        private ProtocolManager _protocolManager;
        private System.ComponentModel.IContainer components;
        private TableLayoutPanel tableLayoutPanel1;
        private Janus.Windows.EditControls.UIButton btnRunTest;
        private Janus.Windows.EditControls.UIButton btnExit;
        private Splitter mySplitter;
        private GUIControls.ModbusTestControl modbusTestControl1;

        internal ModbusTestForm()
        {
            InitializeComponent();
            // The Size set here is overridden later, when Init sets 500x400.
            ShowInTaskbar = false;
        }

        internal void Init(Tests tests, ProtocolManager protocolManager)
        {
            _protocolManager = protocolManager;
            // The tags are assigned before ApplyTheme is called on the form.
            InitializeTags();
            SetText();

            Size = new Size(500, 400);

            GenericUtilities.ThemeParser.ApplyTheme(this);

            modbusTestControl1.Init(tests);

            // Run stays disabled until a selection change reaches SetRunningStatus(false), so a
            // test must be selected before it can be run.
            btnRunTest.Enabled = false;
            btnExit.Enabled = true;

            AssignEventHandlers();
        }

        /// <summary>
        /// Must be called once the form is no longer needed. TestSimulator's events are static, so
        /// without this they keep a reference to the form and keep calling its handlers.
        /// </summary>
        internal void UnInit()
        {
            UnassignEventHandlers();
        }

        private void AssignEventHandlers()
        {
            GUIControls.TestSimulator.TestEnded += TestSimulator_TestEnded;
            GUIControls.TestSimulator.TestStarted += TestSimulator_TestStarted;
            modbusTestControl1.SelectedTestChanged += modbusTestControl1_SelectedTestChanged;
        }

        private void UnassignEventHandlers()
        {
            GUIControls.TestSimulator.TestEnded -= TestSimulator_TestEnded;
            GUIControls.TestSimulator.TestStarted -= TestSimulator_TestStarted;
            modbusTestControl1.SelectedTestChanged -= modbusTestControl1_SelectedTestChanged;
        }

        private void TestSimulator_TestStarted(object sender, EventArgs e)
        {
            SafeTestStarted();
        }

        private delegate void SafeTestStartedCallback();

        private void SafeTestStarted()
        {
            // TestSimulator may raise its events on another thread. In that case this method
            // re-enters itself on the UI thread through a blocking Invoke.
            if (InvokeRequired)
            {
                SafeTestStartedCallback d = SafeTestStarted;
                Invoke(d, new object[] { });
                return;
            }

            SetRunningStatus(true);
        }

        private void TestSimulator_TestEnded(GUIControls.TestResult testResult, string testName)
        {
            SafeTestEnded(testResult, testName);
        }

        private delegate void SafeTestEndedCallback(GUIControls.TestResult testResult, string testName);

        private void SafeTestEnded(GUIControls.TestResult testResult, string testName)
        {
            if (InvokeRequired)
            {
                SafeTestEndedCallback d = SafeTestEnded;
                Invoke(d, new object[] { testResult, testName });
                return;
            }

            string sTestTitle = string.Format("Risultato test {0}", testName);
            string sTestResultMessage = null;
            // A result other than the three listed leaves the message null, so the box shows only
            // the title.
            switch (testResult)
            {
                case GUIControls.TestResult.Ok:
                    sTestResultMessage = "Passato";
                    break;
                case GUIControls.TestResult.Ko:
                    sTestResultMessage = "Fallito";
                    break;
                case GUIControls.TestResult.Aborted:
                    sTestResultMessage = "Abortito";
                    break;
            }

            MessageBox.Show(this, sTestResultMessage, sTestTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk);

            // This runs after the message box closes, because MessageBox.Show blocks until the
            // user dismisses it.
            SetRunningStatus(false);
        }

        private void modbusTestControl1_SelectedTestChanged(object sender, EventArgs e)
        {
            if (_isTestRunning)
                return;

            SetRunningStatus(false);
        }

        private void InitializeTags()
        {
            Tag = "standardForm/mainOffice2007Form";
            mySplitter.Tag = "standardForm/splitter";
            tableLayoutPanel1.Tag = "standardForm/tableLayoutPanel";
        }

        private void SetText()
        {
            Text = AppAttributes.SoftwareFriendlyName.Replace('_', ' ');
            btnRunTest.Text = GenericUtilities.GetString("modbusTestForm.button.runTest");
            btnExit.Text = GenericUtilities.GetString("modbusTestForm.button.exit");
        }

        private void btnExit_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void btnRunTest_Click(object sender, EventArgs e)
        {
            string cap = GenericUtilities.GetString("modbusTestForm.message.areYouSure");
            // Choosing Cancel returns before any state changes, and the buttons stay as they were.
            DialogResult dr = MessageBox.Show(this, cap, AppAttributes.SoftwareFriendlyName.Replace('_', ' '), MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation);
            if (dr == DialogResult.Cancel)
                return;
            SetRunningStatus(true);

            string testResultCaption = GenericUtilities.GetString("modbusTestForm.testResult.Caption");
            string testResultMessage = GenericUtilities.GetString("modbusTestForm.testResult.Message");
            // finally restores both buttons whether the test passes, fails or throws. An exception
            // is logged and its message is shown in place of the result.
            try
            {
                Test selectedTest = modbusTestControl1.SelectedTest;
                bool passed = ExecuteTest(selectedTest);
                // The resource string receives the test name and the localized pass/fail word as
                // its two format arguments.
                string res = string.Format(testResultMessage, selectedTest.Name, passed ? GenericUtilities.GetString("modbusTestForm.testResult.Ok") : GenericUtilities.GetString("modbusTestForm.testResult.Ko"));
                MessageBox.Show(this, res, testResultCaption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception ex)
            {
                CalraVia.GUIMasterCommon.LogManager.LogException(ex, "[ModbusTestForm][ExecuteTest]");
                MessageBox.Show(this, ex.Message, testResultCaption, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                SetRunningStatus(false);
            }
        }

        private bool ExecuteTest(Test t)
        {
            object arg = t;
            // The test goes in through arg, and the call may replace arg. Only a ModbusTest coming
            // back with TestResult Ok counts as passed, and any other object or null counts as
            // failed.
            _protocolManager.LaunchInBackground(BackgroundOperationType.OP_LAUNCH_MODBUS_TEST, ref arg);
            var test = arg as ModbusTest;
            if (test == null)
                return false;
            return test.TestResult == Calravia.ModBusLibrary.Library.enErrorSendTest.Ok;
        }

        private void SetRunningStatus(bool isRunning)
        {
            // Both buttons are disabled while running. ControlBox is false, so the dialog offers
            // no way to close until the run ends.
            _isTestRunning = isRunning;
            btnRunTest.Enabled = !isRunning;
            btnExit.Enabled = !isRunning;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The column at 100% absorbs the spare width, which pushes Exit (column 1) and Run Test
        /// (column 2) to the right edge. The table and the splitter dock to the bottom, and the
        /// test control fills the rest. The "$" texts are placeholders that SetText replaces with
        /// localized strings during Init.
        /// </summary>
        private void InitializeComponent()
        {
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(ModbusTestForm));
            tableLayoutPanel1 = new TableLayoutPanel();
            btnRunTest = new Janus.Windows.EditControls.UIButton();
            btnExit = new Janus.Windows.EditControls.UIButton();
            mySplitter = new Splitter();
            modbusTestControl1 = new GUIControls.ModbusTestControl();
            tableLayoutPanel1.SuspendLayout();
            SuspendLayout();

            tableLayoutPanel1.BackColor = Color.Transparent;
            tableLayoutPanel1.ColumnCount = 3;
            tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle());
            tableLayoutPanel1.Controls.Add(btnRunTest, 2, 0);
            tableLayoutPanel1.Controls.Add(btnExit, 1, 0);
            tableLayoutPanel1.Dock = DockStyle.Bottom;
            tableLayoutPanel1.Location = new Point(0, 302);
            tableLayoutPanel1.Name = "tableLayoutPanel1";
            tableLayoutPanel1.RowCount = 1;
            tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            tableLayoutPanel1.Size = new Size(537, 54);
            tableLayoutPanel1.TabIndex = 0;

            btnRunTest.Anchor = AnchorStyles.None;
            btnRunTest.Image = (Image)resources.GetObject("btnRunTest.Image");
            btnRunTest.Location = new Point(434, 14);
            btnRunTest.Name = "btnRunTest";
            btnRunTest.Size = new Size(100, 25);
            btnRunTest.TabIndex = 0;
            btnRunTest.Text = "$Run Test";
            btnRunTest.Click += btnRunTest_Click;

            btnExit.Anchor = AnchorStyles.None;
            btnExit.Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            btnExit.Image = (Image)resources.GetObject("btnExit.Image");
            btnExit.Location = new Point(328, 14);
            btnExit.Name = "btnExit";
            btnExit.Size = new Size(100, 25);
            btnExit.TabIndex = 2;
            btnExit.Text = "$Exit";
            btnExit.Click += btnExit_Click;

            mySplitter.BackColor = Color.FromArgb(255, 102, 34);
            mySplitter.Dock = DockStyle.Bottom;
            mySplitter.Location = new Point(0, 299);
            mySplitter.Name = "mySplitter";
            mySplitter.Size = new Size(537, 3);
            mySplitter.TabIndex = 1;
            mySplitter.TabStop = false;

            modbusTestControl1.AutoScroll = true;
            modbusTestControl1.BackColor = Color.Transparent;
            modbusTestControl1.Dock = DockStyle.Fill;
            modbusTestControl1.Location = new Point(0, 0);
            modbusTestControl1.Name = "modbusTestControl1";
            modbusTestControl1.Padding = new Padding(5);
            modbusTestControl1.Size = new Size(537, 299);
            modbusTestControl1.TabIndex = 2;

            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(537, 356);
            ControlBox = false;
            Controls.Add(modbusTestControl1);
            Controls.Add(mySplitter);
            Controls.Add(tableLayoutPanel1);
            DoubleBuffered = true;
            EnableGlass = false;
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            Name = "ModbusTestForm";
            StartPosition = FormStartPosition.CenterParent;
            Text = "$ModbusTestForm";
            tableLayoutPanel1.ResumeLayout(false);
            ResumeLayout(false);
        }
    }
}
