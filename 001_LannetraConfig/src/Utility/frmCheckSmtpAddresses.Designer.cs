using System;

namespace Lannetra.Config.Utility
{
    partial class frmCheckSmtpAddresses
    {
        /// <summary>
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;


        /// <summary>
        /// Verwendete Ressourcen bereinigen.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Vom Windows Form-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung.
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmCheckSmtpAddresses));
            this.lstvwSmtpAddresses = new System.Windows.Forms.ListView();
            this.COL_SmtpAddr = new System.Windows.Forms.ColumnHeader();
            this.COL_Status = new System.Windows.Forms.ColumnHeader();
            this.cmdClose = new System.Windows.Forms.Button();
            this.lbAddressesNotFound = new System.Windows.Forms.Label();
            this.lbLdapError = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lstvwSmtpAddresses
            // 
            resources.ApplyResources(this.lstvwSmtpAddresses, "lstvwSmtpAddresses");
            this.lstvwSmtpAddresses.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lstvwSmtpAddresses.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.COL_SmtpAddr,
            this.COL_Status});
            this.lstvwSmtpAddresses.FullRowSelect = true;
            this.lstvwSmtpAddresses.GridLines = true;
            this.lstvwSmtpAddresses.HideSelection = false;
            this.lstvwSmtpAddresses.MultiSelect = false;
            this.lstvwSmtpAddresses.Name = "lstvwSmtpAddresses";
            this.lstvwSmtpAddresses.ShowGroups = false;
            this.lstvwSmtpAddresses.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.lstvwSmtpAddresses.UseCompatibleStateImageBehavior = false;
            this.lstvwSmtpAddresses.View = System.Windows.Forms.View.Details;
            this.lstvwSmtpAddresses.SizeChanged += new System.EventHandler(this.lstvwSmtpAddresses_SizeChanged);
            // 
            // COL_SmtpAddr
            // 
            resources.ApplyResources(this.COL_SmtpAddr, "COL_SmtpAddr");
            // 
            // COL_Status
            // 
            resources.ApplyResources(this.COL_Status, "COL_Status");
            // 
            // cmdClose
            // 
            resources.ApplyResources(this.cmdClose, "cmdClose");
            this.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdClose.Name = "cmdClose";
            this.cmdClose.UseVisualStyleBackColor = true;
            this.cmdClose.Click += new System.EventHandler(this.cmdClose_Click);
            // 
            // lbAddressesNotFound
            // 
            resources.ApplyResources(this.lbAddressesNotFound, "lbAddressesNotFound");
            this.lbAddressesNotFound.Name = "lbAddressesNotFound";
            // 
            // lbLdapError
            // 
            resources.ApplyResources(this.lbLdapError, "lbLdapError");
            this.lbLdapError.BackColor = System.Drawing.Color.LemonChiffon;
            this.lbLdapError.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbLdapError.Name = "lbLdapError";
            // 
            // frmCheckSmtpAddresses
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cmdClose;
            this.Controls.Add(this.lbLdapError);
            this.Controls.Add(this.lbAddressesNotFound);
            this.Controls.Add(this.cmdClose);
            this.Controls.Add(this.lstvwSmtpAddresses);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmCheckSmtpAddresses";
            this.ShowInTaskbar = false;
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.frmCheckSmtpAddresses_FormClosed);
            this.Shown += new System.EventHandler(this.frmCheckSmtpAddresses_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.ListView lstvwSmtpAddresses;
        private System.Windows.Forms.Button cmdClose;
        private System.Windows.Forms.ColumnHeader COL_SmtpAddr;
        private System.Windows.Forms.ColumnHeader COL_Status;
        private System.Windows.Forms.Label lbAddressesNotFound;
        private System.Windows.Forms.Label lbLdapError;
    }
}
