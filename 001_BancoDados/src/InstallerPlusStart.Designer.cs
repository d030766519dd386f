namespace BancoDados
{
    partial class InstallerPlusStart
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(InstallerPlusStart));
            this.SuspendLayout();
            // 
            // _nextButton
            // 
            this._nextButton.Location = new System.Drawing.Point(413, 337);
            // 
            // _backButton
            // 
            this._backButton.Location = new System.Drawing.Point(332, 337);
            // 
            // _finishButton
            // 
            this._finishButton.Location = new System.Drawing.Point(413, 337);
            // 
            // _cancelButton
            // 
            this._cancelButton.Location = new System.Drawing.Point(497, 337);
            // 
            // _separator
            // 
            this._separator.Location = new System.Drawing.Point(0, 328);
            // 
            // _helpbutton
            // 
            this._helpbutton.Location = new System.Drawing.Point(12, 337);
            // 
            // InstallerPlusStart
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 14F);
            this.ClientSize = new System.Drawing.Size(594, 390);
            this.Icon = (System.Drawing.Icon)resources.GetObject("$this.Icon");
            this.Name = "InstallerPlusStart";
            this.Text = "BancoDados";
            this.Activated += new System.EventHandler(this.InstallerPlusStart_Activated);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
