using System;
using System.Collections.Generic;
using System.Windows.Forms;

using System.IO;
using GenUtilC;
using TalneFen;
using RS = PmgResources.Properties.Resources;
using RenroLin;

namespace Lannetra.Config
{
    /// <summary>
    /// Props dialogs do not use <see cref="LannetraFormState"/>, because Props dialogs don't need to
    /// restore their state.  They need to open at a standard position each time.
    /// </summary>
    public partial class frmProp : Form
    {
        public frmProp()
        {
            InitializeComponent();
        }

        /// <summary>
        /// One combo row, pairing the shown label with the account it stands for.
        /// </summary>
        protected class CListPop3
        {
            public string PLabel { get; set; }
            public oclPop3Account PPop3Account { get; set; }
        }

        /// <summary>
        /// Fill the 'Use POP3' combo
        /// </summary>
        protected static void FillPop3Combo(ComboBox comboPop3Account, oclPop3Accounts oPop3Accounts)
        {
            //'List
            List<CListPop3> listPop3Accounts = new List<CListPop3>();
            listPop3Accounts.Clear();
            oPop3Accounts.PList.ForEach(oPop3Account => 
            {
                CListPop3 oCList = new CListPop3();
                oCList.PLabel = oPop3Account.PstrLabel;
                oCList.PPop3Account = oPop3Account;
                listPop3Accounts.Add(oCList); 
            });
            //'Sort
            listPop3Accounts.Sort(delegate(CListPop3 x, CListPop3 y)
            {
                // Labels are sorted ignoring case.
                return string.Compare(x.PLabel, y.PLabel, true);
            });
            //'Add Label = (None)
            CListPop3 oCListNone = new CListPop3();
            // Inserted after sorting so "(None)" is always item 0. Its null account stands for no
            // POP3 account.
            oCListNone.PLabel = RS.LABEL_NONE;
            oCListNone.PPop3Account = null;
            listPop3Accounts.Insert(0, oCListNone);
            //'Attach this list to its combo control
            comboPop3Account.DataSource = listPop3Accounts;
            // DisplayMember must match the property name PLabel. Renaming that property would make
            // the combo show the type name instead.
            comboPop3Account.DisplayMember = "PLabel";
        }

        internal class CListRecip {
            public string PLabel { get; set; }
            public oclRecipient PRecipient { get; set; }
        }

        /// <summary>
        /// Fill the combo of recipients
        /// </summary>
        internal static void FillRecipientCombo(ComboBox comboRecipient, oclRecipients oRecipients, bool fAddNone)
        {
            //'Load up a sorted list to attach to comboRecipient
            List<CListRecip> listRecipients = new List<CListRecip>();
            List<string> uniqueRecipients = new List<string>();
            oRecipients.PList.ForEach(oRecipient => {
                CListRecip oCList = new CListRecip();
                oCList.PLabel = oRecipient.PSmtpAddress;
                { // Prevent use of the same address.
                    if (false == uniqueRecipients.Contains(oCList.PLabel.ToLower()))
                    {
                        oCList.PRecipient = oRecipient;
                        listRecipients.Add(oCList);
                        uniqueRecipients.Add(oCList.PLabel.ToLower());
                    }    
                }
            });
            //'Sort
            listRecipients.Sort(delegate(CListRecip x, CListRecip y)
            {
                return string.Compare(x.PLabel, y.PLabel, true);
            });
            // The "(None)" entry goes in after sorting so it stays first, and its PRecipient is
            // null.
            if (fAddNone) {
                CListRecip oCListNone = new CListRecip();
                oCListNone.PLabel = RS.LABEL_NONE;
                oCListNone.PRecipient = null;
                listRecipients.Insert(0, oCListNone);
            }

            //'Attach this list to its combo control
            comboRecipient.DataSource = listRecipients;
            comboRecipient.DisplayMember = "PLabel";
        }

        internal class CListWhatToSend
        {
            public string PLabel { get; set; }
            public oclRule.WhatToSend PWhatToSend { get; set; }

            public CListWhatToSend(string strLabel, oclRule.WhatToSend whatToSend)
            {
                PLabel = strLabel;
                PWhatToSend = whatToSend;
            }
        }

