/*
 * Base user control for the configuration tabs, giving virtual display and commit methods plus
 * static helpers that tabs share. The display and commit methods throw NotSupportedException
 * unless a derived control overrides them, so each tab must override the ones it is called
 * through. The static helpers only read the configuration objects passed in: one reports whether
 * any enabled POP3 account or rule can send bounce messages, and another compares the internal
 * mail server port with the outgoing listen port and warns the user in a message box on a clash. A
 * third fills the support contract controls and points the upgrade link at a URL built from
 * license and version data.
 */
#region using

using System;
using System.Drawing;
using System.Windows.Forms;

using GenUtilB;
using GenUtilC;
using TalneFen;
using PmgResources.Properties;
using RenroLin;

#endregion using

namespace Lannetra.Config
{
    /// <summary>
    /// Base class for the configuration user controls of PMG.
    /// </summary>
    public class uctlConfig : UserControl
    {
        /// <summary>
        /// Stays null here because InitializeComponent never assigns it, so Dispose checks for null
        /// before disposing it.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary/>
        public uctlConfig()
        {
            InitializeComponent();
        }

        #region Display Abstratct methods

        //=================================================================*/
        /// <summary/>
        public virtual void M_DisplayConfig()
        {
            // A derived tab that is asked to display its configuration without overriding this
            // throws at the call.
            throw new NotSupportedException();
        }

        /// <summary/>
        public virtual void M_SetFocusToTab()
        {}
        #endregion Display Abstratct methods


        #region Abstract methods

        //=================================================================*/
        /// <summary/>
        public virtual bool M_Commit()
        {
            // Each overload throws on its own, so overriding one overload does not cover calls
            // made through the others.
            throw new NotSupportedException();
        }

        //=================================================================*/
        /// <summary/>
        public virtual bool M_Commit(out bool fIntterListDirty)
        {
            // The out flag reports whether the list named in the parameter changed, for callers
            // that need to refresh after a commit.
            throw new NotSupportedException();
        }

        //=================================================================*/
        /// <summary/>
        public virtual bool M_Commit(out bool fIntterListDirty, out bool fStayInForm)
        {
            // The second out flag lets a tab ask its caller to keep the form open after
            // committing.
            throw new NotSupportedException();
        }
        #endregion Abstract methods

        #region Static methods
        //=================================================================*/
        /// <summary>
        /// Check if any POP3 or Rule can bounce, so that if the "Sender to be notified..."
        /// textbox is empty we can warn the user.
        /// </summary>
        /// <param name="txtSenderBounceMsgs"></param>
        /// <param name="oPop3Accounts"></param>
        /// <param name="oRules"></param>
        /// <returns></returns>
        public static bool CheckConfigCanBounce(Control txtSenderBounceMsgs,
            oclPop3Accounts oPop3Accounts, oclRules oRules)
        {
            // Accounts with PfDisable set are skipped even when their bounce flags are set; the
            // first enabled account with any of the three bounce options returns true at once.
            foreach (oclPop3Account oPop3Account in oPop3Accounts.PList)
            {
                if (oPop3Account.PfDisable == false) {
                    if (oPop3Account.PfUnknownInDomainSendBounceMsg ||
                        oPop3Account.PfLeftCompanyBounce ||
                        oPop3Account.PfTooBigSendBounceMsg) { 
                        return true;
                    }
                }
            }
            // A rule counts only when it is both enabled and set to send a bounce; empty account
            // and rule lists fall through to false.
            foreach (oclRule oRule in oRules.PList)
            {
                if (oRule.PfEnabled && oRule.PfSendBounceMsg) {
                    return true;
                }
            }

            return false;
        }

