/*
 * Compares the text typed into the password control with the password given at construction,
 * closing with OK on a match. Each wrong entry raises a try count and shows a red label with that
 * count; the third wrong entry closes the dialog with Cancel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using PmgResources.Properties;

namespace Lannetra.Config.Utility
{
    /// <summary>
    /// (4 digit) Password protection for administration account. 
    /// </summary>
    public partial class frmCheckPassword : Form
    {
        private string mstrPassword;
        private int mintTries;

        public frmCheckPassword(string strAccountLabel, string strPassword)
        {
            InitializeComponent();
            this.Text = String.Format(this.Text, strAccountLabel);
            mstrPassword = strPassword;
#pragma warning disable 612, 618
            cmdCancel.Text = Resources.GEN_Cancel;
            // The label's resource text is kept in Tag as a format string, so each miss formats
            // from the original text and not from a count already filled in.
            lbIncorrectPassword.Tag = lbIncorrectPassword.Text;
#pragma warning restore 612, 618
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            if (String.Equals(uctlPwd.txtPassword.Text, mstrPassword))
            {                
                this.DialogResult = DialogResult.OK;
                Close();
            }
            else
            {
                mintTries++;
                lbIncorrectPassword.Visible = true;
                lbIncorrectPassword.Text = String.Format((string)lbIncorrectPassword.Tag, mintTries);
                // For example, the first and second misses show counts 1 and 2; the third makes
                // mintTries 3 and closes the dialog.
                if (mintTries >= 3)
                {
                    this.DialogResult = DialogResult.Cancel;
                    Close();
                }
            }
        }

        private void frmCheckPassword_Shown(object sender, EventArgs e)
        {
            if (Owner != null)
            {
                Icon = this.Owner.Icon;
            }
        }



       
    }
}
