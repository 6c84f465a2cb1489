/*
 * Edits the settings of an internal mail server object: server type, send-to host and port, SSL
 * option, SMTP login, and a directory host and port. M_DisplayConfig copies the stored object into
 * the controls and clears the dirty flag. The control change handlers set the flag again and raise
 * SettingsChanged. M_Commit validates and writes the controls back only when the flag is set. The
 * server type chosen in the combo decides, through a temporary oclInternalMailServer, which
 * directory fields are shown and required. Two buttons test the SMTP connection and the directory
 * lookup using the unsaved control values.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using GenUtilB;
using GenUtilC;
using TalneFen;
using Lannetra.Config.Utility;
using RenroLin;

// *************************************************************************************
// UserControl: Configuration Parameters for the Internal Mail Server
// *************************************************************************************
namespace Lannetra.Config
{
   public class uctlIntMailSrv : uctlConfig
   {
      /// <summary>
      /// The object passed to the constructor; M_DisplayConfig reads from it and M_Commit writes
      /// straight into it.
      /// </summary>
      private oclInternalMailServer moInternalMailServer;
      /// <summary>
      /// Used only as an argument to MCheckAndNotifyIpPortParms after displaying and after
      /// committing.
      /// </summary>
      private oclOutgoing moOutgoing;
      /// <summary>
      /// Its P_AllowSSL decides whether the SSL control stays enabled in M_DisplayConfig.
      /// </summary>
      private oclLicensePmg moLicenseLannetra;
      /// <summary>
      /// Read once in the constructor. Together with the local checkbox, it decides whether the Try
      /// Connection button is enabled.
      /// </summary>
      private bool mfConfigFolderFromCommandLine;

      /// <summary>
      /// Cleared at the end of M_DisplayConfig and set by every change handler; M_Commit does
      /// nothing while it is false.
      /// </summary>
      private bool mfDirty;
      /// <summary>
      /// Raised with a null sender each time SetDirty(true) runs, but not when the flag is cleared.
      /// </summary>
      public event System.EventHandler SettingsChanged;

      private System.ComponentModel.IContainer components;
      #region "designer components"
      private System.Windows.Forms.Label lbMailserverName;
      private System.Windows.Forms.TextBox txtSendIncomingTo;
      private System.Windows.Forms.ComboBox cmbServerType;
      private System.Windows.Forms.Label lbServerType;
      private System.Windows.Forms.GroupBox groupboxIntMailSrv;
      private System.Windows.Forms.GroupBox groupboxDirectory;
      private System.Windows.Forms.Button cmdDirecoryCheck;
      private System.Windows.Forms.Label lbDirectoryIp;
      private System.Windows.Forms.Label lbPassword;
      private uctlPassword uctlSmtpPwd;
      private System.Windows.Forms.Label lbUsername;
      private System.Windows.Forms.TextBox txtSmtpUser;
      private System.Windows.Forms.CheckBox chkSmtpAuth;
      private uctlSSL uctlSSL;
      private System.Windows.Forms.GroupBox groupboxConnectToPort;
      private System.Windows.Forms.Button cmdTryConnection;
      private System.Windows.Forms.CheckBox chkIsLocal;
      private System.Windows.Forms.TextBox txtSendIncomingToPortSpec;
      private System.Windows.Forms.RadioButton radioSendIncomingToPortSpec;
      private System.Windows.Forms.RadioButton radioSendIncomingToPortDefault;
      private System.Windows.Forms.TextBox txtDirectoryPort;
      private System.Windows.Forms.Label lbDirectoryPort;
      private System.Windows.Forms.TextBox txtDirectoryIp;
      #endregion

      /// <summary>
      /// The outgoing settings, license and command-line flag are taken from the config once here
      /// and never refreshed afterwards.
      /// </summary>
      public uctlIntMailSrv(oclInternalMailServer oInternalMailServer, oclPmgConfig oLannetraConfig)
      {
         // This call is required by the Windows.Forms Designer.
         InitializeComponent();

         this.moInternalMailServer = oInternalMailServer;
         this.moOutgoing = oLannetraConfig.POutgoing;

         moLicenseLannetra = oLannetraConfig.PLicensePmg;
         mfConfigFolderFromCommandLine = oLannetraConfig.PConfig.PConfigFolderFromCommandLine;

         // Works on the window handles, so it must run after InitializeComponent has created the
         // text boxes.
         oclUtilC.TextboxRestrictToNumbers(this.txtSendIncomingToPortSpec.Handle);
         oclUtilC.TextboxRestrictToNumbers(this.txtDirectoryPort.Handle);

         // Keeps the designer text as a format template. The Text itself is overwritten with the
         // filled-in version, so later refreshes still need the original from Tag.
         radioSendIncomingToPortDefault.Tag = radioSendIncomingToPortDefault.Text;

         // Same template trick as above: the group title gets the directory kind ("Active
         // Directory" or "Domino Directory") formatted in.
         groupboxDirectory.Tag = groupboxDirectory.Text;

         // Saved so the Domino branch can restore the plain label after the ADSI branch has
         // replaced it with a domain message.
         lbDirectoryIp.Tag = lbDirectoryIp.Text;

         lbUsername.Text = PmgResources.Properties.Resources.GEN_Username;
         lbPassword.Text = PmgResources.Properties.Resources.GEN_Password;
         cmdTryConnection.Text = PmgResources.Properties.Resources.GEN_TryConnection;
      }

      // -----------------------------------------------------------------
      // M_DisplayConfig
      // -----------------------------------------------------------------
      public override void M_DisplayConfig()
      {
         // The help topic follows the stored type here; after that, the combo selection handler
         // updates it whenever the selection changes.
         SetHelptopicID(groupboxIntMailSrv, HelptopicIDforMailSrv(moInternalMailServer.P_ServerType));

         // Binding the list fires SelectedIndexChanged, which rebuilds the directory group and
         // marks the panel dirty; SetDirty(false) further down undoes the flag.
         cmbServerType.DataSource = oclInternalMailServer.CMailServerType.PList(false);
         cmbServerType.DisplayMember = "PName";

         // Cleared first so that a stored type missing from the list leaves no selection, which
         // ValidateParms then reports.
         cmbServerType.SelectedItem = null;
         foreach (oclInternalMailServer.CMailServerType oMailserverType in (System.Collections.Generic.List<oclInternalMailServer.CMailServerType>)cmbServerType.DataSource)
         {
            if (oMailserverType.PType == moInternalMailServer.P_ServerType)
            {
               cmbServerType.SelectedItem = oMailserverType;
               break;
            }
         }

         txtSendIncomingTo.Text = moInternalMailServer.P_strSendIncomingTo;
         chkIsLocal.Checked = moInternalMailServer.P_IsLocal;

         if (!moInternalMailServer.P_IsNotConfigured)
         {
            chkIsLocal.Checked = moInternalMailServer.P_IsLocal;
         }

         // A stored port of 0 means "use the SSL default". For example, 0 checks the default
         // radio, while 2525 checks the specific radio and puts "2525" in the box.
         radioSendIncomingToPortDefault.Checked = moInternalMailServer.P_intSendIncomingToPortForConfig == 0;
         radioSendIncomingToPortSpec.Checked = moInternalMailServer.P_intSendIncomingToPortForConfig != 0;
         if (radioSendIncomingToPortSpec.Checked)
         {
            txtSendIncomingToPortSpec.Text = moInternalMailServer.P_intSendIncomingToPortForConfig.ToString();
         }

         // Without the SSL license the option is forced to NoSSL and the control is locked,
         // whatever the stored value is.
         if (moLicenseLannetra.P_AllowSSL)
         {
            uctlSSL.PSelectedOption = moInternalMailServer.P_enumUseSSL;
         }
         else
         {
            uctlSSL.PSelectedOption = oclVBSmtpClient.SSLOption.NoSSL;
            uctlSSL.Enabled = false;
         }
         // Must run after the radios and the port box are set, because CurrentSendToPort reads
         // them.
         uctlSSL.PCurrentPort = CurrentSendToPort();

         // Fills the template kept in Tag with the default port of the SSL option just selected.
         radioSendIncomingToPortDefault.Text = string.Format((string)radioSendIncomingToPortDefault.Tag, uctlSSL.PDefaultPortForSelectedOption);

         chkSmtpAuth.Checked = oclConfig.SmtpAuthToBool(moInternalMailServer.P_enumSmtpAuth);
         txtSmtpUser.Text = moInternalMailServer.P_strSmtpLogin;
         uctlSmtpPwd.txtPassword.Text = moInternalMailServer.P_strSmtpPwd;

         txtDirectoryIp.Text = moInternalMailServer.P_strLdapSrvIpAddr;
         txtDirectoryPort.Text = moInternalMailServer.P_intLdapSrvPort.ToString();

         // Every assignment above fires change handlers that set the flag, so clearing it last is
         // what leaves a freshly shown panel unchanged for M_Commit.
         SetDirty(false);

         uctlConfig.MCheckAndNotifyIpPortParms(this.FindForm(), moInternalMailServer, moOutgoing);
      }

      // -----------------------------------------------------------------
      // M_Commit
      // -----------------------------------------------------------------
      public override bool M_Commit(out bool fStayInForm)
      {
         // Returns false both when nothing changed and when validation fails. fStayInForm tells
         // the caller whether the user chose to stay and correct the input.
         fStayInForm = false;

         if (!mfDirty)
            return false;

         if (!ValidateParms(out fStayInForm))
            return false;

         // Cannot be null here, because ValidateParms rejects an empty selection.
         moInternalMailServer.P_ServerType = pSelectedMailserverType.PType;

         moInternalMailServer.P_IsLocal = chkIsLocal.Checked;

         moInternalMailServer.P_strSendIncomingTo = CurrentSendto();
         moInternalMailServer.P_enumUseSSL = uctlSSL.PSelectedOption;
         // The default radio stores 0 rather than the resolved port, so the saved port keeps
         // following whatever SSL option is selected later.
         moInternalMailServer.P_intSendIncomingToPortForConfig = radioSendIncomingToPortDefault.Checked ? 0 : CurrentSendToPort();

         moInternalMailServer.P_enumSmtpAuth = oclConfig.BoolToSmtpAuth(chkSmtpAuth.Checked, null);
         moInternalMailServer.P_strSmtpLogin = txtSmtpUser.Text;
         moInternalMailServer.P_strSmtpPwd = uctlSmtpPwd.txtPassword.Text;

         moInternalMailServer.P_strLdapSrvIpAddr = txtDirectoryIp.Text;
         // Only Domino types had this checked as positive during validation; for every other type
         // the parsed value is stored as it is.
         moInternalMailServer.P_intLdapSrvPort = CurrentLdapPort();

         // Runs again after saving so the check sees the values just written.
         uctlConfig.MCheckAndNotifyIpPortParms(this.FindForm(), moInternalMailServer, moOutgoing);

         return true;
      }

      // -----------------------------------------------------------------
      // ValidateParms
      // -----------------------------------------------------------------
      private bool ValidateParms(out bool fStayInForm)
      {
         // Checks run in this order. The first failure shows a dialog and stops; fStayInForm
         // becomes true only when the user answers OK.
         fStayInForm = false;

         if (pSelectedMailserverType == null)
         {
            fStayInForm = DiagResultCancel(PmgResources.Properties.Resources.YMS_SelectServerType, cmbServerType);
            return false;
         }

         if (string.IsNullOrEmpty(CurrentSendto()))
         {
            fStayInForm = DiagResultCancel(PmgResources.Properties.Resources.YMS_NeedServerName, txtSendIncomingTo);
            return false;
         }

         if (CurrentSendToPort() <= 0)
         {
            fStayInForm = DiagResultCancel(PmgResources.Properties.Resources.YMS_NeedServerPort, txtSendIncomingToPortSpec);
            return false;
         }

         // CheckSmtpAuth shows an OK-only box itself, so staying in the form is forced rather than
         // asked.
         if (!CheckSmtpAuth())
         {
            fStayInForm = true;
            return false;
         }


         // A throwaway object built only to learn which directory class this server type implies.
         // Host and port are required only for Domino.
         var oImpliedConfig = new oclInternalMailServer { P_ServerType = pSelectedMailserverType.PType };
         if (oImpliedConfig.PLdap is oclLdapDomino)
         {
            if (string.IsNullOrEmpty(txtDirectoryIp.Text))
            {
               fStayInForm = DiagResultCancel(PmgResources.Properties.Resources.YMS_InvalidLdapName, txtDirectoryIp);
               return false;
            }


            if (CurrentLdapPort() <= 0)
            {
               fStayInForm = DiagResultCancel(PmgResources.Properties.Resources.YMS_InvalidLdapPort, txtDirectoryPort);
               return false;
            }
         }

         return true;
      }

      // -----------------------------------------------------------------
      // DiagResultCancel
      // -----------------------------------------------------------------
      private bool DiagResultCancel(string strDialogText, Control ctrl)
      {
         // OK focuses the offending control and returns true (stay in the form); Cancel returns
         // false.
         var eAnswer = MessageBox.Show(this.FindForm(), strDialogText, PmgResources.Properties.Resources.YMS_DialogTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1);

         if (eAnswer == DialogResult.OK)
         {
            if (ctrl != null)
               ctrl.Focus();

            return true;
         }

         return false;
      }

      // -----------------------------------------------------------------
      // SetDirty
      // -----------------------------------------------------------------
      private void SetDirty(bool fDirty)
      {
         mfDirty = fDirty;
         // Clearing the flag raises no event; only a change to dirty is announced.
         if (fDirty && SettingsChanged != null)
            SettingsChanged(null, new System.EventArgs());
      }

      /// <summary>
      /// A shared handler for controls whose change needs no other work than marking the panel
      /// dirty.
      /// </summary>
      private void Setdirty_call(object sender, EventArgs e)
      {
         SetDirty(true);
      }

      // -----------------------------------------------------------------
      // pSelectedMailserverType
      // -----------------------------------------------------------------
      private oclInternalMailServer.CMailServerType pSelectedMailserverType
      {
         // Null when nothing is selected; otherwise it assumes the items are the CMailServerType
         // objects bound as DataSource.
         get
         {
            if (cmbServerType.SelectedItem == null)
               return null;

            return (oclInternalMailServer.CMailServerType)(cmbServerType.SelectedItem);
         }
      }

      // -----------------------------------------------------------------
      // HelptopicIDforMailSrv
      // -----------------------------------------------------------------
      private int HelptopicIDforMailSrv(oclInternalMailServer.SmtpServerType servType)
      {
         // Several server types share a help topic, and any type not listed falls to the default
         // topic.
         switch (servType)
         {
            case oclInternalMailServer.SmtpServerType.Exch55:
            case oclInternalMailServer.SmtpServerType.Exch2k:
               return 725;

            case oclInternalMailServer.SmtpServerType.DominoR5:
               return 733;

            case oclInternalMailServer.SmtpServerType.Exch2k10:
            case oclInternalMailServer.SmtpServerType.Exch2k13:
               return 800;

            default:
               return 610;
         }
      }

      #region "CHECK SMTP AUTH"


      private bool CheckSmtpAuth()
      {
         // With authentication off the check always passes; with it on, both the user name and the
         // password must be non-empty.
         if (chkSmtpAuth.Checked)
         {
            if (string.IsNullOrEmpty(txtSmtpUser.Text) || string.IsNullOrEmpty(uctlSmtpPwd.txtPassword.Text))
            {
               MessageBox.Show(this, PmgResources.Properties.Resources.YMS_InvalidLoginPwd, PmgResources.Properties.Resources.YMS_DialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
               return false;
            }
            return true;
         }

         return true;
      }
      #endregion

      #region "EVENT HANDLERS"

      // -----------------------------------------------------------------
      // cmbServerType_SelectedIndexChanged
      // -----------------------------------------------------------------
      private void cmbServerType_SelectedIndexChanged(object sender, EventArgs e)
      {
         // The directory check button starts disabled, and only the ADSI branch with a domain, or
         // the Domino branch, enables it again.
         groupboxIntMailSrv.Text = (pSelectedMailserverType == null) ? null : pSelectedMailserverType.PName;
         cmdDirecoryCheck.Enabled = false;
         if (pSelectedMailserverType != null)
         {
            var oImpliedConfig = new oclInternalMailServer();
            oImpliedConfig.P_ServerType = pSelectedMailserverType.PType;

            SetHelptopicID(groupboxIntMailSrv, HelptopicIDforMailSrv(oImpliedConfig.P_ServerType));

            // For ADSI the domain comes from the current machine, so the address and port inputs
            // are hidden and only the label shows the domain.
            if (oImpliedConfig.PLdap is oclLdapAdsi)
            {
               groupboxDirectory.Text = string.Format((string)groupboxDirectory.Tag, "Active Directory");
               groupboxDirectory.Visible = true;
               var lADDomain = oclLdapAdsi.GetCurrentAdDomain();
               if (string.IsNullOrEmpty(lADDomain))
               {
                  // Shown in the label in place of a domain, with the check button left disabled.
                  lADDomain = "<not in Active Directory domain>";
               }
               else
               {
                  cmdDirecoryCheck.Enabled = true;
               }

               lbDirectoryIp.Text = string.Format(PmgResources.Properties.Resources.YMS_ADDomainName, lADDomain);
               txtDirectoryIp.Visible = false;
               lbDirectoryPort.Visible = false;
               txtDirectoryPort.Visible = false;
            }
            else if (oImpliedConfig.PLdap is oclLdapDomino)
            {
               // Domino needs an explicit host and port, so the inputs are shown and the label is
               // restored from Tag.
               groupboxDirectory.Text = string.Format((string)groupboxDirectory.Tag, "Domino Directory");
               groupboxDirectory.Visible = true;
               lbDirectoryIp.Text = (string)lbDirectoryIp.Tag;
               txtDirectoryIp.Visible = true;
               lbDirectoryPort.Visible = true;
               txtDirectoryPort.Visible = true;
               cmdDirecoryCheck.Enabled = true;
            }
            else
            {
               // Types with neither directory kind hide the whole directory group.
               groupboxDirectory.Visible = false;
            }
         }

         SetDirty(true);
      }


      private void chkIsLocal_CheckedChanged(object sender, EventArgs e)
      {
         // With no selection, the code treats the type as Exch2k13, so the host box follows the
         // local checkbox.
         var eServerType = (pSelectedMailserverType == null) ? oclInternalMailServer.SmtpServerType.Exch2k13 :
                                               pSelectedMailserverType.PType;

         if (eServerType == oclInternalMailServer.SmtpServerType.DominoR5)
         {
            // Domino: user can't set a local IP (may reassess once we can store multiple send-to addresses)
            txtSendIncomingTo.Enabled = true;
         }
         else
         {
            txtSendIncomingTo.Enabled = !chkIsLocal.Checked;
         }

         // The directory address mirrors the local address when the box is checked, and otherwise
         // the typed host.
         txtDirectoryIp.Text = chkIsLocal.Checked ? "127.0.0.1" : txtSendIncomingTo.Text;

         SetDirty(true);

         // Disabled only when both the config folder came from the command line and the local box
         // is checked.
         cmdTryConnection.Enabled = !mfConfigFolderFromCommandLine || !chkIsLocal.Checked;
      }

      private void radioSendIncomingToPortSpec_CheckedChanged(object sender, EventArgs e)
      {
         // The default radio is wired to Setdirty_call, so only the specific radio controls
         // whether this box is enabled.
         txtSendIncomingToPortSpec.Enabled = radioSendIncomingToPortSpec.Checked;
         SetDirty(true);
      }

      private void uctlSSL_Change_Port(object sender, EventArgs e)
      {
         // The cast assumes Change_Port always passes this argument type. Writing Text also fires
         // txtSendIncomingToPortSpec_TextChanged.
         var oArgs = (uctlSSL.oclEventArgsPortChange)e;
         txtSendIncomingToPortSpec.Text = oArgs.NewPort.ToString();
      }

      private void uctlSSL_SettingsChanged(object sender, EventArgs e)
      {
         // Keeps the default-port label in step with the SSL option, just as M_DisplayConfig does.
         radioSendIncomingToPortDefault.Text = string.Format((string)radioSendIncomingToPortDefault.Tag, uctlSSL.PDefaultPortForSelectedOption);
         SetDirty(true);
      }

      private void chkSmtpAuth_CheckedChanged(object sender, EventArgs e)
      {
         // Only enables or disables the inputs. Their values are kept, and M_Commit stores them
         // even when authentication is off.
         lbUsername.Enabled = chkSmtpAuth.Checked;
         txtSmtpUser.Enabled = chkSmtpAuth.Checked;

         lbPassword.Enabled = chkSmtpAuth.Checked;
         uctlSmtpPwd.Enabled = chkSmtpAuth.Checked;

         SetDirty(true);
      }
      #endregion

      private string CurrentSendto()
      {
         // The local checkbox overrides whatever host has been typed.
         if (chkIsLocal.Checked) return "127.0.0.1";

         return txtSendIncomingTo.Text;
      }

      private int CurrentSendToPort()
      {
         // The default radio gives the SSL default, the specific radio gives the parsed box, and
         // neither gives 0, which validation rejects.
         if (radioSendIncomingToPortDefault.Checked)
            return uctlSSL.PDefaultPortForSelectedOption;

         if (radioSendIncomingToPortSpec.Checked)
            return oclUtilC.ZeroForInvalid(txtSendIncomingToPortSpec.Text);

         return 0;
      }

      private int CurrentLdapPort()
      {
         return oclUtilC.ZeroForInvalid(txtDirectoryPort.Text);
      }

      private void cmdTryConnection_Click(object sender, EventArgs e)
      {
         // The same host, port and login checks as ValidateParms, without the server type or
         // directory checks. The dialog answer is ignored, and any failure just aborts the test.
         if (string.IsNullOrEmpty(CurrentSendto()))
         {
            DiagResultCancel(PmgResources.Properties.Resources.YMS_NeedServerName, txtSendIncomingTo);
            return;
         }

         if (CurrentSendToPort() <= 0)
         {
            DiagResultCancel(PmgResources.Properties.Resources.YMS_NeedServerPort, txtSendIncomingToPortSpec);
            return;
         }

         if (!CheckSmtpAuth())
         {
            return;
         }

         var frmConnect = new Utility.frmTryConnection(this.FindForm());
         var oClientOptions = new oclOptions();
         // Only this test connection allows every cipher suite and SSL version; none of these
         // options are saved.
         oClientOptions.PAllowAllSslCipherSuites = true;
         oClientOptions.PAllowAllSslVersions = true;
         // Uses the current control values, not the stored object, so unsaved edits can be tested.
         frmConnect.MCheckStmpConnection(string.Empty, CurrentSendto(), CurrentSendToPort(), uctlSSL.PSelectedOption, chkSmtpAuth.Checked, txtSmtpUser.Text, uctlSmtpPwd.txtPassword.Text, oClientOptions, false, string.Empty);
      }

      private void txtSendIncomingToPortSpec_TextChanged(object sender, EventArgs e)
      {
         // A result of 0 is not passed to the SSL control, so clearing the box keeps the last
         // valid port there.
         var lPort = CurrentSendToPort();
         if (lPort != 0)
         {
            uctlSSL.PCurrentPort = lPort;
         }
         SetDirty(true);
      }

      private void cmdDirecoryCheck_Click(object sender, EventArgs e)
      {
         // Does nothing when no server type is selected.
         if (pSelectedMailserverType != null)
         {
            // Unlike the other throwaway objects, this one is built from the stored object's
            // PConfig.
            var oImpliedConfig = new oclInternalMailServer(moInternalMailServer.PConfig);
            oImpliedConfig.P_ServerType = pSelectedMailserverType.PType;

            var lNumAddresses = 0;
            var sMessage = string.Empty;
            MessageBoxIcon icon;

            if (oImpliedConfig.PLdap is oclLdapAdsi)
            {
               var olda = (oclLdapAdsi)oImpliedConfig.PLdap;
               using (new CHourGlass(true))
                  olda.M_ConnectAndSearch(string.Empty);

               // Each error goes on its own line, after a leading newline, so it appends below the
               // count text. Only the ADSI text is trimmed.
               sMessage = olda.PErrMessage == null ? string.Empty : Environment.NewLine + string.Join(Environment.NewLine, olda.PErrMessage.ToArray()).Trim();
               lNumAddresses = olda.PSmtpAddresses == null ? 0 : olda.PSmtpAddresses.Count;
            }
            else if (oImpliedConfig.PLdap is oclLdapDomino)
            {
               // Returns silently, with no message, when the Domino host is empty or the port
               // parses to 0.
               if (string.IsNullOrEmpty(txtDirectoryIp.Text) || CurrentLdapPort() == 0) return;

               var old = (oclLdapDomino)oImpliedConfig.PLdap;
               using (new CHourGlass(true))
                  old.M_ConnectAndSearch(txtDirectoryIp.Text, CurrentLdapPort(), string.Empty);

               sMessage = old.PErrMessage == null ? string.Empty : Environment.NewLine + string.Join(Environment.NewLine, old.PErrMessage.ToArray());
               lNumAddresses = old.PSmtpAddresses == null ? 0 : old.PSmtpAddresses.Count;
            }

            // Addresses and no errors gives Information. Addresses with errors, or no addresses
            // and no errors, gives Warning. No addresses with errors gives Stop.
            icon = lNumAddresses > 0 ?
               (string.IsNullOrEmpty(sMessage) ? MessageBoxIcon.Information : MessageBoxIcon.Warning) :
               (string.IsNullOrEmpty(sMessage) ? MessageBoxIcon.Warning : MessageBoxIcon.Stop);

            MessageBox.Show(this.FindForm(), string.Format(PmgResources.Properties.Resources.YMS_SmtpAddressesRetrieved, lNumAddresses) + sMessage, PmgResources.Properties.Resources.YMS_DialogTitle, MessageBoxButtons.OK, icon);
         }
      }

      private void txtSendIncomingTo_TextChanged(object sender, EventArgs e)
      {
         // Every edit overwrites the directory address, and that write also fires Setdirty_call.
         txtDirectoryIp.Text = txtSendIncomingTo.Text;  // saturate the dependent field
         SetDirty(true);
      }

      private void groupbox_Paint(object sender, PaintEventArgs e)
      {
         var gbox = (GroupBox)sender;
         // The same handler paints all three group boxes, using the panel's back color and black
         // for both colors passed in.
         oclUtilC.DrawGroupBox(this.BackColor, gbox, e.Graphics, Color.Black, Color.Black);
      }

      #region "Designer Stuff"

      /// <summary>
      /// Frees the designer container only on an explicit dispose, then lets the base class clean
      /// up.
      /// </summary>
      protected override void Dispose(bool disposing)
      {
         if (disposing && components != null)
         {
            components.Dispose();
         }
         base.Dispose(disposing);
      }


      /// <summary>
      /// Designer-generated: it creates the controls, applies the localized resources and wires
      /// every change handler used above.
      /// </summary>
      private void InitializeComponent()
      {
         System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(uctlIntMailSrv));
         this.lbMailserverName = new System.Windows.Forms.Label();
         this.txtSendIncomingTo = new System.Windows.Forms.TextBox();
         this.cmbServerType = new System.Windows.Forms.ComboBox();
         this.lbServerType = new System.Windows.Forms.Label();
         this.groupboxIntMailSrv = new System.Windows.Forms.GroupBox();
         this.groupboxDirectory = new System.Windows.Forms.GroupBox();
         this.txtDirectoryPort = new System.Windows.Forms.TextBox();
         this.lbDirectoryPort = new System.Windows.Forms.Label();
         this.txtDirectoryIp = new System.Windows.Forms.TextBox();
         this.cmdDirecoryCheck = new System.Windows.Forms.Button();
         this.lbDirectoryIp = new System.Windows.Forms.Label();
         this.lbPassword = new System.Windows.Forms.Label();
         this.uctlSmtpPwd = new Lannetra.Config.uctlPassword();
         this.lbUsername = new System.Windows.Forms.Label();
         this.txtSmtpUser = new System.Windows.Forms.TextBox();
         this.chkSmtpAuth = new System.Windows.Forms.CheckBox();
         this.uctlSSL = new Lannetra.Config.uctlSSL();
         this.groupboxConnectToPort = new System.Windows.Forms.GroupBox();
         this.txtSendIncomingToPortSpec = new System.Windows.Forms.TextBox();
         this.radioSendIncomingToPortSpec = new System.Windows.Forms.RadioButton();
         this.radioSendIncomingToPortDefault = new System.Windows.Forms.RadioButton();
         this.cmdTryConnection = new System.Windows.Forms.Button();
         this.chkIsLocal = new System.Windows.Forms.CheckBox();
         this.groupboxIntMailSrv.SuspendLayout();
         this.groupboxDirectory.SuspendLayout();
         this.groupboxConnectToPort.SuspendLayout();
         this.SuspendLayout();
         // 
         // lbMailserverName
         // 
         this.lbMailserverName.BackColor = System.Drawing.Color.Transparent;
         resources.ApplyResources(this.lbMailserverName, "lbMailserverName");
         this.lbMailserverName.Name = "lbMailserverName";
         // 
         // txtSendIncomingTo
         // 
         resources.ApplyResources(this.txtSendIncomingTo, "txtSendIncomingTo");
         this.txtSendIncomingTo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
         this.txtSendIncomingTo.Name = "txtSendIncomingTo";
         this.txtSendIncomingTo.TextChanged += new System.EventHandler(this.txtSendIncomingTo_TextChanged);
         // 
         // cmbServerType
         // 
         resources.ApplyResources(this.cmbServerType, "cmbServerType");
         this.cmbServerType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
         this.cmbServerType.FormattingEnabled = true;
         this.cmbServerType.Name = "cmbServerType";
         this.cmbServerType.SelectedIndexChanged += new System.EventHandler(this.cmbServerType_SelectedIndexChanged);
         // 
         // lbServerType
         // 
         resources.ApplyResources(this.lbServerType, "lbServerType");
         this.lbServerType.BackColor = System.Drawing.Color.Transparent;
         this.lbServerType.Name = "lbServerType";
         // 
         // groupboxIntMailSrv
         // 
         resources.ApplyResources(this.groupboxIntMailSrv, "groupboxIntMailSrv");
         this.groupboxIntMailSrv.BackColor = System.Drawing.Color.Transparent;
         this.groupboxIntMailSrv.Controls.Add(this.groupboxDirectory);
         this.groupboxIntMailSrv.Controls.Add(this.lbPassword);
         this.groupboxIntMailSrv.Controls.Add(this.uctlSmtpPwd);
         this.groupboxIntMailSrv.Controls.Add(this.lbUsername);
         this.groupboxIntMailSrv.Controls.Add(this.txtSmtpUser);
         this.groupboxIntMailSrv.Controls.Add(this.chkSmtpAuth);
         this.groupboxIntMailSrv.Controls.Add(this.uctlSSL);
         this.groupboxIntMailSrv.Controls.Add(this.groupboxConnectToPort);
         this.groupboxIntMailSrv.Controls.Add(this.cmdTryConnection);
         this.groupboxIntMailSrv.Controls.Add(this.chkIsLocal);
         this.groupboxIntMailSrv.Controls.Add(this.txtSendIncomingTo);
         this.groupboxIntMailSrv.Controls.Add(this.lbMailserverName);
         this.groupboxIntMailSrv.Name = "groupboxIntMailSrv";
         this.groupboxIntMailSrv.TabStop = false;
         this.groupboxIntMailSrv.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
         // 
         // groupboxDirectory
         // 
         resources.ApplyResources(this.groupboxDirectory, "groupboxDirectory");
         this.groupboxDirectory.Controls.Add(this.txtDirectoryPort);
         this.groupboxDirectory.Controls.Add(this.lbDirectoryPort);
         this.groupboxDirectory.Controls.Add(this.txtDirectoryIp);
         this.groupboxDirectory.Controls.Add(this.cmdDirecoryCheck);
         this.groupboxDirectory.Controls.Add(this.lbDirectoryIp);
         this.groupboxDirectory.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
         this.groupboxDirectory.Name = "groupboxDirectory";
         this.groupboxDirectory.TabStop = false;
         this.groupboxDirectory.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
         // 
         // txtDirectoryPort
         // 
         resources.ApplyResources(this.txtDirectoryPort, "txtDirectoryPort");
         this.txtDirectoryPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
         this.txtDirectoryPort.Name = "txtDirectoryPort";
         this.txtDirectoryPort.TextChanged += new System.EventHandler(this.Setdirty_call);
         // 
         // lbDirectoryPort
         // 
         resources.ApplyResources(this.lbDirectoryPort, "lbDirectoryPort");
         this.lbDirectoryPort.Name = "lbDirectoryPort";
         // 
         // txtDirectoryIp
         // 
         resources.ApplyResources(this.txtDirectoryIp, "txtDirectoryIp");
         this.txtDirectoryIp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
         this.txtDirectoryIp.Name = "txtDirectoryIp";
         this.txtDirectoryIp.TextChanged += new System.EventHandler(this.Setdirty_call);
         // 
         // cmdDirecoryCheck
         // 
         resources.ApplyResources(this.cmdDirecoryCheck, "cmdDirecoryCheck");
         this.cmdDirecoryCheck.BackColor = System.Drawing.Color.Transparent;
         this.cmdDirecoryCheck.Name = "cmdDirecoryCheck";
         this.cmdDirecoryCheck.UseVisualStyleBackColor = false;
         this.cmdDirecoryCheck.Click += new System.EventHandler(this.cmdDirecoryCheck_Click);
         // 
         // lbDirectoryIp
         // 
         resources.ApplyResources(this.lbDirectoryIp, "lbDirectoryIp");
         this.lbDirectoryIp.BackColor = System.Drawing.Color.Transparent;
         this.lbDirectoryIp.Name = "lbDirectoryIp";
         // 
         // lbPassword
         // 
         resources.ApplyResources(this.lbPassword, "lbPassword");
         this.lbPassword.BackColor = System.Drawing.Color.Transparent;
         this.lbPassword.Name = "lbPassword";
         // 
         // uctlSmtpPwd
         // 
         resources.ApplyResources(this.uctlSmtpPwd, "uctlSmtpPwd");
         this.uctlSmtpPwd.BackColor = System.Drawing.Color.White;
         this.uctlSmtpPwd.Name = "uctlSmtpPwd";
         this.uctlSmtpPwd.Text_Changed += new System.EventHandler(this.Setdirty_call);
         // 
         // lbUsername
         // 
         resources.ApplyResources(this.lbUsername, "lbUsername");
         this.lbUsername.BackColor = System.Drawing.Color.Transparent;
         this.lbUsername.Name = "lbUsername";
         // 
         // txtSmtpUser
         // 
         resources.ApplyResources(this.txtSmtpUser, "txtSmtpUser");
         this.txtSmtpUser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
         this.txtSmtpUser.Name = "txtSmtpUser";
         this.txtSmtpUser.TextChanged += new System.EventHandler(this.Setdirty_call);
         // 
         // chkSmtpAuth
         // 
         resources.ApplyResources(this.chkSmtpAuth, "chkSmtpAuth");
         this.chkSmtpAuth.Name = "chkSmtpAuth";
         this.chkSmtpAuth.UseVisualStyleBackColor = true;
         this.chkSmtpAuth.CheckedChanged += new System.EventHandler(this.chkSmtpAuth_CheckedChanged);
         // 
         // uctlSSL
         // 
         resources.ApplyResources(this.uctlSSL, "uctlSSL");
         this.uctlSSL.BackColor = System.Drawing.Color.White;
         this.uctlSSL.Name = "uctlSSL";
         this.uctlSSL.PCurrentPort = 0;
         this.uctlSSL.PfNotSelected = false;
         this.uctlSSL.PProtocol = TalneFen.oclConfig.oeMailProtocol.SMTP;
         this.uctlSSL.PSelectedOption = RenroLin.oclVBSmtpClient.SSLOption.NoSSL;
         this.uctlSSL.SettingsChanged += new System.EventHandler(this.uctlSSL_SettingsChanged);
         this.uctlSSL.Change_Port += new System.EventHandler(this.uctlSSL_Change_Port);
         // 
         // groupboxConnectToPort
         // 
         this.groupboxConnectToPort.Controls.Add(this.txtSendIncomingToPortSpec);
         this.groupboxConnectToPort.Controls.Add(this.radioSendIncomingToPortSpec);
         this.groupboxConnectToPort.Controls.Add(this.radioSendIncomingToPortDefault);
         this.groupboxConnectToPort.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
         resources.ApplyResources(this.groupboxConnectToPort, "groupboxConnectToPort");
         this.groupboxConnectToPort.Name = "groupboxConnectToPort";
         this.groupboxConnectToPort.TabStop = false;
         this.groupboxConnectToPort.Paint += new System.Windows.Forms.PaintEventHandler(this.groupbox_Paint);
         // 
         // txtSendIncomingToPortSpec
         // 
         this.txtSendIncomingToPortSpec.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
         resources.ApplyResources(this.txtSendIncomingToPortSpec, "txtSendIncomingToPortSpec");
         this.txtSendIncomingToPortSpec.Name = "txtSendIncomingToPortSpec";
         this.txtSendIncomingToPortSpec.TextChanged += new System.EventHandler(this.txtSendIncomingToPortSpec_TextChanged);
         // 
         // radioSendIncomingToPortSpec
         // 
         resources.ApplyResources(this.radioSendIncomingToPortSpec, "radioSendIncomingToPortSpec");
         this.radioSendIncomingToPortSpec.Name = "radioSendIncomingToPortSpec";
         this.radioSendIncomingToPortSpec.TabStop = true;
         this.radioSendIncomingToPortSpec.UseVisualStyleBackColor = true;
         this.radioSendIncomingToPortSpec.CheckedChanged += new System.EventHandler(this.radioSendIncomingToPortSpec_CheckedChanged);
         // 
         // radioSendIncomingToPortDefault
         // 
         resources.ApplyResources(this.radioSendIncomingToPortDefault, "radioSendIncomingToPortDefault");
         this.radioSendIncomingToPortDefault.Name = "radioSendIncomingToPortDefault";
         this.radioSendIncomingToPortDefault.TabStop = true;
         this.radioSendIncomingToPortDefault.UseVisualStyleBackColor = true;
         this.radioSendIncomingToPortDefault.CheckedChanged += new System.EventHandler(this.Setdirty_call);
         // 
         // cmdTryConnection
         // 
         resources.ApplyResources(this.cmdTryConnection, "cmdTryConnection");
         this.cmdTryConnection.BackColor = System.Drawing.Color.Transparent;
         this.cmdTryConnection.Name = "cmdTryConnection";
         this.cmdTryConnection.UseVisualStyleBackColor = false;
         this.cmdTryConnection.Click += new System.EventHandler(this.cmdTryConnection_Click);
         // 
         // chkIsLocal
         // 
         resources.ApplyResources(this.chkIsLocal, "chkIsLocal");
         this.chkIsLocal.BackColor = System.Drawing.Color.Transparent;
         this.chkIsLocal.Name = "chkIsLocal";
         this.chkIsLocal.UseVisualStyleBackColor = false;
         this.chkIsLocal.CheckedChanged += new System.EventHandler(this.chkIsLocal_CheckedChanged);
         // 
         // uctlIntMailSrv
         // 
         resources.ApplyResources(this, "$this");
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.BackColor = System.Drawing.Color.White;
         this.Controls.Add(this.groupboxIntMailSrv);
         this.Controls.Add(this.lbServerType);
         this.Controls.Add(this.cmbServerType);
         this.MinimumSize = new System.Drawing.Size(568, 400);
         this.Name = "uctlIntMailSrv";
         this.groupboxIntMailSrv.ResumeLayout(false);
         this.groupboxIntMailSrv.PerformLayout();
         this.groupboxDirectory.ResumeLayout(false);
         this.groupboxDirectory.PerformLayout();
         this.groupboxConnectToPort.ResumeLayout(false);
         this.groupboxConnectToPort.PerformLayout();
         this.ResumeLayout(false);
         this.PerformLayout();

      }
      #endregion
   }
}
