/*
 * Shows a form for choosing the COM port number stored as the Port DWORD under the driver key
 * Drivers\BuiltIn\PM6000S. Loading the form reads that value to preselect the matching combo
 * entry. Pressing Set writes the chosen number back and, when the user answers Yes to the prompt,
 * flushes the registry hive through CReg.UtilRegistry.RegSave.
 */
using System;
using System.ComponentModel; 
using System.Drawing; 
using System.Windows.Forms;


namespace SendToCOM
{
    public class frmSendToCOM : System.Windows.Forms.Form
	{
        private System.Windows.Forms.ComboBox cmbPort;
        private System.Windows.Forms.Label labPort;
        private System.Windows.Forms.Button btOpenCOM;
        private System.Windows.Forms.Panel pnlCOMStatus;
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

        public frmSendToCOM()
        {
            InitializeComponent();
        }

        private void frmSendToCOM_Load(object sender, EventArgs e)
        {
            int value = 0;
            CReg.UtilRegistry.GetValue("Drivers\\BuiltIn\\PM6000S", "Port", ref value);
            // Ports map to list positions by subtracting one: a stored 3 selects index 2, showing
            // "3". If the read fails, value stays 0 and the index becomes -1, leaving nothing
            // selected.
            cmbPort.SelectedIndex = value - 1;
        }

        private void btOpenCOM_Click(object sender, EventArgs e)
        {
            int port;
            // With no port chosen or typed, Set does nothing.
            if (!int.TryParse(cmbPort.Text, out port)) return;
            // The port is stored exactly as typed or picked; it is not limited to the four listed
            // entries, and the write's result is not checked.
            CReg.UtilRegistry.SetValue("Drivers\\BuiltIn\\PM6000S", "Port", port);
            DialogResult dr = MessageBox.Show("COM Port Changed!", "Warning !",
                MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1);

            if (dr == DialogResult.Yes)
            {
                // The flush runs only on Yes; a No answer leaves the written value unflushed.
                CReg.UtilRegistry.RegSave();
            }

        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.cmbPort = new System.Windows.Forms.ComboBox();
            this.labPort = new System.Windows.Forms.Label();
            this.btOpenCOM = new System.Windows.Forms.Button();
            this.pnlCOMStatus = new System.Windows.Forms.Panel();
            this.pnlCOMStatus.SuspendLayout();
            this.SuspendLayout();
            // 
            // cmbPort
            // 
            this.cmbPort.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular);
            this.cmbPort.Items.Add("1");
            this.cmbPort.Items.Add("2");
            this.cmbPort.Items.Add("3");
            this.cmbPort.Items.Add("4");
            this.cmbPort.Location = new System.Drawing.Point(13, 31);
            this.cmbPort.Name = "cmbPort";
            this.cmbPort.Size = new System.Drawing.Size(88, 19);
            this.cmbPort.TabIndex = 28;
            // 
            // labPort
            // 
            this.labPort.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular);
            this.labPort.Location = new System.Drawing.Point(13, 11);
            this.labPort.Name = "labPort";
            this.labPort.Size = new System.Drawing.Size(75, 15);
            this.labPort.Text = "COM Port";
            this.labPort.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // btOpenCOM
            // 
            this.btOpenCOM.Font = new System.Drawing.Font("Arial", 8F, System.Drawing.FontStyle.Regular);
            this.btOpenCOM.Location = new System.Drawing.Point(121, 31);
            this.btOpenCOM.Name = "btOpenCOM";
            this.btOpenCOM.Size = new System.Drawing.Size(78, 23);
            this.btOpenCOM.TabIndex = 38;
            this.btOpenCOM.Text = "Set";
            this.btOpenCOM.Click += new System.EventHandler(this.btOpenCOM_Click);
            // 
            // pnlCOMStatus
            // 
            this.pnlCOMStatus.Controls.Add(this.btOpenCOM);
            this.pnlCOMStatus.Controls.Add(this.labPort);
            this.pnlCOMStatus.Controls.Add(this.cmbPort);
            this.pnlCOMStatus.Location = new System.Drawing.Point(3, 0);
            this.pnlCOMStatus.Name = "pnlCOMStatus";
            this.pnlCOMStatus.Size = new System.Drawing.Size(231, 61);
            // 
            // frmSendToCOM
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.BackColor = System.Drawing.Color.Silver;
            this.ClientSize = new System.Drawing.Size(235, 67);
            this.Controls.Add(this.pnlCOMStatus);
            this.Location = new System.Drawing.Point(20, 20);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmSendToCOM";
            this.Text = "Set COM Port (PenMount)";
            this.Load += new System.EventHandler(this.frmSendToCOM_Load);
            this.pnlCOMStatus.ResumeLayout(false);
            this.ResumeLayout(false);

        }
		#endregion
	}


}
