/*
 * Base wizard page: a bold title, then rows stacked 30 pixels apart from y = 50. Each control
 * added through it writes its value into the shared settings when it changes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BancoDados
{
    /// <summary>
    /// A wizard page: a title, then one row per value, each storing its value in
    /// SelectedDBsSettings as it changes. The page is named after its class.
    /// </summary>
    internal class WizardPage : UserControl
    {
        protected SelectedDBsSettings settings = SelectedDBsSettings.SingletonInstance;
        private int _top = 50;

        internal WizardPage(string title)
        {
            // The runtime class name, which WizardForm stores as the current and previous control.
            Name = GetType().Name;
            Controls.Add(new Label { Text = title, Font = new Font(Font, FontStyle.Bold), Location = new Point(20, 15), AutoSize = true });
        }

        protected void AddRow(string caption, Control box)
        {
            Controls.Add(new Label { Text = caption, Location = new Point(20, _top + 3), AutoSize = true });
            box.SetBounds(220, _top, 340, box.Height);
            Controls.Add(box);
            _top += 30;
        }

        protected TextBox AddTextBox(string caption, string value, Action<string> store)
        {
            TextBox box = new TextBox { Text = value };
            box.TextChanged += delegate { store(box.Text); };
            AddRow(caption, box);
            return box;
        }

        protected void AddChoice(string caption, bool check, MethodInvoker store)
        {
            RadioButton button = new RadioButton { Text = caption, Checked = check, Location = new Point(20, _top), AutoSize = true };
            // CheckedChanged fires on the button being cleared too, so only the one becoming
            // checked stores its choice.
            button.CheckedChanged += delegate { if (button.Checked) store(); };
            Controls.Add(button);
            _top += 30;
        }
    }
}
