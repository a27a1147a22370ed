/*
 * Modal text prompt. InputBox fills the label, caption and text box, shows the form as a dialog,
 * and returns the typed text if Ok was clicked or an empty string otherwise.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace C
{
	/// <summary>
	/// Summary description for InputBox.
	/// </summary>
	public class frmInputBox : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button btnOk;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Label lblPrompt;
		private System.Windows.Forms.TextBox txtResult;
		private System.ComponentModel.Container components = null;

        /// <summary>
        /// Starts true, so closing the dialog any way other than Ok reads as a cancel.
        /// </summary>
        private bool m_bCancel = true;

		public frmInputBox()
		{
            InitializeComponent();
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
					components.Dispose();
			}
			base.Dispose( disposing );
		}


        public string InputBox(string Prompt, string Title, string Default)
		{
			lblPrompt.Text = Prompt;
			this.Text = Title;
			txtResult.Text = Default;
			this.ShowDialog();
            if (!m_bCancel)
                return txtResult.Text;
			else
			{
				return "";
			}
        }

		private void InitializeComponent()
		{
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.txtResult = new System.Windows.Forms.TextBox();
            this.lblPrompt = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // btnOk
            // 
            this.btnOk.Location = new System.Drawing.Point(252, 8);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(60, 23);
            this.btnOk.TabIndex = 0;
            this.btnOk.Text = "Ok";
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(252, 36);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(60, 23);
            this.btnCancel.TabIndex = 1;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // txtResult
            // 
            this.txtResult.Location = new System.Drawing.Point(12, 76);
            this.txtResult.Name = "txtResult";
            this.txtResult.Size = new System.Drawing.Size(300, 20);
            this.txtResult.TabIndex = 2;
            this.txtResult.Text = "";
            // 
            // lblPrompt
            // 
            this.lblPrompt.Location = new System.Drawing.Point(8, 8);
            this.lblPrompt.Name = "lblPrompt";
            this.lblPrompt.Size = new System.Drawing.Size(168, 16);
            this.lblPrompt.TabIndex = 3;
            // 
            // frmInputBox
            // 
            this.AcceptButton = this.btnOk;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(324, 109);
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.lblPrompt,
            this.txtResult,
            this.btnCancel,
            this.btnOk});
            this.Name = "frmInputBox";
            this.ShowInTaskbar = false;
            this.Text = "frmInputBox";
            this.ResumeLayout(false);

		}

        private void btnOk_Click(object sender, System.EventArgs e)
		{
			m_bCancel = false;
			// Hiding the form ends the ShowDialog call waiting in InputBox.
			this.Hide();
        
		}

        private void btnCancel_Click(object sender, System.EventArgs e)
		{
            m_bCancel = true;
			this.Hide();
        }

	}
}
