/*
 * Dialog that turns on or off the rewriting of real names from a list file kept at
 * moOutgoing.P_RewriteRealNameFullFileName. Checking the box makes sure that file exists, creating
 * an empty one if needed. It then enables the edit button, which points at that path, and the
 * check button. The check button parses the file through a temporary oclSmtpAddresses and reports
 * the outcome. Only OK writes the checkbox state back to moOutgoing; Cancel closes without
 * touching it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;
using TalneFen;
using PmgResources.Properties;

namespace Lannetra.Config
{
    /// <summary>
    /// this window allows to enable the rewriting of real names from a list file
    /// </summary>
    public class frmOutgoingRewriteRealNames : Form
    {
#region Fields (2) 

        private oclRecipients moRecipients;
        private oclOutgoing moOutgoing;

#endregion Fields 

#region Designer Fields 

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.CheckBox chkEnable;
        private System.Windows.Forms.Label lbExplication;
        private System.Windows.Forms.Button cmdCheck;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private Lannetra.Config.Controls.uctlDragButton uctlDragEditList;
        private System.Windows.Forms.HelpProvider helpProvider;

#endregion Designer Fields 

#region Constructors (1) 

        public frmOutgoingRewriteRealNames(oclRecipients oRecipients, oclOutgoing oOutgoing, oclConfig oConfig)
        {
            InitializeComponent();
            moOutgoing = oOutgoing;
            moRecipients = oRecipients;
            cmdCancel.Text = Resources.GEN_Cancel;
            cmdOK.Text = Resources.GEN_Save;
            uctlDragEditList.PstrButtonText = Resources.GEN_ListEdit;
            oConfig.SetHelpProvider(helpProvider, this, 728);
            // Called last because it formats label text set by InitializeComponent. Assigning
            // Checked a different value raises chkEnable_CheckedChanged, which performs the file
            // check and enables the controls.
            M_DisplayConfig();
        }

#endregion Constructors 

#region Methods (8) 

// Private Methods (8) 

        private void cmdCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void chkEnable_CheckedChanged(object sender, EventArgs e)
        {
            if (chkEnable.Checked == true)
            {
                // we have to assure that the file exists
                string strFileName = moOutgoing.P_RewriteRealNameFullFileName;
                // An existing file is kept as is; only a missing one is created.
                if (File.Exists(strFileName))
                {
                    SetDirty();
                }
                else
                {
                    try
                    {
                        CreateNewFile(strFileName);
                        SetDirty();
                    }
                    catch (Exception exc)
                    {
                        MessageBox.Show(this,
                            string.Format(Resources.REWRITEREALNAMES_CannotCreate, Resources.REWRITEREALNAMES_ListName,  strFileName, exc.Message), 
                            this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        // Unchecking here raises this handler again with Checked false. That
                        // nested call disables the controls, and then the outer call finishes with
                        // the same false state.
                        this.chkEnable.Checked = false;
                    }
                }
            }
            else
            {
                // Disabling also counts as a change, so OK becomes available in both directions.
                SetDirty();
            }
            uctlDragEditList.Enabled = chkEnable.Checked;
            // The path is handed to the edit control even when disabled, so it is ready if the box
            // is checked later.
            uctlDragEditList.PstrPathToFileToEdit = moOutgoing.P_RewriteRealNameFullFileName;
            cmdCheck.Enabled = chkEnable.Checked;
        }

        private void CreateNewFile(string strFileName)
        {
            // Creates the file empty (or truncates it). The returned stream must be closed,
            // because otherwise the handle stays open and the editor or parser could hit a sharing
            // error.
            FileStream oFile = File.Create(strFileName, 10, FileOptions.None);
            // we have to close file to avoid sharing error
            oFile.Close();
        }

        private void M_DisplayConfig()
        {
            // The label's designer text holds a placeholder that receives the check button's
            // caption. This is formatted only once, since this method runs only from the
            // constructor.
            lbExplication.Text = string.Format(lbExplication.Text, cmdCheck.Text);
            chkEnable.Checked = moOutgoing.P_fRewriteRealNames;
        }

        private void SetDirty()
        {
            cmdOK.Enabled = true; // anyway we will store a new config 
        }

        private void UpdateProps()
        {
            moOutgoing.P_fRewriteRealNames = chkEnable.Checked;
        }

        private void cmdCheck_Click(object sender, EventArgs e)
        {
            // we create a fake SmtpAddresses to test RealNames Field rules
            oclSmtpAddresses oSmtpAddresses = new oclSmtpAddresses(moRecipients, moOutgoing, false);
            String strErrorMessage;
            // False means the file itself failed. True with a non-empty message means the file was
            // read but some entries were rejected, and the message lists them.
            if (oSmtpAddresses.M_RewriteRealNamesDateFromFile(out strErrorMessage))
            {
                if (string.IsNullOrEmpty(strErrorMessage))
                {
                    MessageBox.Show(this, string.Format(Resources.REWRITEREALNAMES_AllOK,Resources.REWRITEREALNAMES_ListName), this.Text,
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else
                {
                    MessageBox.Show(this, string.Format(Resources.REWRITEREALNAMES_SomeNOK, Resources.REWRITEREALNAMES_ListName, strErrorMessage),
                        this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
            else
            {
                MessageBox.Show(this,
                    string.Format(Resources.REWRITEREALNAMES_FileErr, 
                    Resources.REWRITEREALNAMES_ListName, moOutgoing.P_RewriteRealNameFullFileName, strErrorMessage),
                    this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            // we don't check it, if question, we can use check button
            this.moOutgoing.P_fRewriteRealNames = this.chkEnable.Checked;
            this.DialogResult = DialogResult.OK;
            this.Close();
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmOutgoingRewriteRealNames));
            this.chkEnable = new System.Windows.Forms.CheckBox();
            this.lbExplication = new System.Windows.Forms.Label();
            this.cmdCheck = new System.Windows.Forms.Button();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.uctlDragEditList = new Lannetra.Config.Controls.uctlDragButton();
            this.helpProvider = new System.Windows.Forms.HelpProvider();
            this.SuspendLayout();
            // 
            // chkEnable
            // 
            resources.ApplyResources(this.chkEnable, "chkEnable");
            this.helpProvider.SetHelpKeyword(this.chkEnable, resources.GetString("chkEnable.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.chkEnable, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("chkEnable.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.chkEnable, resources.GetString("chkEnable.HelpString"));
            this.chkEnable.Name = "chkEnable";
            this.helpProvider.SetShowHelp(this.chkEnable, ((bool)(resources.GetObject("chkEnable.ShowHelp"))));
            this.chkEnable.UseVisualStyleBackColor = true;
            this.chkEnable.CheckedChanged += new System.EventHandler(this.chkEnable_CheckedChanged);
            // 
            // lbExplication
            // 
            resources.ApplyResources(this.lbExplication, "lbExplication");
            this.helpProvider.SetHelpKeyword(this.lbExplication, resources.GetString("lbExplication.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.lbExplication, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("lbExplication.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.lbExplication, resources.GetString("lbExplication.HelpString"));
            this.lbExplication.Name = "lbExplication";
            this.helpProvider.SetShowHelp(this.lbExplication, ((bool)(resources.GetObject("lbExplication.ShowHelp"))));
            // 
            // cmdCheck
            // 
            resources.ApplyResources(this.cmdCheck, "cmdCheck");
            this.helpProvider.SetHelpKeyword(this.cmdCheck, resources.GetString("cmdCheck.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdCheck, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdCheck.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdCheck, resources.GetString("cmdCheck.HelpString"));
            this.cmdCheck.Name = "cmdCheck";
            this.helpProvider.SetShowHelp(this.cmdCheck, ((bool)(resources.GetObject("cmdCheck.ShowHelp"))));
            this.cmdCheck.UseVisualStyleBackColor = true;
            this.cmdCheck.Click += new System.EventHandler(this.cmdCheck_Click);
            // 
            // cmdOK
            // 
            resources.ApplyResources(this.cmdOK, "cmdOK");
            this.helpProvider.SetHelpKeyword(this.cmdOK, resources.GetString("cmdOK.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdOK, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdOK.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdOK, resources.GetString("cmdOK.HelpString"));
            this.cmdOK.Name = "cmdOK";
            this.helpProvider.SetShowHelp(this.cmdOK, ((bool)(resources.GetObject("cmdOK.ShowHelp"))));
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            resources.ApplyResources(this.cmdCancel, "cmdCancel");
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.helpProvider.SetHelpKeyword(this.cmdCancel, resources.GetString("cmdCancel.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.cmdCancel, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("cmdCancel.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.cmdCancel, resources.GetString("cmdCancel.HelpString"));
            this.cmdCancel.Name = "cmdCancel";
            this.helpProvider.SetShowHelp(this.cmdCancel, ((bool)(resources.GetObject("cmdCancel.ShowHelp"))));
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // uctlDragEditList
            // 
            resources.ApplyResources(this.uctlDragEditList, "uctlDragEditList");
            this.helpProvider.SetHelpKeyword(this.uctlDragEditList, resources.GetString("uctlDragEditList.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this.uctlDragEditList, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("uctlDragEditList.HelpNavigator"))));
            this.helpProvider.SetHelpString(this.uctlDragEditList, resources.GetString("uctlDragEditList.HelpString"));
            this.uctlDragEditList.Name = "uctlDragEditList";
            this.uctlDragEditList.PfAlwaysUseTxtAssociation = false;
            this.uctlDragEditList.PstrPathToFileToEdit = null;
            this.uctlDragEditList.PstrToolTip = "";
            this.helpProvider.SetShowHelp(this.uctlDragEditList, ((bool)(resources.GetObject("uctlDragEditList.ShowHelp"))));
            // 
            // helpProvider
            // 
            resources.ApplyResources(this.helpProvider, "helpProvider");
            // 
            // frmOutgoingRewriteRealNames
            // 
            this.AcceptButton = this.cmdOK;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.cmdCancel;
            this.Controls.Add(this.uctlDragEditList);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.cmdCheck);
            this.Controls.Add(this.lbExplication);
            this.Controls.Add(this.chkEnable);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.helpProvider.SetHelpKeyword(this, resources.GetString("$this.HelpKeyword"));
            this.helpProvider.SetHelpNavigator(this, ((System.Windows.Forms.HelpNavigator)(resources.GetObject("$this.HelpNavigator"))));
            this.helpProvider.SetHelpString(this, resources.GetString("$this.HelpString"));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmOutgoingRewriteRealNames";
            this.helpProvider.SetShowHelp(this, ((bool)(resources.GetObject("$this.ShowHelp"))));
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);
            this.PerformLayout();
        }

#endregion Designer 
    }
}
