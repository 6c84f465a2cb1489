/*
 * Editor for an optional subject and a body that the caller reads back through PSubjectPrefix and
 * PText after closing. Any edit marks the form dirty. Closing a dirty form asks Yes/No/Cancel and
 * stores the answer in DialogResult, while the Save button skips the question and yields Yes. A
 * form that was never edited closes without changing DialogResult.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using TalneFen;
using PmgResources;
using Lannetra.Controls.Specials;

namespace Lannetra.Config.Utility {
    public partial class frmTextEdit : Form {

        private bool mfDirty;
        private oclConfig moConfig;
        private int mhelpContextID;

        /// <summary>
        /// Cleared only by Save, so that save-and-close is treated as answering Yes.
        /// </summary>
        private bool mfAsk = true;

        public frmTextEdit(oclConfig oConfig, string strTitle, string strSubjectPrefix, string strText, int helpContextID) {
            InitializeComponent();
            Text = strTitle;
            txtSubject.Text = strSubjectPrefix;
            // Passing null as the prefix hides the subject row; an empty string still shows it.
            lbSubject.Visible = txtSubject.Visible = strSubjectPrefix != null;     // a whole file (uctlDragButton) has no subject
            toolHelp.Visible = oConfig != null;
            txtBody.Text = strText;
            // Reset after the texts are set, because assigning Text raises TextChanged, which
            // would otherwise mark the form dirty.
            mfDirty = false;
            moConfig = oConfig;
            mhelpContextID = helpContextID;
        }

        public string PSubjectPrefix {
            get { return txtSubject.Text; }
        }

        public string PText {
            get { return txtBody.Text; }
        }

        private void toolWrap_CheckedChanged(object sender, EventArgs e) {
            txtBody.WordWrap = toolWrap.Checked;
        }

        private void frmTextEdit_FormClosing(object sender, FormClosingEventArgs e) {
            if (mfDirty) {
                DialogResult res = DialogResult.Yes;
                if (mfAsk) {
                    res = MessageBox.Show(this, Properties.Resources.TXTEDIT_SaveChanges, Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3);
                }
                switch (res) {
                    case DialogResult.Cancel: {
                            // Cancel keeps the form open and leaves DialogResult untouched.
                            e.Cancel = true;
                            return;
                        }
                    case DialogResult.Yes:
                    case DialogResult.No: {
                            break;
                        }
                    default: {
                            return;
                        }
                }
                DialogResult = res;
            }
        }

        private void frmTextEdit_Shown(object sender, EventArgs e) {
            // Deselect text
            txtSubject.SelectionLength = 0;
            // Unlike the other dialogs, this one tolerates having no owner.
            if (Owner != null) {
                Icon = Owner.Icon;
            }
        }

        private void txt_TextChanged(object sender, EventArgs e) {
            mfDirty = true;
        }

        private void toolSave_Click(object sender, EventArgs e) {
            mfAsk = false;
            Close();
        }

        private void toolCut_Click(object sender, EventArgs e) {
            // The cast assumes the active control is a TextBox; a null active control means
            // nothing is done.
            var txt = (TextBox)ActiveControl;
            if (txt != null) {
                txt.Cut();
            }
        }

        private void toolCopy_Click(object sender, EventArgs e) {
            var txt = (TextBox)ActiveControl;
            if (txt != null) {
                txt.Copy();
            }
        }

        private void toolPaste_Click(object sender, EventArgs e) {
            var txt = (TextBox)ActiveControl;
            if (txt != null) {
                txt.Paste();
            }
        }

        private void toolHelp_Click(object sender, EventArgs e) {
            // Help is visible only when a config was supplied, so moConfig is set whenever this
            // runs.
            frmConfigMain.ShowHelpByTopic(this, moConfig.HelpFile(), mhelpContextID);
        }
    }
}
