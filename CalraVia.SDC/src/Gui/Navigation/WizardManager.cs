/*
 * A wizard navigation bar: Home, Back, the step label and Next flow on the left, and a
 * right-docked bar of seven inner buttons stays hidden until it is made visible. Each button
 * forwards its click through Raise to its own event, with this control as sender. Callers drive
 * the state through the setters; the inner-button setters take a nullable bool so that null leaves
 * a button unchanged.
 */
using System;
using System.Windows.Forms;
using CalraVia.SDC.Localization;

namespace CalraVia.SDC.Gui.Navigation
{
    /// <summary>
    /// Navigation as a wizard: home, back and next buttons with the step label, and a bar of inner buttons
    /// (back, next, up, down, copy, cut, paste) for the components of the step
    /// </summary>
    internal class WizardManager : UserControl
    {
        #region Events

        /// <summary>
        /// Each event is raised by its button's click, with this control as sender and the click's
        /// EventArgs.
        /// </summary>
        internal event EventHandler BTNBackClick;
        internal event EventHandler BTNHomeClick;
        internal event EventHandler BTNNextClick;
        internal event EventHandler BTNInnerBackClick;
        internal event EventHandler BTNInnerNextClick;
        internal event EventHandler BTNInnerMoveUpClick;
        internal event EventHandler BTNInnerMoveDownClick;
        internal event EventHandler BTNInnerCopyClick;
        internal event EventHandler BTNInnerCutClick;
        internal event EventHandler BTNInnerPasteClick;

        #endregion

        #region Fields

        /// <summary>
        /// Internal, so code in the assembly can also reach these controls directly, besides the
        /// setters.
        /// </summary>
        internal Button btnHome;
        internal Button btnBack;
        internal Button btnNext;
        internal Label lblStep;
        private FlowLayoutPanel _innerBar;
        private Button _btnInnerBack;
        private Button _btnInnerNext;
        private Button _btnInnerUp;
        private Button _btnInnerDown;
        private Button _btnInnerCopy;
        private Button _btnInnerCut;
        private Button _btnInnerPaste;

        #endregion

        #region Constructors

        internal WizardManager()
        {
            FlowLayoutPanel bar = new FlowLayoutPanel();
            bar.Dock = DockStyle.Fill;
            // The lambdas read the event field at click time, so handlers added after construction
            // are raised too. Adding order sets the flow: Home, Back, label, Next.
            btnHome = AddButton(bar, Localize.GetString("wizard.home"), (s, e) => Raise(BTNHomeClick, e));
            btnBack = AddButton(bar, Localize.GetString("wizard.back"), (s, e) => Raise(BTNBackClick, e));
            lblStep = new Label();
            lblStep.AutoSize = true;
            bar.Controls.Add(lblStep);
            btnNext = AddButton(bar, Localize.GetString("wizard.next"), (s, e) => Raise(BTNNextClick, e));

            // Docked right with AutoSize, so it is only as wide as its buttons; hidden until
            // SetInnerButtonBarVisiblity(true).
            _innerBar = new FlowLayoutPanel();
            _innerBar.Dock = DockStyle.Right;
            _innerBar.AutoSize = true;
            _btnInnerBack = AddButton(_innerBar, "<", (s, e) => Raise(BTNInnerBackClick, e));
            _btnInnerNext = AddButton(_innerBar, ">", (s, e) => Raise(BTNInnerNextClick, e));
            _btnInnerUp = AddButton(_innerBar, "^", (s, e) => Raise(BTNInnerMoveUpClick, e));
            _btnInnerDown = AddButton(_innerBar, "v", (s, e) => Raise(BTNInnerMoveDownClick, e));
            _btnInnerCopy = AddButton(_innerBar, "C", (s, e) => Raise(BTNInnerCopyClick, e));
            _btnInnerCut = AddButton(_innerBar, "X", (s, e) => Raise(BTNInnerCutClick, e));
            _btnInnerPaste = AddButton(_innerBar, "V", (s, e) => Raise(BTNInnerPasteClick, e));
            _innerBar.Visible = false;

            // The Fill bar is added first so that it is docked last and takes the space left of
            // the inner bar.
            Controls.Add(bar);
            Controls.Add(_innerBar);
            Height = 32;
            Dock = DockStyle.Fill;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Adds the button to parent, sizes it to its text and wires the click; the button is
        /// returned for later enabling.
        /// </summary>
        private static Button AddButton(Control parent, string text, EventHandler click)
        {
            Button button = new Button();
            button.Text = text;
            button.AutoSize = true;
            button.Click += click;
            parent.Controls.Add(button);
            return button;
        }

        private void Raise(EventHandler handler, EventArgs e)
        {
            if (handler != null)
            {
                handler(this, e);
            }
        }

        internal void SetStepLabel(int step, int stepNumber)
        {
            // The localized "wizard.step" text is a format string: step fills {0} and stepNumber
            // fills {1}.
            lblStep.Text = String.Format(Localize.GetString("wizard.step"), step, stepNumber);
        }

        internal void SetBtnHomeEnabled(bool enabled)
        {
            btnHome.Enabled = enabled;
        }

        internal void SetBtnBackEnabled(bool enabled)
        {
            btnBack.Enabled = enabled;
        }

        internal void SetBtnNextEnabled(bool enabled)
        {
            btnNext.Enabled = enabled;
        }

        internal void SetInnerButtonBarVisiblity(bool visible)
        {
            _innerBar.Visible = visible;
        }

        private static void SetEnabled(Button button, bool? enabled)
        {
            // Null leaves the button as it is, so a caller can change some inner buttons and leave
            // the others.
            if (enabled.HasValue)
            {
                button.Enabled = enabled.Value;
            }
        }

        internal void SetInnerBackButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerBack, enabled);
        }

        internal void SetInnerNextButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerNext, enabled);
        }

        internal void SetInnerUpButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerUp, enabled);
        }

        internal void SetInnerDownButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerDown, enabled);
        }

        internal void SetInnerCopyButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerCopy, enabled);
        }

        internal void SetInnerCutButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerCut, enabled);
        }

        internal void SetInnerPasteButtonEnabled(bool? enabled)
        {
            SetEnabled(_btnInnerPaste, enabled);
        }

        internal void DoDispose()
        {
            // Control.Dispose also disposes the child bars and buttons.
            Dispose();
        }

        #endregion
    }
}