        /// <summary>
        /// A supplied data source is used as given and must expose PLabel. Without one, Full and
        /// Minimal are listed, and Plain is added only when fIncludePlainMsg is set.
        /// </summary>
        internal static void FillWhatToSend(ComboBox cmbWhatToSend, object useDataSource, bool fIncludePlainMsg)
        {
            //'Populate WhatToSend combo and set to default value
            if (useDataSource == null) { // no data source provided, so we fill in the standard values
                List<CListWhatToSend> listWhatToSend = new List<CListWhatToSend>();
                listWhatToSend.Add(new CListWhatToSend(oclRule.WhatToSendToString(oclRule.WhatToSend.NotifyAndMsg),
                                                          oclRule.WhatToSend.NotifyAndMsg));
                listWhatToSend.Add(new CListWhatToSend(oclRule.WhatToSendToString(oclRule.WhatToSend.NotifyAndHdrs),
                                                          oclRule.WhatToSend.NotifyAndHdrs));
                if (fIncludePlainMsg) {
                    listWhatToSend.Add(new CListWhatToSend(oclRule.WhatToSendToString(oclRule.WhatToSend.PlainMsg),
                                                              oclRule.WhatToSend.PlainMsg));
                }
                cmbWhatToSend.DataSource = listWhatToSend;
            } else {
                cmbWhatToSend.DataSource = useDataSource;
            }
            cmbWhatToSend.DisplayMember = "PLabel";
        }
    
        /// <summary>
        /// If this is a tabbed UI, then pull the Accelerator key from the TabPage text, 
        /// and put it in the Alt property field of the text.
        /// </summary>
        /// <param name="contr">Pass a TabControl type field, for instace</param>
        internal static void GetAltAcceleratorKey(Control contr)
        {
            //'TabControl special case.
            if (contr is TabControl)
            {
                // Only the first tab page is read, so the control must have at least one page.
                // AltAccelerator may rewrite the text through ref, so the text is written back to
                // the page after the key is stored in the TabControl's Tag. Controls that are not
                // a TabControl are left alone.
                TabPage tp = ((TabControl)contr).TabPages[0];
                string strTabText = tp.Text;
                ((TabControl)contr).Tag = oclUtilC.AltAccelerator(ref strTabText);
                tp.Text = strTabText;
            }
        }

        //'Allow each displayable Props form to get/paint/update some object, only pass frmProp to implement
        /// <summary>
        /// Allow each displayable Props form to get/paint/update some object, only pass frmProp to implement
        /// </summary>
        public virtual void M_DisplayObject()
        { }

        /// <summary>
        /// For all neatniks to get wrapped around axil.  I don't know why I've always bundled all of my close handling code
        /// into a separate function, maybe because of cut-and-paste coding I used to do,
        /// or because I thought it might be useful for sub-class access by the sub-form, who's to know.  If any other
        /// form's goons popped me in the ear, I can't remember why.  Simplify?  Buffer this function??!! 
        /// </summary>
        /// <param name="fFormDirty">Usually the calling form's fFormDirty</param>
        /// <param name="strDialogTitle">Title Dialog, whatever it is</param>
        /// <param name="e">CancelEvent arguments</param>
        /// <returns>Whatever was returned, false == "Don't cancel", which User pays for by hitting OK</returns>
        internal bool MCancelCloseAnyway(bool fFormDirty, string strDialogTitle, FormClosingEventArgs e)
        {
            // Returns true whenever the Cancel button started this close, even if nothing was
            // changed, so the caller can tell a Cancel close from other closes. The form stays
            // open only when the form is dirty and the user answers Cancel in the prompt.
            // cmdCancel_Click must run before FormClosing, or this returns false and never
            // prompts.
            if (mfCloseClicked)
            {
                if (fFormDirty)
                {
                    // Button2 (Cancel) is the default, so pressing Enter keeps the form and its
                    // unsaved changes.
                    if ((DialogResult.Cancel == MessageBox.Show(RS.GEN_CancelCloseAnyway,
                                                               strDialogTitle,
                                                               MessageBoxButtons.OKCancel,
                                                               MessageBoxIcon.Question,
                                                               MessageBoxDefaultButton.Button2)))
                    {
                        //'Thud.  Do they know when ours-er-thum they want?
                        e.Cancel = true;
                        //'When you cancel "Cancel Close", YOU are not clicking on the close button.  Reset it, so we can ask
                        //'any number of times.
                        mfCloseClicked = false;
                    }
                }
                return true;
            }
            else
            {
                return false;
            }
        }
    
        /// <summary>
        /// Set only by cmdCancel_Click and cleared only when the user refuses to discard changes.
        /// </summary>
        private bool mfCloseClicked = false;

        //'Has the form been modified?  Do you want to save your changes first?  Press and explain yes/no/cancel
        internal static bool MTrySaveBeforeClose(string strTitle, string strText, System.Windows.Forms.FormClosingEventArgs e)
        {
            bool fSave = false;

            // Cancel is the default button. Any answer other than Yes or No, including closing the
            // message box, sets e.Cancel. The result is then false, just as for No, so callers
            // must check e.Cancel as well as the returned value.
            switch (MessageBox.Show(strText,
                                    strTitle,
                                    System.Windows.Forms.MessageBoxButtons.YesNoCancel,
                                    System.Windows.Forms.MessageBoxIcon.Question,
                                    System.Windows.Forms.MessageBoxDefaultButton.Button3))
            {
                case DialogResult.Yes:
                    fSave = true;
                    break;
                case DialogResult.No:
                    break;
                default:
                    e.Cancel = true;
                    break;
            }

            return fSave;
        }