        //=================================================================*/
        protected static void MCheckAndNotifyIpPortParms(Form frmOwner,
            oclInternalMailServer oInternalMailServer, oclOutgoing oOutgoing)
        {
            string strErrMsg;
            // The message box appears only on a clash; its caption is taken from the owner form's
            // Text.
            if (!M_CheckIpPortParms(oInternalMailServer, oOutgoing, out strErrMsg)) {
                MessageBox.Show(frmOwner, strErrMsg, frmOwner.Text, 
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        //=================================================================*/
        /// <summary>
        /// Checks if Port clash between internal mail server and Outgoing 
        /// which is the case for SBS or Exchange
        /// </summary>
        /// <param name="oInternalMailServer"></param>
        /// <param name="oOutgoing"></param>
        /// <param name="strErrMsg"></param>
        /// <returns></returns>
        static bool M_CheckIpPortParms(oclInternalMailServer oInternalMailServer,
            oclOutgoing oOutgoing, out string strErrMsg)
        {
            // A port of 0 means no port is set and is replaced by the protocol default that
            // oclConfig gives for SMTP with implicit SSL.
            int intInternalMailServerPort = oInternalMailServer.P_intSendIncomingToPortForConfig;

            if (intInternalMailServerPort == 0) {
                intInternalMailServerPort = oclConfig.DefaultPort(oclVBSmtpClient.SSLOption.SSLImplicit, 
                    oclConfig.oeMailProtocol.SMTP);
            }

            // All four conditions must hold to report a clash. For example, a local server with
            // port 0 resolves to the default port, and if the outgoing side is active, not
            // send-only and listens on that same port, the check fails.
            if (oInternalMailServer.P_IsLocal
                && oOutgoing.P_TakeCareOf
                && !oOutgoing.PAllowSendingOnly
                && intInternalMailServerPort == oOutgoing.P_intListenOnPort)
            {
                // Moan
                oclInternalMailServer.CMailServerType oMailServerDescription;
                string strServerTypeHint;
                // Domino and Exchange server types get a hint naming their own type, while every
                // other type is described as OTHER.
                switch (oInternalMailServer.P_ServerType)
                {
                    case oclInternalMailServer.SmtpServerType.DOMINOSMTPMTA:
                    case oclInternalMailServer.SmtpServerType.DominoR5:
                    case oclInternalMailServer.SmtpServerType.Exch55:
                    case oclInternalMailServer.SmtpServerType.Exch2k:
                    case oclInternalMailServer.SmtpServerType.Exch2k7:
                    case oclInternalMailServer.SmtpServerType.Exch2k10:
                    case oclInternalMailServer.SmtpServerType.Exch2k13:
                        oMailServerDescription = new oclInternalMailServer.CMailServerType(oInternalMailServer.P_ServerType);
                        strServerTypeHint = string.Format(Resources.UCTLCONFIG_PortProblemExchDom, oMailServerDescription.PName);
                        break;
                    default:
                        oMailServerDescription = new oclInternalMailServer.CMailServerType(oclInternalMailServer.SmtpServerType.OTHER);
                        strServerTypeHint = string.Format(Resources.UCTLCONFIG_PortProblemOther, oMailServerDescription.PName);
                        break;
                }

                // The message combines the receive connector name of the chosen description, the
                // clashing port and the type-specific hint.
                strErrMsg = string.Format(Resources.UCTLCONFIG_PortProblem,
                    oMailServerDescription.PReceiveConnName, intInternalMailServerPort, strServerTypeHint);

                return false;
            }
            else
            {
                // On success the out message is null, so callers must test the return value before
                // using it.
                strErrMsg = null;
                return true;
            }
        }

        //=================================================================*/
        /// <summary>
        /// Show support info on a tab, like General or Checks
        /// </summary>
        /// <param name="oLicensePmg"></param>
        /// <param name="txtSupportContractID"></param>
        /// <param name="lbSupportContractExpires"></param>
        /// <param name="toolTip"></param>
        /// <param name="linkCheckforUpgrade"></param>
        protected static void MShowsupportInfo(
            oclLicensePmg oLicensePmg,
            TextBox txtSupportContractID,
            Label lbSupportContractExpires,
            ToolTip toolTip,
            LinkLabel linkCheckforUpgrade)
        {
            // Yellow marks an expired support contract, and white is used for every other case.
            Color clrExpired = Color.Yellow;
            Color clrNotExpired = Color.White;

            oclProductSupport oProductSupport = new oclProductSupport("BELBEDOR MailGate");
            // Called before any of the P_ properties below are read.
            oProductSupport.M_AboutSupport();
            txtSupportContractID.Text = oProductSupport.P_ShowContractSupportID;

            // With no expiration label, the expiry label is hidden and the contract ID box is
            // reset to white; otherwise both take yellow when expired.
            if (string.IsNullOrEmpty(oProductSupport.P_ExpirationLabel))
            {
                lbSupportContractExpires.Visible = false;
                txtSupportContractID.BackColor = clrNotExpired;
            }
            else
            {
                lbSupportContractExpires.Visible = true ;
                lbSupportContractExpires.Text = string.Format(Resources.GEN_ExpiresOn, 
                    oProductSupport.P_ExpirationLabel);
                lbSupportContractExpires.BackColor = (oProductSupport.P_IsExpired ? clrExpired : clrNotExpired);
                txtSupportContractID.BackColor = (oProductSupport.P_IsExpired ? clrExpired : clrNotExpired);
            }

            string languageCode = string.Empty;
            // The format fills Lang, ContractID and InstalledVersion in that order. ContractID is
            // left empty when oLicensePmg.P_Expires is true, and otherwise carries the support ID
            // read from the registry.
            var strURL = string.Format(
                oclConfig.URL_Pmg + @"check4upgrade/?Lang={0}&ContractID={1}&InstalledVersion={2}" + 
                    languageCode,
                Resources.GEN_LangFolderURL,
                oLicensePmg.P_Expires ? string.Empty :
                    oProductSupport.P_strProductSupportIdFromReg,
                oclUtilC.ConstructAppVersionNumber());
            // The tooltip shows the full URL, so the user can see where the link leads before
            // clicking it.
            toolTip.SetToolTip(linkCheckforUpgrade, strURL);

            // Add url as link on Checking for upgrade
            linkCheckforUpgrade.Links.Clear();
            // The single link spans from 0 to the full text length, so the whole label is
            // clickable and carries the URL as its link data; clearing first keeps repeated calls
            // from adding more links.
            linkCheckforUpgrade.Links.Add(
                new LinkLabel.Link(0, linkCheckforUpgrade.Text.Length, strURL));
        }
        #endregion Static methods


        //=================================================================*/
        /// <summary>
        /// Ask Form to set the Helptopic for the given control
        /// </summary>
        /// <param name="control"></param>
        /// <param name="topicID"></param>
        internal void SetHelptopicID(Control control, int topicID)
        {
            ((frmConfigMain)this.FindForm()).SetHelptopicID(control, topicID);
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Managed components are released only on an explicit Dispose, not on finalization,
            // following the standard dispose pattern.
            if(disposing && components != null)
            {
                components.Dispose();
            }
            // The base call is always made, so the UserControl releases its own resources whether
            // or not components exist.
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // uctlConfig
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Name = "uctlConfig";
            this.Size = new System.Drawing.Size(635, 374);
            this.ResumeLayout(false);

        }
        #endregion
    }
}
