/*
 * Wizard frame: each UserControl added becomes a page, and Next and Back move an index through the
 * page list. ShowPage shows only the current page, stores its Name in the form's CurrentControl,
 * and chooses between Next and Finish. The form must be an InstallerPlusStart for MoveTo and
 * ShowPage to work.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace BancoDados
{
    /// <summary>
    /// Base form of the wizard. Every UserControl added to Controls is a page; the pages are shown
    /// one at a time above the separator, in the order they were added. Finish takes the place of
    /// Next on the last page.
    /// </summary>
    public class WizardForm : Form
    {
        protected internal Button _nextButton = new Button();
        protected internal Button _backButton = new Button();
        protected internal Button _finishButton = new Button();
        protected internal Button _cancelButton = new Button();
        protected internal Label _separator = new Label();
        protected internal Button _helpbutton = new Button();
        private List<Control> _pages = new List<Control>();
        private int _current;

        public WizardForm()
        {
            _nextButton.Text = "&Next >";
            _backButton.Text = "< &Back";
            _finishButton.Text = "&Finish";
            _cancelButton.Text = "Cancel";
            _helpbutton.Text = "&Help";
            _separator.BorderStyle = BorderStyle.Fixed3D;
            _separator.Size = new Size(600, 2);
            // Next and Back only shift the index by one; the buttons' Visible and Enabled states
            // set in ShowPage keep the index within the list.
            _nextButton.Click += delegate { MoveTo(_current + 1); };
            _backButton.Click += delegate { MoveTo(_current - 1); };
            _finishButton.Click += delegate { OnFinish(); };
            _cancelButton.Click += delegate { Close(); };
            _helpbutton.Click += delegate { MessageBox.Show(InstallerResource.GetInstallerProperty(InstallerConstants.INSTALLNOTES), Text); };
            Controls.AddRange(new Control[] { _nextButton, _backButton, _finishButton, _cancelButton, _separator, _helpbutton });
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximizeBox = false;
        }

        protected override void OnControlAdded(ControlEventArgs e)
        {
            base.OnControlAdded(e);
            // Only UserControls become pages; the buttons and separator added in the constructor
            // do not.
            if (e.Control is UserControl)
            {
                // The page fills the client width and reaches down to the separator's top as it is
                // at that moment.
                e.Control.SetBounds(0, 0, ClientSize.Width, _separator.Top);
                _pages.Add(e.Control);
                // Each added page calls ShowPage, which keeps the page at the current index (the
                // first page at the start) visible and recalculates the buttons.
                ShowPage();
            }
        }

        /// <summary>
        /// Finish closes the wizard.
        /// </summary>
        protected virtual void OnFinish()
        {
            Close();
        }

        private void MoveTo(int page)
        {
            ((InstallerPlusStart)this).PreviousControl = _pages[_current].Name;
            _current = page;
            ShowPage();
        }

        private void ShowPage()
        {
            for (int i = 0; i < _pages.Count; i++)
                _pages[i].Visible = (i == _current);
            ((InstallerPlusStart)this).CurrentControl = _pages[_current].Name;
            _backButton.Enabled = _current > 0;
            // For example, with 3 pages and index 2, Next is hidden, Finish is shown and Back is
            // enabled.
            _nextButton.Visible = _current < _pages.Count - 1;
            _finishButton.Visible = !_nextButton.Visible;
        }
    }
}
