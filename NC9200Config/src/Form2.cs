/*
 * Builds a fixed-size dialog, centred on its parent, with five labelled text boxes, a DHCP check
 * box and two buttons. Enter and Esc act as OK and Avbryt, whose DialogResult closes the dialog.
 */
using System;
using System.Windows.Forms;

namespace NC9200Config
{
    /// <summary>
    /// The dialog of "Sätt IP": Form1 fills the fields, shows it modally and reads them back
    /// when it returns DialogResult.OK.
    /// </summary>
    public class Form2 : Form
    {
        /// <summary>
        /// Internal, so other code in the assembly can fill these and read them back.
        /// </summary>
        internal TextBox txtIP;
        internal TextBox txtNetmask;
        internal TextBox txtGateway;
        internal TextBox txtServerIP;
        internal TextBox txtProtnum;
        internal CheckBox chkDHCP;
        internal Button btnOK;
        internal Button btnCancel;
        private Label lblIP;
        private Label lblNetmask;
        private Label lblGateway;
        private Label lblServerIP;
        private Label lblProtnum;

        public Form2()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.lblIP = new System.Windows.Forms.Label();
            this.lblNetmask = new System.Windows.Forms.Label();
            this.lblGateway = new System.Windows.Forms.Label();
            this.lblServerIP = new System.Windows.Forms.Label();
            this.lblProtnum = new System.Windows.Forms.Label();
            this.txtIP = new System.Windows.Forms.TextBox();
            this.txtNetmask = new System.Windows.Forms.TextBox();
            this.txtGateway = new System.Windows.Forms.TextBox();
            this.txtServerIP = new System.Windows.Forms.TextBox();
            this.txtProtnum = new System.Windows.Forms.TextBox();
            this.chkDHCP = new System.Windows.Forms.CheckBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // labels
            // 
            this.lblIP.Location = new System.Drawing.Point(12, 15);
            this.lblIP.Size = new System.Drawing.Size(100, 20);
            this.lblIP.Text = "IP-adress";
            this.lblNetmask.Location = new System.Drawing.Point(12, 41);
            this.lblNetmask.Size = new System.Drawing.Size(100, 20);
            this.lblNetmask.Text = "Nätmask";
            this.lblGateway.Location = new System.Drawing.Point(12, 67);
            this.lblGateway.Size = new System.Drawing.Size(100, 20);
            this.lblGateway.Text = "Gateway";
            this.lblServerIP.Location = new System.Drawing.Point(12, 93);
            this.lblServerIP.Size = new System.Drawing.Size(100, 20);
            this.lblServerIP.Text = "Serverns IP";
            this.lblProtnum.Location = new System.Drawing.Point(12, 119);
            this.lblProtnum.Size = new System.Drawing.Size(100, 20);
            this.lblProtnum.Text = "Protokollnr";
            // 
            // text boxes
            // 
            this.txtIP.Location = new System.Drawing.Point(118, 12);
            this.txtIP.Size = new System.Drawing.Size(150, 20);
            this.txtNetmask.Location = new System.Drawing.Point(118, 38);
            this.txtNetmask.Size = new System.Drawing.Size(150, 20);
            this.txtGateway.Location = new System.Drawing.Point(118, 64);
            this.txtGateway.Size = new System.Drawing.Size(150, 20);
            this.txtServerIP.Location = new System.Drawing.Point(118, 90);
            this.txtServerIP.Size = new System.Drawing.Size(150, 20);
            this.txtProtnum.Location = new System.Drawing.Point(118, 116);
            this.txtProtnum.Size = new System.Drawing.Size(150, 20);
            // 
            // chkDHCP
            // 
            this.chkDHCP.Location = new System.Drawing.Point(118, 142);
            this.chkDHCP.Size = new System.Drawing.Size(150, 20);
            this.chkDHCP.Text = "DHCP";
            // 
            // btnOK
            // 
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Location = new System.Drawing.Point(112, 172);
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.Text = "OK";
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(193, 172);
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.Text = "Avbryt";
            // 
            // Form2
            // 
            this.AcceptButton = this.btnOK;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(280, 207);
            this.Controls.AddRange(new System.Windows.Forms.Control[] {
            this.lblIP, this.lblNetmask, this.lblGateway, this.lblServerIP, this.lblProtnum,
            this.txtIP, this.txtNetmask, this.txtGateway, this.txtServerIP, this.txtProtnum,
            this.chkDHCP, this.btnOK, this.btnCancel});
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Form2";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Sätt IP";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