        //'All forms must acknowledge this.  Everyone is very sad when they abandon ship.
        internal void cmdCancel_Click(object sender, EventArgs e)
        {
            // Marks the close as a Cancel close for MCancelCloseAnyway.
            mfCloseClicked = true;
        }


    
        //'Centralize this useful little function if possible.  AKA, someone could create a directory named foo.txt
        /// <summary>
        /// Display the appropriate dialog and check all the arcane rules required to define a file
        /// </summary>
        /// This checks for create file privileges, file existence, UNC file, etc.
        /// <param name="oConfig">instance of config</param>
        /// <param name="strDialogTitle">dialog title</param>
        /// <param name="strSelectedFilename">selected filename</param>
        /// <returns>Success/failure</returns>
        internal static bool SelectFile(oclConfig oConfig, string strDialogTitle, out string strSelectedFilename)
        { 
            strSelectedFilename = string.Empty;
            // The location rule is shown before the picker. Cancel here returns false without
            // opening the dialog.
            if (DialogResult.OK == MessageBox.Show(string.Format(RS.SelectFile_FileLocation, Path.GetDirectoryName(oConfig.ConfigIniFile)),
                                                   strDialogTitle,
                                                   MessageBoxButtons.OKCancel,
                                                   MessageBoxIcon.Information)) {
                
                bool fRet;
                using (OpenFileDialog openFileDialog1 = new OpenFileDialog())
                {
                    openFileDialog1.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*";
                    openFileDialog1.FilterIndex = 0;
                    // CheckFileExists is off so the user can type a new name. The file is then
                    // created below.
                    openFileDialog1.CheckFileExists = false;
                    openFileDialog1.CheckPathExists = true;
                    openFileDialog1.AddExtension = true;
                    openFileDialog1.InitialDirectory = Path.GetDirectoryName(oConfig.ConfigIniFile);
                    openFileDialog1.Title = strDialogTitle;

                    fRet = false;
                    if (DialogResult.OK == openFileDialog1.ShowDialog())
                    {
                        // UNC paths skip the location check and are accepted as picked.
                        if (oclUtilC.IsUncPath(openFileDialog1.FileName)) {
                            //all UNC paths are acceptable.  cant vet it.
                            fRet = true;
                        //'Is this the location of the config file
                        } else if (String.Equals(Path.GetDirectoryName(oConfig.ConfigIniFile), 
                                                  Path.GetDirectoryName(openFileDialog1.FileName), StringComparison.InvariantCultureIgnoreCase)) {
                            fRet = true;
                        } else {
                            //'Oops, this location is not acceptable
                            MessageBox.Show(string.Format(RS.SelectFile_FileLocation, Path.GetDirectoryName(oConfig.ConfigIniFile)),
                                            strDialogTitle,
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.Stop);
                        }

                        //'We need to create the file?  Test for privileges?
                        if (fRet && false == File.Exists(openFileDialog1.FileName)) {
                            // Create the file or throw.
                            // http://msdn.microsoft.com/en-us/library/system.io.file.create.aspx
                            try {
                                // File.Create returns an open stream. Disposing it at once
                                // releases the handle so the new empty file can be opened later.
                                // Creating it here checks write access while the user can still
                                // pick another place.
                                File.Create(openFileDialog1.FileName).Dispose();
                            }
                            catch (Exception ex) {
                                MessageBox.Show(string.Format(RS.GEN_CantCreateFile, ex.Message),
                                                strDialogTitle,
                                                MessageBoxButtons.OK,
                                                MessageBoxIcon.Stop);
                                fRet = false;

                            }
                        }
                    }
                    // On any failure the out value is empty, never a partly accepted name.
                    strSelectedFilename = (fRet ? openFileDialog1.FileName : string.Empty);
                }
                return fRet;
            }

            return false;
        }

        /// <summary>
        /// A local file can only come from the settings folder (see SelectFile), so only its name
        /// is kept. For example, "C:\Cfg\notes.txt" becomes "notes.txt". A UNC path is kept whole.
        /// Null or empty gives an empty string.
        /// </summary>
        internal string PrepFilenameForProperty(string strCompleteFilename)
        {
            //'If local file, just put in the filename, which uses the executable path.
            //'If UNC file, add the \\sharename\path.
            //'Nothing, empty string
            if (string.IsNullOrEmpty(strCompleteFilename)) {
                return string.Empty;
            }
            if (oclUtilC.IsUncPath(strCompleteFilename)) {
                return strCompleteFilename;
            }
            return Path.GetFileName(strCompleteFilename);
        }

