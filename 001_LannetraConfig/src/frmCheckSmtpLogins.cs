/*
 * Shows the SMTP addresses, optionally only those of one sender domain, in a grid with each
 * address's credential status. It explains up to three distinct non-OK statuses in note labels. It
 * also lets the user test an SMTP login with the POP3 account linked to the selected address. The
 * constructor builds the list and stores the options and outgoing parameters. M_DisplayConfig must
 * then be called to bind, sort and annotate the grid. The try-connection button reads the selected
 * row's bound item and hands the stored parameters to frmTryConnection.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Lannetra.Config.Utility;
using TalneFen;
using PmgResources.Properties;

namespace Lannetra.Config
{
    /// <summary>
    /// Check SMTP authentes from subdomain senders
    /// </summary>
    public class frmCheckSmtpLogins : Form
    {
#region Fields (4) 

        private oclOptions moOptions = null;
        /// <summary>
        /// Rows shown in the grid. With no domain given this is the caller's PList itself, so the
        /// sort in M_DisplayConfig reorders that shared list. Otherwise it is a new filtered list.
        /// </summary>
        private List<oclSmtpAddress> mlistSmtpAddresses;
        private string mstrSenderDomainForSelection;
        private uctlOutgoing.oclCurrentParms moCurrentOutgoingParms;

#endregion Fields 

#region Designer Fields 

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lbUseOnlyIfNecessary;
        private System.Windows.Forms.Label lbExplic;
        private System.Windows.Forms.DataGridView dgridSmtpAddresses;
        private System.Windows.Forms.Button cmdTryConnection;
        private System.Windows.Forms.Button cmdClose;
        private System.Windows.Forms.Label lbHeadNote1;
        private System.Windows.Forms.Label lbNote1;
        private System.Windows.Forms.Label lbNote2;
        private System.Windows.Forms.Label lbHeadNote2;
        private System.Windows.Forms.Label lbNote3;
        private System.Windows.Forms.Label lbHeadNote3;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_SmtpAddress;
        private System.Windows.Forms.DataGridViewTextBoxColumn COL_SmtpCredStatus;

#endregion Designer Fields 

#region Constructors (1) 

        public frmCheckSmtpLogins(oclOptions oOptions, oclSmtpAddresses oSmtpAddresses, string strSenderDomaiForSelection, uctlOutgoing.oclCurrentParms oCurrentOutgoingParms)
            : base()
        {
            InitializeComponent();
            moOptions = oOptions;
            if (string.IsNullOrEmpty(strSenderDomaiForSelection))
            {
                mlistSmtpAddresses = oSmtpAddresses.PList;
            }
            else
            {
                mlistSmtpAddresses = oSmtpAddresses.PList.FindAll(delegate(oclSmtpAddress oSmtpAddress) {
                        return oSmtpAddress.P_strSmtpAddress.EndsWith ("@" + strSenderDomaiForSelection, StringComparison.InvariantCultureIgnoreCase);
                    });
            }
            mstrSenderDomainForSelection = strSenderDomaiForSelection;
            moCurrentOutgoingParms = oCurrentOutgoingParms;
            // Keeps the grid to the two designer columns, which M_DisplayConfig binds by property
            // name.
            dgridSmtpAddresses.AutoGenerateColumns = false;
            cmdClose.Text = Resources.GEN_Close;
            cmdTryConnection.Text = Resources.GEN_TryConnection;
        }

#endregion Constructors 

#region Methods (2) 

// Public Methods (1) 

        public void M_DisplayConfig()
        {
            COL_SmtpAddress.DataPropertyName = "P_strSmtpAddress";
            COL_SmtpCredStatus.DataPropertyName = "P_SmtpCredStatusLabel";
            // Sorts in place by address text before binding, so rows appear alphabetically.
            mlistSmtpAddresses.Sort(delegate(oclSmtpAddress x, oclSmtpAddress y) { 
                    return x.P_strSmtpAddress.CompareTo(y.P_strSmtpAddress); 
                });
            dgridSmtpAddresses.DataSource = new BindingList<oclSmtpAddress>(mlistSmtpAddresses);

            // notes
            oclSmtpAddress.SmtpCred[] aoSavedSmtpCredStatus = 
            {
                oclSmtpAddress.SmtpCred.OK, oclSmtpAddress.SmtpCred.OK, oclSmtpAddress.SmtpCred.OK
            };
            Label[] aoLbHeads = { lbHeadNote1, lbHeadNote2, lbHeadNote3 };
            Label[] aoLbNotes = { lbNote1, lbNote2, lbNote3 };
            // Up to three slots start as OK, which marks them free. Each non-OK status either
            // matches a used slot and stops, or fills the first free slot. With statuses A, B, A,
            // C, D the slots become A, B, C, and D gets no note.
            foreach (oclSmtpAddress oSmtpAddress in mlistSmtpAddresses)
            {
                if (oSmtpAddress.P_SmtpCredStatus != oclSmtpAddress.SmtpCred.OK)
                {
                    for (int i = 0; i < 3; ++i)
                    {
                        if (aoSavedSmtpCredStatus[i] == oSmtpAddress.P_SmtpCredStatus)
                        {
                            break;
                        }
                        else if (aoSavedSmtpCredStatus[i] == oclSmtpAddress.SmtpCred.OK)
                        {
                            aoSavedSmtpCredStatus[i] = oSmtpAddress.P_SmtpCredStatus;
                            // The head label's designer text is used as a format string for the
                            // note number. This happens only once per label because a slot is
                            // filled only once.
                            aoLbHeads[i].Text = string.Format(aoLbHeads[i].Text, oSmtpAddress.P_NoteNumber);
                            aoLbNotes[i].Text = oSmtpAddress.P_NoteText;
                            aoLbHeads[i].Visible = true;
                            aoLbNotes[i].Visible = true;
                            break;
                        }
                    }
                }
            }
        }

        private void cmdTryConnection_Click(object sender, EventArgs e)
        {
            // Only the first selected row is tested; with no selection the click does nothing.
            if (dgridSmtpAddresses.SelectedRows.Count > 0)
            {
                oclPop3Account oPop3Account =  ((oclSmtpAddress)(dgridSmtpAddresses.SelectedRows[0].DataBoundItem)). P_SmtpLoginPop3Account;
                // An address with no linked POP3 account has no credentials to try, so the user is
                // warned instead.
                if (oPop3Account == null)
                {
                    MessageBox.Show(this, Resources.SMTPLOGINS_NotAvailable, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                frmTryConnection oTC = new frmTryConnection(this);
                // Combines the outgoing parameters captured at construction with the selected
                // account's POP3 user name and password.
                oTC.MCheckStmpConnection(
                    moCurrentOutgoingParms.P_strHelo,
                    moCurrentOutgoingParms.P_strSendTo,
                    moCurrentOutgoingParms.P_SmtpPort,
                    moCurrentOutgoingParms.P_SslOption,
                    true,
                    oPop3Account.PPop3UserName,
                    oPop3Account.PPop3Password,
                    moOptions, false, string.Empty);
            }
        }

#endregion Methods 

#region Designer 

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmCheckSmtpLogins));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            this.lbUseOnlyIfNecessary = new System.Windows.Forms.Label();
            this.lbExplic = new System.Windows.Forms.Label();
            this.dgridSmtpAddresses = new System.Windows.Forms.DataGridView();
            this.COL_SmtpAddress = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.COL_SmtpCredStatus = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.cmdTryConnection = new System.Windows.Forms.Button();
            this.cmdClose = new System.Windows.Forms.Button();
            this.lbHeadNote1 = new System.Windows.Forms.Label();
            this.lbNote1 = new System.Windows.Forms.Label();
            this.lbNote2 = new System.Windows.Forms.Label();
            this.lbHeadNote2 = new System.Windows.Forms.Label();
            this.lbNote3 = new System.Windows.Forms.Label();
            this.lbHeadNote3 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dgridSmtpAddresses)).BeginInit();
            this.SuspendLayout();
            // 
            // lbUseOnlyIfNecessary
            // 
            resources.ApplyResources(this.lbUseOnlyIfNecessary, "lbUseOnlyIfNecessary");
            this.lbUseOnlyIfNecessary.Name = "lbUseOnlyIfNecessary";
            // 
            // lbExplic
            // 
            resources.ApplyResources(this.lbExplic, "lbExplic");
            this.lbExplic.Name = "lbExplic";
            // 
            // dgridSmtpAddresses
            // 
            this.dgridSmtpAddresses.AllowUserToAddRows = false;
            this.dgridSmtpAddresses.AllowUserToDeleteRows = false;
            this.dgridSmtpAddresses.AllowUserToResizeRows = false;
            resources.ApplyResources(this.dgridSmtpAddresses, "dgridSmtpAddresses");
            this.dgridSmtpAddresses.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgridSmtpAddresses.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgridSmtpAddresses.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.COL_SmtpAddress,
            this.COL_SmtpCredStatus});
            this.dgridSmtpAddresses.Name = "dgridSmtpAddresses";
            this.dgridSmtpAddresses.RowHeadersVisible = false;
            this.dgridSmtpAddresses.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            // 
            // COL_SmtpAddress
            // 
            this.COL_SmtpAddress.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            this.COL_SmtpAddress.DefaultCellStyle = dataGridViewCellStyle1;
            this.COL_SmtpAddress.DividerWidth = 1;
            resources.ApplyResources(this.COL_SmtpAddress, "COL_SmtpAddress");
            this.COL_SmtpAddress.Name = "COL_SmtpAddress";
            // 
            // COL_SmtpCredStatus
            // 
            this.COL_SmtpCredStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            this.COL_SmtpCredStatus.DefaultCellStyle = dataGridViewCellStyle2;
            this.COL_SmtpCredStatus.DividerWidth = 1;
            this.COL_SmtpCredStatus.FillWeight = 1F;
            resources.ApplyResources(this.COL_SmtpCredStatus, "COL_SmtpCredStatus");
            this.COL_SmtpCredStatus.Name = "COL_SmtpCredStatus";
            this.COL_SmtpCredStatus.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            // 
            // cmdTryConnection
            // 
            resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
            this.cmdTryConnection.Name = "cmdTryConnection";
            this.cmdTryConnection.UseVisualStyleBackColor = true;
            this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
            // 
            // cmdClose
            // 
            resources.ApplyResources(this.cmdClose, "cmdClose");
            this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdClose.Name = "cmdClose";
            this.cmdClose.UseVisualStyleBackColor = true;
            // 
            // lbHeadNote1
            // 
            resources.ApplyResources(this.lbHeadNote1, "lbHeadNote1");
            this.lbHeadNote1.Name = "lbHeadNote1";
            // 
            // lbNote1
            // 
            resources.ApplyResources(this.lbNote1, "lbNote1");
            this.lbNote1.Name = "lbNote1";
            // 
            // lbNote2
            // 
            resources.ApplyResources(this.lbNote2, "lbNote2");
            this.lbNote2.Name = "lbNote2";
            // 
            // lbHeadNote2
            // 
            resources.ApplyResources(this.lbHeadNote2, "lbHeadNote2");
            this.lbHeadNote2.Name = "lbHeadNote2";
            // 
            // lbNote3
            // 
            resources.ApplyResources(this.lbNote3, "lbNote3");
            this.lbNote3.Name = "lbNote3";
            // 
            // lbHeadNote3
            // 
            resources.ApplyResources(this.lbHeadNote3, "lbHeadNote3");
            this.lbHeadNote3.Name = "lbHeadNote3";
            // 
            // frmCheckSmtpLogins
            // 
            this.AcceptButton = this.cmdClose;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdClose;
            this.Controls.Add(this.lbNote3);
            this.Controls.Add(this.lbHeadNote3);
            this.Controls.Add(this.lbNote2);
            this.Controls.Add(this.lbHeadNote2);
            this.Controls.Add(this.lbNote1);
            this.Controls.Add(this.lbHeadNote1);
            this.Controls.Add(this.cmdClose);
            this.Controls.Add(this.cmdTryConnection);
            this.Controls.Add(this.dgridSmtpAddresses);
            this.Controls.Add(this.lbExplic);
            this.Controls.Add(this.lbUseOnlyIfNecessary);
            this.MinimizeBox = false;
            this.Name = "frmCheckSmtpLogins";
            this.ShowInTaskbar = false;
            ((System.ComponentModel.ISupportInitialize)(this.dgridSmtpAddresses)).EndInit();
            this.ResumeLayout(false);
        }

#endregion Designer 
    }
}
