// Stand-in for Janus.Windows.UI.StatusBar.UIStatusBar (Janus Systems status bar with keyed panels), which no
// registry serves: a WinForms StatusStrip whose panels are labels (text and image) or hosted controls.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Janus.Windows.UI.StatusBar
{
    public class UIStatusBar : StatusStrip
    {
        public UIStatusBar()
        {
            Panels = new UIStatusBarPanelCollection(this);
        }

        public UIStatusBarPanelCollection Panels { get; private set; }
    }

    public class UIStatusBarPanelCollection
    {
        private readonly UIStatusBar _bar;
        private readonly List<UIStatusBarPanel> _panels = new List<UIStatusBarPanel>();

        internal UIStatusBarPanelCollection(UIStatusBar bar)
        {
            _bar = bar;
        }

        public int Count
        {
            get { return _panels.Count; }
        }

        /// <summary>The panel with the key, or null when there is none.</summary>
        public UIStatusBarPanel this[string key]
        {
            get { return _panels.Find(p => p.Key == key); }
        }

        public void Add(UIStatusBarPanel panel)
        {
            _panels.Add(panel);
            _bar.Items.Add(panel.Item);
        }
    }

    /// <summary>A panel: a label, or the host of the control given before it is added.</summary>
    public class UIStatusBarPanel
    {
        private ToolStripStatusLabel _label = new ToolStripStatusLabel();
        private ToolStripItem _item;
        private Control _control;

        public UIStatusBarPanel(string key)
        {
            Key = key;
            _item = _label;
        }

        public string Key { get; private set; }

        internal ToolStripItem Item
        {
            get { return _item; }
        }

        public Control Control
        {
            get { return _control; }
            set
            {
                _control = value;
                _item = new ToolStripControlHost(value);
            }
        }

        public string Text
        {
            get { return _label.Text; }
            set { _label.Text = value; }
        }

        public Image Image
        {
            get { return _label.Image; }
            set { _label.Image = value; }
        }

        public bool Visible
        {
            get { return _item.Available; }
            set { _item.Available = value; }
        }

        public int Width
        {
            get { return _item.Width; }
            set
            {
                _item.AutoSize = false;
                _item.Width = value;
            }
        }

        /// <summary>The panel takes the room the other panels leave.</summary>
        public bool Spring
        {
            get { return _label.Spring; }
            set { _label.Spring = value; }
        }
    }
}
