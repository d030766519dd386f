using System;
using System.Windows.Forms;
using System.Drawing;

namespace BancoDados
{
    /// <summary>
    /// Summary description for LinkLabel.
    /// </summary>
    public class LinkLabel : System.Windows.Forms.LinkLabel
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="LinkLabel"/> class.
        /// </summary>
        public LinkLabel()
        {
        }

        // store the original link color, cuz we're gonna change it
        private Color	saveLinkColor = Color.Empty;

        /// <summary>
        /// Change color on a mouse enter
        /// </summary>
        /// <param name="e">Mouse event args</param>
        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter (e);
            if (!this.DesignMode)
            {
                // Saves the current color so OnMouseLeave can restore it; skipped in the designer
                // so design-time colors stay unchanged.
                saveLinkColor = this.LinkColor;
                this.LinkColor = this.ActiveLinkColor;
            }
        }

        /// <summary>
        /// On Mouse-up ignore the extended mouse buttons
        /// </summary>
        /// <param name="e">Mouse event args.</param>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            // The back and forward mouse buttons are dropped, so they never reach the base handler
            // and never activate the link.
            switch (e.Button)
            {
                case MouseButtons.XButton1:
                    break;
                case MouseButtons.XButton2:
                    break;
                default:
                    base.OnMouseUp (e);
                    break;
            }
        }

        /// <summary>
        /// On Mouse-Leave event handler
        /// </summary>
        /// <param name="e">Event arguments.</param>
        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave (e);
            if (!this.DesignMode)
            {
                // Restores the color saved on enter. If leave arrives with no prior enter, the
                // saved value is still Color.Empty.
                this.LinkColor = saveLinkColor;
            }
        }
    }

}