        //'TextboxSetDirectoryAutoComplete
        /// <summary>
        /// Fill in an autocomplete value for the text box, given that the correct Ldap settings are interpreted correctly.
        /// <list>1) set a path for the smtp address on the foo@thing.com, apparently this works for ADSI
        /// and only on the first part of this.  could do fooX@. But 'thing' gets banged right up--doesn't even entertain
        /// typing an @.</list>
        /// </summary>
        public static bool TextboxSetDirectoryAutoComplete(oclInternalMailServer oInternalMailServer, TextBox txtSmtpAddress,
                                                           bool fAlwaysRefresh)
        {
            if (oInternalMailServer.PLdap is oclLdapAdsi)
            {
                oclLdapAdsi oLdapAdsi = (oclLdapAdsi)oInternalMailServer.PLdap;
                // The directory search runs only when a refresh is forced or no list has been
                // cached yet. Otherwise the cached PSmtpAddresses are reused.
                if (fAlwaysRefresh || null == oLdapAdsi.PSmtpAddresses)
                {
                    // Sets the shared hourglass setting before the blocking directory search.
                    GenUtilC.CHourGlass.Enabled = true;  //'Save the Pref that says "Enable dem glasses mon!!!!
                    using (GenUtilC.CHourGlass oCHourGlass = new GenUtilC.CHourGlass(true))
                    {
                        oLdapAdsi.M_ConnectAndSearch(string.Empty);
                    }
                }

                //'If nothing, none;
                if (null == oLdapAdsi.PSmtpAddresses) {
                    txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.None;
                    return false;
                }

                AutoCompleteStringCollection autoCompleteCollection = new AutoCompleteStringCollection();
                foreach (string s in oLdapAdsi.PSmtpAddresses) {
                    autoCompleteCollection.Add(s);
                }
                txtSmtpAddress.AutoCompleteCustomSource = autoCompleteCollection;
                txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.Suggest;
                return true;
            }

            else if (oInternalMailServer.PLdap is oclLdapDomino)
            {
                oclLdapDomino oLdapDomino = (oclLdapDomino)oInternalMailServer.PLdap;

                // Domino searches need the server address and port from the mail server settings.
                if (fAlwaysRefresh || null == oLdapDomino.PSmtpAddresses)
                {
                    using (GenUtilC.CHourGlass oCHourGlass = new GenUtilC.CHourGlass(true))
                    {
                        oLdapDomino.M_ConnectAndSearch(oInternalMailServer.P_strLdapSrvIpAddr, oInternalMailServer.P_intLdapSrvPort,
                                                       string.Empty);
                    }
                }

                //'If nothing, none;
                if (null == oLdapDomino.PSmtpAddresses) {
                    txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.None;
                    return false;
                }

                AutoCompleteStringCollection autoCompleteCollection = new AutoCompleteStringCollection();
                foreach (string s in oLdapDomino.PSmtpAddresses) {
                    autoCompleteCollection.Add(s);
                }
                txtSmtpAddress.AutoCompleteCustomSource = autoCompleteCollection;
                txtSmtpAddress.AutoCompleteMode = AutoCompleteMode.Suggest;
                return true;
            }
            // Any other directory type leaves the text box untouched.
            return false;
        }

        //'CanDirectoryAutoComplete
        public static bool CanDirectoryAutoComplete(oclInternalMailServer oInternalMailServer)
        {
            // ADSI lookups are offered only when a current AD domain can be found. Domino is
            // always offered, and anything else never is.
            if (oInternalMailServer.PLdap is oclLdapAdsi)
            {
                string strDomain = oclLdapAdsi.GetCurrentAdDomain();
                return (string.IsNullOrEmpty(strDomain) == false);
            }
            else if(oInternalMailServer.PLdap is oclLdapDomino)
            {
                // We can't really test this easily.  And if not, its just another field to type.
                // Return true, always
                return true;
            }
            else
            {
                //'Don't Do It
                return false;
            }

        }

        /// <summary>
        /// This one is just easier indirectly
        /// </summary>
        public static bool IsServerProtocolViolation(string strErrMsg, oclVBPop3AccountRebex.Pop3State enuPop3State)
        {
            // Both conditions must hold: the session is disconnected and the message contains
            // "ServerProtocolViolation" in any case. strErrMsg must not be null.
            if (oclVBPop3AccountRebex.Pop3State.Disconnected == enuPop3State
                 &&
                 -1 != strErrMsg.IndexOf("ServerProtocolViolation", StringComparison.InvariantCultureIgnoreCase))
            {
                return true;
            }
            return false;
        }
    }
}
