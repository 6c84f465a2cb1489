/*
 * Shows and edits the service options held in an oclPmgConfig across three tabs: schedule,
 * incoming mail and logging. M_DisplayConfig copies the stored values into the controls, and
 * nearly every control change then reaches SetDirty, which raises SettingsChanged unless that is
 * suppressed. M_Commit does nothing unless something changed; otherwise it runs ValidateParms,
 * which may rewrite address boxes with normalised text, and then copies every control back into
 * the config. The three outgoing-priority combos and delay pickers are chained, so that changing a
 * lower priority's choice or delay rebuilds or moves the higher ones. A button opens a socket
 * client to the service, sends a CONNECT_NOW message once connected, and a timer tick later closes
 * that connection. The constructor must fill the lookup arrays before M_DisplayConfig, because
 * display and commit index controls through them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Net;
using System.Windows.Forms;
using AsyncClientServerLib.Client;
using AsyncClientServerLib.Message;
using GenUtilC;
using Lannetra.Templates;
using TalneFen;
using PmgResources.Properties;
using Remote_Control;
using SocketServerLib.Client;
using SocketServerLib.Message;

namespace Lannetra.Config {
  public partial class uctlServiceOptions : uctlConfig {
    #region Properties

    #endregion

    #region Construction and initialisation
    /// <summary>
    /// Configuration this control reads in M_DisplayConfig and writes in M_Commit;
    /// SchedOutgoingFillCombo's callers and the template handlers also read it.
    /// </summary>
    private oclPmgConfig moPmgConfig;
    /// <summary>
    /// Set to true by every edit handler through SetDirty; while it is false, M_Commit returns
    /// false without validating or writing anything.
    /// </summary>
    private bool mfDirty;
    /// <summary>
    /// While true, SetDirty still records the change but does not raise SettingsChanged. M_Commit
    /// sets it during validation because ValidateParms writes normalised addresses back into text
    /// boxes, which fires TextChanged and would otherwise raise the event in the middle of a
    /// commit.
    /// </summary>
    private bool mfNoSettingsChangedCalls;
    /// <summary>
    /// Socket client of the current "start download session" request, or null when none is open;
    /// replaced by ConnectToService and closed and nulled by DisconnectFromService.
    /// </summary>
    private oclServiceSocketClient sockClient;
    /// <summary>
    /// Indexed by the SessionSequence enum value. Only the Both and OutQIndependent slots are
    /// filled by the constructor and the rest stay null, which is why M_Commit skips null entries;
    /// M_DisplayConfig needs the stored sequence to map to a filled slot.
    /// </summary>
    private RadioButton[] marrSequence = new RadioButton[4];
    /// <summary>
    /// Slot 0 is the master checkbox and slots 1 to 4 are the detail boxes; positions match the
    /// config's PLogIncoming array element by element.
    /// </summary>
    private CheckBox[] marrLogInc = new CheckBox[5];
    /// <summary>
    /// Same layout as marrLogInc for outgoing mail, matched to PLogOutgoing: master box at 0, three
    /// detail boxes after it.
    /// </summary>
    private CheckBox[] marrLogOutg = new CheckBox[4];
    /// <summary>
    /// Indexed by the LogPeriod enum value, so the daily radio must stay at 0 and the monthly radio
    /// at 1.
    /// </summary>
    private RadioButton[] marrLogPeriod = new RadioButton[2];
    /// <summary>
    /// Builds the controls, wires the lookup arrays to them and sets localised texts. It loads no
    /// option values; M_DisplayConfig does that later. The "outgoing not enabled" label is shown
    /// only when the config's outgoing part is not taken care of.
    /// </summary>
    public uctlServiceOptions(oclPmgConfig oPmgConfig) {
      this.moPmgConfig = oPmgConfig;
      this.InitializeComponent();
      // The enum value is the array index, so commit can turn the checked slot back into the enum
      // with a plain cast.
      marrSequence[(int)oclOptions.CSchedule.SessionSequence.Both] = this.radioInOutQBoth;
      marrSequence[(int)oclOptions.CSchedule.SessionSequence.OutQIndependent] = this.radioOutQIndependent;

      if (!moPmgConfig.POutgoing.P_TakeCareOf) {
        this.lbOgNotEnabled.Visible = true;
      } else {
        this.lbOgNotEnabled.Visible = false;
      }
      this.lbOgNotEnabled.Text = Resources.OUTGOING_NotEnabled;
      // Same upper bound as the designer sets; M_DisplayConfig caps the stored task count at this
      // value.
      this.numericPop3Tasks.Maximum = 12;

      // These positions must follow the config's boolean arrays, because display and commit copy
      // between them purely by index.
      marrLogInc[0] = this.chkLogIncDoIt;
      marrLogInc[1] = this.chkLogIncFrom;
      marrLogInc[2] = this.chkLogIncTo;
      marrLogInc[3] = this.chkLogIncSubject;
      marrLogInc[4] = this.chkLogIncOrigIP;
      marrLogOutg[0] = this.chkLogOutgDoIt;
      marrLogOutg[1] = this.chkLogOutgFrom;
      marrLogOutg[2] = this.chkLogOutgTo;
      marrLogOutg[3] = this.chkLogOutgSubject;
      marrLogPeriod[0] = this.radioLogDaily;
      marrLogPeriod[1] = this.radioLogMonthly;
      // send log message templates
      this.uctlEditTemplate.PstrButtonText = Resources.GEN_EditTemplate;
      this.uctlEditTemplate.PstrToolTip = Resources.GEN_EditTemplateTooltip;
      lbSwitchTab1.Text = Resources.GEN_SwitchTab;
      lbSwitchTab2.Text = Resources.GEN_SwitchTab;
      lbSwitchTab3.Text = Resources.GEN_SwitchTab;
    }
    #endregion

    #region Load and Save

    /// <summary>
    /// Raised by SetDirty with a null sender and empty arguments; the existing comment there says
    /// the main form commits on it.
    /// </summary>
    public event EventHandler SettingsChanged;
    //
    public override void M_DisplayConfig() {
      // Setting control values here fires their change handlers, so SetDirty and the enable and
      // disable handlers run during display; the enabled state of dependent controls is set this
      // way.
      oclOptions moOptions = moPmgConfig.POptions;
      // Options tab
      if (moOptions.PSchedule.PfConnectEvery) {
        this.radioConnectEvery.Checked = true;
      } else {
        this.radioConnectManual.Checked = true;
      }

      // time picker: "time of day" = timespan from minimum time
      this.timepickEvery.Value = this.timepickEvery.MinDate.Add(moOptions.PSchedule.PtimConnectEvery);
      // Fires chkEveryBetween_CheckedChanged, which enables the window pickers only if periodic
      // connecting is also selected.
      this.chkEveryBetween.Checked = moOptions.PSchedule.P_fBetweenPeriod;
      // The window limits are stored as DateTime, but only their time of day is shown, laid on top
      // of the picker's minimum date.
      this.timepickBetweenLo.Value = this.timepickBetweenLo.MinDate.Add(moOptions.PSchedule.P_timBetweenLow.TimeOfDay);
      this.timepickBetweenHi.Value = this.timepickBetweenHi.MinDate.Add(moOptions.PSchedule.P_timBetweenHigh.TimeOfDay);
      // Checking a sequence radio fires radioSequence_CheckedChanged, which resets all three delay
      // pickers and refills the combos. That is why the combos and the stored delays are applied
      // only after this line.
      this.marrSequence[(int)moOptions.PSchedule.P_enumSequence].Checked = true;
      // firstItemData WhenConnected offers every option from WhenConnected upward. The stored
      // option is selected if the rebuilt list contains it, and the mode comes from the radio just
      // checked.
      this.SchedOutgoingFillCombo(cmbOgPriHigh, timepickOgPriHigh, oclOptions.CSchedule.SendOutQ.WhenConnected, moOptions.PSchedule.P_enumSendHighPriOption, radioOutQIndependent.Checked);
      this.SchedOutgoingFillCombo(cmbOgPriNormal, timepickOgPriNormal, oclOptions.CSchedule.SendOutQ.WhenConnected, moOptions.PSchedule.P_enumSendNormalPriOption, radioOutQIndependent.Checked);
      this.SchedOutgoingFillCombo(cmbOgPriLow, timepickOgPriLow, oclOptions.CSchedule.SendOutQ.WhenConnected, moOptions.PSchedule.P_enumSendLowPriOption, radioOutQIndependent.Checked);
      // Each assignment fires timeScrollCheckNeighbors, which can move an enabled neighbouring
      // picker to keep the delays ordered; later assignments then overwrite those moves with
      // stored values.
      this.timepickOgPriLow.Value = this.timepickOgPriLow.MinDate.Add(moOptions.PSchedule.P_timDelayLowPri);
      this.timepickOgPriNormal.Value = this.timepickOgPriNormal.MinDate.Add(moOptions.PSchedule.P_timDelayNormalPri);
      this.timepickOgPriHigh.Value = this.timepickOgPriHigh.MinDate.Add(moOptions.PSchedule.P_timDelayHighPri);
      // A stored retry count of 0 means retrying is off, so the checkbox is derived from the
      // count.
      this.chkRetryAfterError.Checked = moOptions.PSchedule.P_MaxRetries > 0;
      // Clamped because NumericUpDown throws when Value is outside Minimum and Maximum (1 to 3
      // here). Stored 0 shows 1 with the box unchecked; stored 5 shows 3.
      this.numericMaxRetries.Value = moOptions.PSchedule.P_MaxRetries < numericMaxRetries.Minimum ? numericMaxRetries.Minimum
                                   : moOptions.PSchedule.P_MaxRetries > numericMaxRetries.Maximum ? numericMaxRetries.Maximum
                                   : moOptions.PSchedule.P_MaxRetries;
      this.timepickRetryInterval.Value = this.timepickRetryInterval.MinDate.Add(moOptions.PSchedule.P_timRetryDelay);

      // POP3 tab
      // pop3 tasks
      this.lbPop3Tasks.Enabled = moPmgConfig.PLicensePmg.P_AllowMultitask;  // make grayed if nbPop3Tasks is disabled
      this.numericPop3Tasks.Enabled = moPmgConfig.PLicensePmg.P_AllowMultitask;
      // Without the multitask licence, a stored count above 1 is reported and forced to 1 in the
      // config itself, before any commit.
      if (!moPmgConfig.PLicensePmg.P_AllowMultitask && moPmgConfig.PPop3Accounts.PintNbPop3Tasks > 1) {
        MessageBox.Show(this.FindForm(), string.Format(Resources.SRVOPT_TooManyConcurrentTasks, moPmgConfig.PPop3Accounts.PintNbPop3Tasks), this.lbPop3Tasks.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
        moPmgConfig.PPop3Accounts.PintNbPop3Tasks = 1;
      }
      // Caps the display at Maximum: a stored 20 shows as 12.
      this.numericPop3Tasks.Value = Math.Min(moPmgConfig.PPop3Accounts.PintNbPop3Tasks, this.numericPop3Tasks.Maximum);
      // Rebuilding the list clears the previous selection; the drag button is enabled again only
      // once an entry is selected.
      this.FillTemplatesList();
      oclTemplateSwitchLanguage.AddItemsToCombobox(cmbResetStandardTemplates);
      this.cmbResetStandardTemplates.Enabled = !moPmgConfig.PConfig.PConfigFolderFromCommandLine;  // only thru command line
      this.txtSendLogMsgFromAddress.Text = moOptions.PLogging.PstrSendLogMsgFromAddr;
      this.txtSenderBounceMsgs.Text = moPmgConfig.PPop3Accounts.PstrBounceMsgSender;

      // Setting the text fires txtTempFolder_TextChanged, which already picks the radio; the next
      // call applies the same choice explicitly from the stored value.
      this.txtTempFolder.Text = moPmgConfig.PPop3Accounts.PstrTempFolder;
      this.txtTempFolder.Enabled = !moPmgConfig.PConfig.PConfigFolderFromCommandLine; // only thru command line
      this.TempFolderChoice(moPmgConfig.PPop3Accounts.PstrTempFolder);


      // Logging tab
      this.chkEventlogStartConn.Checked = moOptions.PLogging.PfEventlogStartConn;
      this.chkEventlogConnOK.Checked = moOptions.PLogging.PfEventlogEndConnOK;
      this.chkEventlogConnErr.Checked = moOptions.PLogging.PfEventlogEndConnErr;
      this.chkLogConn.Checked = moOptions.PLogging.PLogSession;
      // Bounded by the config array's length, so that array must not be longer than marrLogInc (5
      // entries).
      for (int i = 0; i < moOptions.PLogging.PLogIncoming.Length; ++i) {
        marrLogInc[i].Checked = moOptions.PLogging.PLogIncoming[i];
      }
      for (int i = 0; i < moOptions.PLogging.PLogOutgoing.Length; ++i) {
        marrLogOutg[i].Checked = moOptions.PLogging.PLogOutgoing[i];
      }
      // The stored period value is used directly as an index into marrLogPeriod.
      this.marrLogPeriod[(int)moOptions.PLogging.PLogPeriod].Checked = true;
      this.txtSessionLog4Xtern.Text = moOptions.PLogging.PSendLogMsgXtern;
      this.chkSessionLogOnlyIfError.Checked = moOptions.PLogging.PSendLogMsgOnlyIfError;
      // Clamped to the spinner range, which runs from 0 (the default Minimum) to 10, so an
      // out-of-range stored threshold cannot throw.
      this.numericErrThresholdPop3Connect.Value = moOptions.PLogging.PintConnectErrorThreshold < this.numericErrThresholdPop3Connect.Minimum ? this.numericErrThresholdPop3Connect.Minimum
                                                : moOptions.PLogging.PintConnectErrorThreshold > this.numericErrThresholdPop3Connect.Maximum ? this.numericErrThresholdPop3Connect.Maximum
                                                : moOptions.PLogging.PintConnectErrorThreshold;
      // Fills the placeholder in the checkbox's designer text with the "Log" subfolder of the
      // configuration folder.
      chkSessionLogToDisk.Text = string.Format(chkSessionLogToDisk.Text, System.IO.Path.Combine(moPmgConfig.PConfig.PConfigFolder, "Log"));
      chkSessionLogToDisk.Checked = moOptions.PLogging.PSessionLogToDisk;

      // help context
      this.SetHelptopicID(this.cmbTemplateToEdit, 737);
    }

    public override void M_SetFocusToTab() {
      // from outside
      this.tabServiceOptions.Focus();
    }

    /// <summary>
    /// Rebuilds a combo with the send options at or above firstItemData, relying on SendOutQ values
    /// comparing in the order the items are listed. In independent mode only "freeze in queue" (if
    /// allowed) and "immediately" are offered; otherwise "when connected", "after collecting" and
    /// "immediately". For example, firstItemData CollectFor in dependent mode gives two items:
    /// after collecting and immediately. If selectItemData is not in the list, the combo is left
    /// with no selection.
    /// </summary>
    private void SchedOutgoingFillCombo(ComboBox combo, DateTimePicker timescroll, oclOptions.CSchedule.SendOutQ firstItemData, oclOptions.CSchedule.SendOutQ selectItemData, bool fOutQIndependent) {
      combo.Items.Clear();
      if (fOutQIndependent) {
        if (firstItemData <= oclOptions.CSchedule.SendOutQ.Never) {
          combo.Items.Add(new oclSchedOutgoingItem(Resources.SRVOPT_OutQ_FreezeInQ, oclOptions.CSchedule.SendOutQ.Never));
        }
        combo.Items.Add(new oclSchedOutgoingItem(Resources.SRVOPT_OutQ_Immediately, oclOptions.CSchedule.SendOutQ.Immediately));
        timescroll.Enabled = false;
      } else {
        if (firstItemData <= oclOptions.CSchedule.SendOutQ.WhenConnected) {
          combo.Items.Add(new oclSchedOutgoingItem(Resources.SRVOPT_OutQ_WhenConnected, oclOptions.CSchedule.SendOutQ.WhenConnected));
          timescroll.Enabled = false;
        }
        if (firstItemData <= oclOptions.CSchedule.SendOutQ.CollectFor) {
          combo.Items.Add(new oclSchedOutgoingItem(Resources.SRVOPT_OutQ_AfterCollecting, oclOptions.CSchedule.SendOutQ.CollectFor));
          timescroll.Enabled = true;
        }

        combo.Items.Add(new oclSchedOutgoingItem(Resources.SRVOPT_OutQ_Immediately, oclOptions.CSchedule.SendOutQ.Immediately));
      }
      // timebox is only editable once a selection enables it
      timescroll.Enabled = false;

      // Selecting fires the combo's SelectedIndexChanged handler, which enables the picker only
      // for CollectFor and, for the low and normal combos, rebuilds the next higher combo.
      foreach (oclSchedOutgoingItem item in combo.Items) {
        if (item.PSendOutQ == selectItemData) {
          combo.SelectedItem = item;
          break;
        }
      }
      combo.DisplayMember = oclSchedOutgoingItem.DISPLAYMEMBER;
    }

    /// <summary>
    /// Lists the six editable system templates. Each item is built from the config, a template type
    /// and a localised name, and the left-company name includes the rules' label text. Selecting
    /// one gives cmbTemplateToEdit_SelectedIndexChanged the file to hand to the drag button.
    /// </summary>
    private void FillTemplatesList() {
      this.cmbTemplateToEdit.Items.Clear();
      this.cmbTemplateToEdit.DisplayMember = "PDisplayName";
      this.cmbTemplateToEdit.Items.Add(new oclTemplateListItem(moPmgConfig.PConfig, oclTemplate.TemplateType.NotReceivedTooBig, Resources.TEMPLATE_INC_NotReceivedTooBig));
      this.cmbTemplateToEdit.Items.Add(new oclTemplateListItem(moPmgConfig.PConfig, oclTemplate.TemplateType.BounceTooBig, Resources.TEMPLATE_INC_BounceTooBig));
      this.cmbTemplateToEdit.Items.Add(new oclTemplateListItem(moPmgConfig.PConfig, oclTemplate.TemplateType.UnknownInDomain, Resources.TEMPLATE_INC_BounceUnknownInDomain));
      this.cmbTemplateToEdit.Items.Add(new oclTemplateListItem(moPmgConfig.PConfig, oclTemplate.TemplateType.LeftCompany, string.Format(Resources.TEMPLATE_INC_BounceLeftCompany, moPmgConfig.PRules.P_LabelLeftOrgList)));
      this.cmbTemplateToEdit.Items.Add(new oclTemplateListItem(moPmgConfig.PConfig, oclTemplate.TemplateType.VCheck, Resources.TEMPLATE_INC_VCheck));
      this.cmbTemplateToEdit.Items.Add(new oclTemplateListItem(moPmgConfig.PConfig, oclTemplate.TemplateType.InterceptedBounce, Resources.TEMPLATE_INC_BounceIntercepted));
    }
    #endregion

    #region Commit and validation

    /// <summary>
    /// Returns true only after a successful write-back. It returns false with fStayInForm false
    /// when nothing changed, and false with the dialog's answer in fStayInForm when validation
    /// fails. Validation may rewrite address boxes, so they are read only after it has passed.
    /// </summary>
    public override bool M_Commit(out bool fStayInForm) {
      oclOptions moOptions = moPmgConfig.POptions;

      fStayInForm = false;
      if (!this.mfDirty) {
        return false;
      }

      mfNoSettingsChangedCalls = true;  // validation traps mess with the focus: avoid focus thieving
      if (!ValidateParms(out fStayInForm)) {
        // The flag is cleared on both paths, so later edits raise SettingsChanged again.
        mfNoSettingsChangedCalls = false;
        return false;
      }
      mfNoSettingsChangedCalls = false;

      moOptions.PSchedule.PfConnectEvery = this.radioConnectEvery.Checked;
      // Only the time of day is kept; the picker's date part, its MinDate, is dropped.
      moOptions.PSchedule.PtimConnectEvery = this.timepickEvery.Value.TimeOfDay;

      moOptions.PSchedule.P_fBetweenPeriod = this.chkEveryBetween.Checked;
      // Stored as DateTime.MinValue plus the time, matching M_DisplayConfig, which reads only
      // TimeOfDay back.
      moOptions.PSchedule.P_timBetweenLow = DateTime.MinValue.Add(timepickBetweenLo.Value.TimeOfDay);
      moOptions.PSchedule.P_timBetweenHigh = DateTime.MinValue.Add(timepickBetweenHi.Value.TimeOfDay);
      // Unchecked stores 0, which display reads back as "retry off"; checked with the spinner at 2
      // stores 2.
      moOptions.PSchedule.P_MaxRetries = this.chkRetryAfterError.Checked ? decimal.ToInt32(this.numericMaxRetries.Value) : 0;
      moOptions.PSchedule.P_timRetryDelay = this.timepickRetryInterval.Value.TimeOfDay;
      // The casts need each priority combo to have a selected item.
      moOptions.PSchedule.P_enumSendLowPriOption = ((oclSchedOutgoingItem)this.cmbOgPriLow.SelectedItem).PSendOutQ;
      moOptions.PSchedule.P_timDelayLowPri = this.timepickOgPriLow.Value.TimeOfDay;
      moOptions.PSchedule.P_enumSendNormalPriOption = ((oclSchedOutgoingItem)this.cmbOgPriNormal.SelectedItem).PSendOutQ;
      moOptions.PSchedule.P_timDelayNormalPri = this.timepickOgPriNormal.Value.TimeOfDay;
      moOptions.PSchedule.P_enumSendHighPriOption = ((oclSchedOutgoingItem)this.cmbOgPriHigh.SelectedItem).PSendOutQ;
      moOptions.PSchedule.P_timDelayHighPri = this.timepickOgPriHigh.Value.TimeOfDay;
      // The first checked non-null slot gives the sequence: slot index cast to the enum.
      for (int i = 0; i < this.marrSequence.Length; ++i) {
        if (marrSequence[i] != null && this.marrSequence[i].Checked) {
          moOptions.PSchedule.P_enumSequence = (oclOptions.CSchedule.SessionSequence)i;
          break;
        }
      }

      // POP3 tab 
      moPmgConfig.PPop3Accounts.PintNbPop3Tasks = decimal.ToInt32(this.numericPop3Tasks.Value);
      moOptions.PLogging.PstrSendLogMsgFromAddr = this.txtSendLogMsgFromAddress.Text;
      moPmgConfig.PPop3Accounts.PstrBounceMsgSender = this.txtSenderBounceMsgs.Text;

      // The default choice is stored as an empty string, which TempFolderChoice maps back to the
      // default radio on the next display.
      moPmgConfig.PPop3Accounts.PstrTempFolder = this.radioDefault.Checked ? String.Empty : this.txtTempFolder.Text;

      // Logging tab 
      moOptions.PLogging.PfEventlogStartConn = this.chkEventlogStartConn.Checked;
      moOptions.PLogging.PfEventlogEndConnOK = this.chkEventlogConnOK.Checked;
      moOptions.PLogging.PfEventlogEndConnErr = this.chkEventlogConnErr.Checked;
      moOptions.PLogging.PLogSession = this.chkLogConn.Checked;
      // The config arrays must have at least as many entries as the control arrays (5 and 4).
      for (int i = 0; i < this.marrLogInc.Length; ++i) {
        moOptions.PLogging.PLogIncoming[i] = this.marrLogInc[i].Checked;
      }
      for (int i = 0; i < this.marrLogOutg.Length; ++i) {
        moOptions.PLogging.PLogOutgoing[i] = this.marrLogOutg[i].Checked;
      }
      // Same index-to-enum mapping as the sequence: slot 0 is daily, slot 1 monthly.
      for (int i = 0; i < this.marrLogPeriod.Length; ++i) {
        if (this.marrLogPeriod[i] != null && marrLogPeriod[i].Checked) {
          moOptions.PLogging.PLogPeriod = (oclOptions.CLogging.LogPeriod)i;
          break;
        }
      }
      moOptions.PLogging.PSendLogMsgXtern = this.txtSessionLog4Xtern.Text;
      moOptions.PLogging.PSendLogMsgOnlyIfError = this.chkSessionLogOnlyIfError.Checked;
      moOptions.PLogging.PintConnectErrorThreshold = decimal.ToInt32(this.numericErrThresholdPop3Connect.Value);
      moOptions.PLogging.PSessionLogToDisk = chkSessionLogToDisk.Checked;

      return true;

    }

    /// <summary>
    /// Checks the inputs in a fixed order and stops at the first failure, setting fStayInForm from
    /// the dialog's answer. Valid addresses are written back in the form ValidSmtpAddr returns
    /// through its ref parameter.
    /// </summary>
    private bool ValidateParms(out bool fStayInForm) {
      fStayInForm = false;
      // time range is valid only if Lo < Hi
      if (chkEveryBetween.Checked && timepickBetweenLo.Value >= timepickBetweenHi.Value) {
        fStayInForm = this.DiagResultCancel(Resources.SRVOPT_EveryBetweenNOK, tabpageSchedule.Text, timepickBetweenLo);
        return false;
      }
      // Ten-minute threshold. With periodic connecting and the Both sequence, a shorter interval
      // asks the user; Yes goes back to the schedule tab, No lets validation continue. Only the
      // Minutes part goes into the message, so 00:05 shows as 5.
      TimeSpan lim = new TimeSpan(0, 10, 0);
      if (radioConnectEvery.Checked && radioInOutQBoth.Checked) {
        if (timepickEvery.Value.TimeOfDay < lim) {
          if (MessageBox.Show(this.FindForm(), string.Format(Resources.SRVOPT_InOutPleaseCheck, timepickEvery.Value.TimeOfDay.Minutes), string.Format("Service options - {0}" ,tabpageSchedule.Text), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.Yes) {
            fStayInForm = true;
            this.tabServiceOptions.SelectedTab = this.tabpageSchedule;
            return false;
          }
        }
      }
			// error message template
      bool fBounceReq = CheckConfigCanBounce(this.txtSenderBounceMsgs, this.moPmgConfig.PPop3Accounts, this.moPmgConfig.PRules);
      string strSmtp = this.txtSenderBounceMsgs.Text;
      // When the config requires bounces, an address is mandatory; otherwise the box may be empty
      // but is checked if filled.
      if (fBounceReq || !String.IsNullOrEmpty(strSmtp)) {
        if (oclInetMail.ValidSmtpAddr(ref strSmtp)) {
          this.txtSenderBounceMsgs.Text = strSmtp;
        } else {
          fStayInForm = this.DiagResultCancel(Resources.INC_NeedValidSmtpAddressForBounce, tabpageIncomingMail.Text, this.txtSenderBounceMsgs);
          return false;
        }
      }
      // log message template
      string strSmtp2 = this.txtSendLogMsgFromAddress.Text;
      // An empty notification sender is accepted; a filled one must be a valid address.
      if (!String.IsNullOrEmpty(strSmtp2)) {
        if (oclInetMail.ValidSmtpAddr(ref strSmtp2)) {
          this.txtSendLogMsgFromAddress.Text = strSmtp2;
        } else {
          fStayInForm = this.DiagResultCancel(Resources.INC_NeedValidSmtpAddressForNotifications, tabpageIncomingMail.Text, this.txtSendLogMsgFromAddress);
          return false;
        }
      }

      // temporary files on disk
      if (!moPmgConfig.PConfig.PConfigFolderFromCommandLine && this.radioThisFolder.Checked) {
        if (String.IsNullOrEmpty(this.txtTempFolder.Text)) {
          fStayInForm = this.DiagResultCancel(Resources.INC_NeedTempFolder, tabpageIncomingMail.Text, this.txtTempFolder);
          return false;
        }
        if (!Directory.Exists(this.txtTempFolder.Text)) {
          fStayInForm = this.DiagResultCancel(string.Format(Resources.INC_TempFolderDoesNotExist, this.txtTempFolder.Text), tabpageIncomingMail.Text, this.txtTempFolder);
          return false;
        }
      }

      string strSmtp3 = this.txtSessionLog4Xtern.Text;
      // Session log also by email
      if (!String.IsNullOrEmpty(strSmtp3)) {
        if (oclInetMail.ValidSmtpAddr(ref strSmtp3)) {
          this.txtSessionLog4Xtern.Text = strSmtp3;
        } else {
          fStayInForm = this.DiagResultCancel(Resources.SRVOPT_SessionLogSmtpAddrNOK, tabpageLogging.Text, this.txtSessionLog4Xtern);
          return false;
        }
      }
      return true;
    }

    /// <summary>
    /// Shows an OK/Cancel warning titled with the tab name. OK focuses the offending control and
    /// returns true, meaning stay and fix it; Cancel returns false. ValidateParms fails in both
    /// cases, so Cancel only tells the caller not to keep the user in the form.
    /// </summary>
    private bool DiagResultCancel(string strDialogText, string whichTab, Control ctrl) {
      DialogResult ret = MessageBox.Show(this.FindForm(), strDialogText, string.Format("Service options - {0}", whichTab), MessageBoxButtons.OKCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1);
      // fire focus THIEF sequence
      if (ret == DialogResult.OK) {
        if (ctrl != null) {
          ctrl.Focus();
        }
        return true;
      } else {
        return false;
      }
    }

    #endregion
    #region Drawing

    /// <summary>
    /// Records the flag. SettingsChanged is raised only for true, only while not suppressed and
    /// only if there is a subscriber; setting false never raises it.
    /// </summary>
    private void SetDirty(bool fDirty) {
      this.mfDirty = fDirty;
      if (fDirty && !this.mfNoSettingsChangedCalls && SettingsChanged != null) {
        // notify the external caller,
        // main form self commit on SettingsChanged event
        SettingsChanged(null, new EventArgs());
      }
    }

    /// <summary>
    /// Shared change handler for controls whose edits need no other reaction than marking the
    /// options dirty.
    /// </summary>
    private void Setdirty_call(object sender, System.EventArgs e) {
      this.SetDirty(true);
    }

    /// <summary>
    /// Custom border drawing for every group box, using the control's background colour and black
    /// for the lines.
    /// </summary>
    private void groupbox_Paint(object sender, PaintEventArgs e) {
      GroupBox groupbox = (GroupBox)sender;
      GenUtilC.oclUtilC.DrawGroupBox(this.BackColor, groupbox, e.Graphics, Color.Black, Color.Black);
    }

    private void cmdChooseTemp_Click(object sender, EventArgs e) {
      // browse to get folder
      { 
        // Starts from the current path when one is typed and offers a "new folder" button.
        FolderBrowserDialog dlg = new FolderBrowserDialog();
        dlg.Description = Resources.INC_NeedTempFolder;
        dlg.ShowNewFolderButton = true;
        if (!String.IsNullOrEmpty(this.txtTempFolder.Text)) {
          dlg.SelectedPath = this.txtTempFolder.Text;
        }
        // start at My Computer
        dlg.RootFolder = Environment.SpecialFolder.MyComputer;
        if (dlg.ShowDialog() == DialogResult.OK) {
          this.txtTempFolder.Text = dlg.SelectedPath; // triggers a radio button choice thru TextChanged event
        }
      }
    }

    /// <summary>
    /// CheckedChanged also fires on unchecking, so choosing the default radio runs this too and
    /// disables the path box and browse button.
    /// </summary>
    private void radioThisFolder_CheckedChanged(object sender, EventArgs e) {
      txtTempFolder.Enabled = radioThisFolder.Checked;
      cmdChooseTemp.Enabled = radioThisFolder.Checked;
      this.SetDirty(true);  // radio button has been manipulated on-screen, set dirty
    }

    /// <summary>
    /// Points the drag button at the file of the selected template for the UseTemplate language;
    /// with no selection, for example right after the list is rebuilt, the button is disabled.
    /// </summary>
    private void cmbTemplateToEdit_SelectedIndexChanged(object sender, EventArgs e) {
        object selItem = this.cmbTemplateToEdit.SelectedItem;
        if (selItem != null) {
          this.uctlEditTemplate.PstrPathToFileToEdit = ((oclTemplateListItem)selItem).PTemplate.PFileName(oclConfig.oeLangID.UseTemplate);
          this.uctlEditTemplate.Enabled = true;
        } else {
          this.uctlEditTemplate.Enabled = false;
        }
    }

    /// <summary>
    /// The combo works as a one-shot action. The options count as changed only if standard
    /// templates were actually put in place and the template language ID differs from before.
    /// Resetting the selection to null fires this handler again, which the null check ignores, so
    /// the same entry can be chosen again.
    /// </summary>
    private void cmbResetStandardTemplates_SelectedIndexChanged(object sender, EventArgs e) {
      object itemx = this.cmbResetStandardTemplates.SelectedItem;
      if (itemx != null) {
        // user actually made a choice
        oclConfig.oeLangID prevLangID = this.moPmgConfig.POptions.PenumTemplateLangID;
        bool fReplacedWithRefTemplates =  oclTemplateSwitchLanguage.SysTemplatesReplaceWithStandard(this.moPmgConfig.PConfig, this.moPmgConfig.POptions, this.moPmgConfig.POutgoing, ((oclTemplateSwitchLanguage)itemx).PLangID, this.FindForm());  // might change it
        if (fReplacedWithRefTemplates && prevLangID != this.moPmgConfig.POptions.PenumTemplateLangID) {
          this.SetDirty(true);
        }
      }
      // clear user choice
      this.cmbResetStandardTemplates.SelectedItem = null;
    }

    /// <summary>
    /// Runs for both radios on every switch, since one is checked and the other unchecked.
    /// Independent mode sets all three delays to 00:05 and selects Immediately; the other mode sets
    /// 00:30 and selects CollectFor. All three combos are then rebuilt from WhenConnected upward.
    /// </summary>
    private void radioSequence_CheckedChanged(object sender, EventArgs e) {
      oclOptions.CSchedule.SendOutQ minValue;

      if (radioOutQIndependent.Checked) {
        minValue = oclOptions.CSchedule.SendOutQ.Immediately;
        foreach (DateTimePicker tm in new DateTimePicker[] { timepickOgPriHigh, timepickOgPriLow, timepickOgPriNormal }) {
          tm.Value = tm.MinDate.Add(new TimeSpan(0, 5, 0));
        }
      } else {
        minValue = oclOptions.CSchedule.SendOutQ.CollectFor;
        foreach (DateTimePicker tm in new DateTimePicker[] { timepickOgPriHigh, timepickOgPriLow, timepickOgPriNormal }) {
          tm.Value = tm.MinDate.Add(new TimeSpan(0, 30, 0));
        }
      }

      this.SchedOutgoingFillCombo(cmbOgPriHigh, timepickOgPriHigh, oclOptions.CSchedule.SendOutQ.WhenConnected, minValue, radioOutQIndependent.Checked);
      this.SchedOutgoingFillCombo(cmbOgPriNormal, timepickOgPriNormal, oclOptions.CSchedule.SendOutQ.WhenConnected, minValue, radioOutQIndependent.Checked);
      this.SchedOutgoingFillCombo(cmbOgPriLow, timepickOgPriLow, oclOptions.CSchedule.SendOutQ.WhenConnected, minValue, radioOutQIndependent.Checked);
      this.Setdirty_call(sender, e);
    }

    /// <summary>
    /// Common tail of the priority-combo handlers: the delay picker is editable only for
    /// CollectFor. The cast needs a selected item.
    /// </summary>
    private void cmbOg_SeletectedIndexChanged(ComboBox combo, DateTimePicker timePick, object sender, EventArgs e) {
      oclOptions.CSchedule.SendOutQ nvmode = ((oclSchedOutgoingItem)combo.SelectedItem).PSendOutQ;
      timePick.Enabled = nvmode == oclOptions.CSchedule.SendOutQ.CollectFor;
      this.Setdirty_call(sender, e);
      }

    /// <summary>
    /// Keeps normal priority at least as eager as low. Normal is rebuilt to start at low's mode,
    /// and its selection is raised if needed: low CollectFor with normal WhenConnected leaves
    /// normal on CollectFor. Rebuilding normal fires its own handler, which rebuilds high in turn.
    /// </summary>
    private void cmbOgPriLow_SelectedIndexChanged(object sender, EventArgs e) {
      // check that the combos points to classes of at least the same reqmt
      oclOptions.CSchedule.SendOutQ lowMode = this.CmbOgSelectedItem(cmbOgPriLow, oclOptions.CSchedule.SendOutQ.WhenConnected);
      oclOptions.CSchedule.SendOutQ normMode = this.CmbOgSelectedItem(cmbOgPriNormal, oclOptions.CSchedule.SendOutQ.Immediately);
      if (normMode < lowMode) {
        normMode = lowMode;
      }
      this.SchedOutgoingFillCombo(cmbOgPriNormal, timepickOgPriNormal, lowMode, normMode, radioOutQIndependent.Checked);
      this.cmbOg_SeletectedIndexChanged(cmbOgPriLow, timepickOgPriLow, sender, e);
    }

    /// <summary>
    /// Returns defVal when nothing is selected, as happens after a combo has been cleared and
    /// refilled without a match.
    /// </summary>
    private oclOptions.CSchedule.SendOutQ CmbOgSelectedItem(ComboBox cmbOg, oclOptions.CSchedule.SendOutQ defVal) {
      return cmbOg.SelectedItem == null ? defVal : ((oclSchedOutgoingItem)cmbOg.SelectedItem).PSendOutQ;
    }

    /// <summary>
    /// Same rule one level up: high priority is rebuilt to start at normal's mode and selected at
    /// no less than it.
    /// </summary>
    private void cmbOgPriNormal_SelectedIndexChanged(object sender, EventArgs e) {
      oclOptions.CSchedule.SendOutQ normMode = this.CmbOgSelectedItem(cmbOgPriNormal, oclOptions.CSchedule.SendOutQ.WhenConnected);
      oclOptions.CSchedule.SendOutQ highMode = this.CmbOgSelectedItem(cmbOgPriHigh, oclOptions.CSchedule.SendOutQ.Immediately);
      if (highMode < normMode) {
        highMode = normMode;
      }
      this.SchedOutgoingFillCombo(cmbOgPriHigh, timepickOgPriHigh, normMode, highMode, radioOutQIndependent.Checked);
      this.cmbOg_SeletectedIndexChanged(cmbOgPriNormal, timepickOgPriNormal, sender, e);
    }

    private void cmbOgPriHigh_SelectedIndexChanged(object sender, EventArgs e) {
      this.cmbOg_SeletectedIndexChanged(cmbOgPriHigh, timepickOgPriHigh, sender, e);
    }

    /// <summary>
    /// Keeps the delays ordered so that low is at least normal and normal is at least high; only
    /// enabled neighbours are moved. With low 00:30, normal set to 00:40 and high 00:45, low
    /// becomes 00:40 and high becomes 00:40. Each move fires that neighbour's handler, which
    /// repeats the check from there.
    /// </summary>
    private void timeScrollCheckNeighbors(DateTime myValue, DateTimePicker timepickAbove, DateTimePicker timePickBelow) {
      if (timepickAbove != null && timepickAbove.Enabled && timepickAbove.Value < myValue) {
        timepickAbove.Value = myValue;
      }
      if (timePickBelow != null && timePickBelow.Enabled && timePickBelow.Value > myValue) {
        timePickBelow.Value = myValue;
      }
      // Passes null for the sender and arguments; Setdirty_call ignores both.
      this.Setdirty_call(null, null);
    }

    private void timepickOgPriLow_ValueChanged(object sender, EventArgs e) {
      this.timeScrollCheckNeighbors(timepickOgPriLow.Value, null, timepickOgPriNormal);
    }

    private void timepickOgPriNormal_ValueChanged(object sender, EventArgs e) {
      this.timeScrollCheckNeighbors(timepickOgPriNormal.Value, timepickOgPriLow, timepickOgPriHigh);
    }

    private void timepickOgPriHigh_ValueChanged(object sender, EventArgs e) {
      this.timeScrollCheckNeighbors(timepickOgPriHigh.Value, timepickOgPriNormal, null);
    }

    /// <summary>
    /// Interval, time window and retry settings apply only to periodic connecting. Changing the
    /// Enabled state of the two checkboxes fires their EnabledChanged handlers, so the controls
    /// that depend on them follow.
    /// </summary>
    private void radioConnectEvery_CheckedChanged(object sender, EventArgs e) {
      this.timepickEvery.Enabled = radioConnectEvery.Checked;
      chkEveryBetween.Enabled = radioConnectEvery.Checked;
      chkRetryAfterError.Enabled = radioConnectEvery.Checked;
      this.Setdirty_call(sender, e);
    }
    /// <summary>
    /// Window pickers need three things: periodic connecting selected, the checkbox enabled and the
    /// checkbox checked.
    /// </summary>
    private void chkEveryBetween_CheckedChanged(object sender, EventArgs e) {
      this.timepickBetweenLo.Enabled = chkEveryBetween.Enabled && chkEveryBetween.Checked && radioConnectEvery.Checked;
      this.lbBetweenAnd.Enabled = chkEveryBetween.Enabled && chkEveryBetween.Checked && radioConnectEvery.Checked;
      this.timepickBetweenHi.Enabled = chkEveryBetween.Enabled && chkEveryBetween.Checked && radioConnectEvery.Checked;
      this.Setdirty_call(sender, e);
    }
    /// <summary>
    /// Retry count and interval are editable only when the checkbox is both enabled and checked;
    /// the interval label follows the interval picker.
    /// </summary>
    private void chkRetryAfterError_CheckedChanged(object sender, EventArgs e) {
      this.numericMaxRetries.Enabled = chkRetryAfterError.Checked && chkRetryAfterError.Enabled;
      this.lbRetryTimes.Enabled = chkRetryAfterError.Checked && chkRetryAfterError.Enabled;
      this.timepickRetryInterval.Enabled = chkRetryAfterError.Checked && chkRetryAfterError.Enabled;
      this.lbRetryInterval.Enabled = this.timepickRetryInterval.Enabled;
      
      this.Setdirty_call(sender, e);
    }

    /// <summary>
    /// The detail boxes are only disabled, not cleared, so their checked states are still committed
    /// while the master box is off.
    /// </summary>
    private void chkLogIncDoIt_CheckedChanged(object sender, EventArgs e) {
      chkLogIncFrom.Enabled = chkLogIncDoIt.Checked;
      chkLogIncTo.Enabled = chkLogIncDoIt.Checked;
      chkLogIncSubject.Enabled = chkLogIncDoIt.Checked;
      chkLogIncOrigIP.Enabled = chkLogIncDoIt.Checked;
      this.Setdirty_call(sender, e);
    }

    private void chkLogOutgDoIt_CheckedChanged(object sender, EventArgs e) {
      chkLogOutgFrom.Enabled = chkLogOutgDoIt.Checked;
      chkLogOutgTo.Enabled = chkLogOutgDoIt.Checked;
      chkLogOutgSubject.Enabled = chkLogOutgDoIt.Checked;
      this.Setdirty_call(sender, e);
    }


    /// <summary>
    /// Owner-drawn tab headers are painted by the shared utility.
    /// </summary>
    private void tabServiceOptions_DrawItem(object sender, System.Windows.Forms.DrawItemEventArgs e) {
      oclUtilC.TabControl_DrawItem(tabServiceOptions, e);
    }
    #endregion

    #region General Tab

    /// <summary>
    /// Lists the recipients of session-log mail, one per line, or the "none" label when the list is
    /// null or empty.
    /// </summary>
    private void cmdListRecips4SessionLog_Click(object sender, EventArgs e) {
      List<string> emails = moPmgConfig.PRecipients.MGetRecips4SessionLog();
      string strSessRecips = string.Format(Resources.SRVOPT_Recipients4SessionLogs, emails == null || emails.Count == 0 ? Resources.LABEL_NONE : String.Join("\r\n", emails.ToArray()));
      MessageBox.Show(this.FindForm(), strSessRecips, this.FindForm().Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
    }
    
    private void cmdStartDownloadSession_Click(object sender, EventArgs e) {
      //connect to service
      this.ConnectToService();
    }

    /// <summary>
    /// Closes any earlier connection first. When the config folder came from the command line, the
    /// service host in the remote-control parameters is resolved to an address; otherwise loopback
    /// is used, on the port from the same parameters. Sending happens later, in the ConnectionEvent
    /// handler. Any exception is reported and gives false.
    /// </summary>
    private bool ConnectToService() {
      using (new CHourGlass(true)) {
        try {
          oclRemCtlParms rth = new oclRemCtlParms(string.Empty, false, false);
          this.DisconnectFromService();
          IPAddress ip;
          if (moPmgConfig.PConfig.PConfigFolderFromCommandLine) {
            // resolve the configured service host
            ip = oclRemCtlParms.GetIpAddressForHost(rth.PHost, Resources.SRVOPT_DnsResolutionError, Resources.SRVOPT_DnsNoIpv4);
          } else {
            ip = IPAddress.Loopback;
          }
          this.sockClient = new oclServiceSocketClient();
          this.sockClient.ConnectionEvent += new SocketServerLib.SocketHandler.SocketConnectionDelegate(this.sockClient_ConnectionEvent);
          this.sockClient.Connect(new System.Net.IPEndPoint(ip, rth.PPort));
          return true;
        } catch (Exception exc) {
          MessageBox.Show(this, string.Format(Resources.SRVOPT_Service_CouldNotBeEstablished, exc.Message), "Start a Download session...", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
          return false;
        }
      }
    }

    /// <summary>
    /// Close and dispose errors are swallowed so that starting a new session or a timer tick never
    /// throws.
    /// </summary>
    private void DisconnectFromService() {
      if (this.sockClient != null) {
        try {
          this.sockClient.Close();
          this.sockClient.Dispose();
          this.sockClient = null;
        } catch (Exception) {
        }
      }
    }

    /// <summary>
    /// Once connected, sends the request and confirms it to the user. The WinForms timer is started
    /// through Invoke when this handler runs off the UI thread, and all exceptions are swallowed.
    /// </summary>
    private void sockClient_ConnectionEvent(SocketServerLib.SocketHandler.oclAbstractTcpSocketClientHandler handler) {
      try {
        this.SendConnectNowMessage();
        MessageBox.Show(this, Resources.SRVOPT_StartSessionSent, Resources.SRVOPT_StartSession, MessageBoxButtons.OK, MessageBoxIcon.Information);
        if (this.InvokeRequired) {
          this.Invoke(new MethodInvoker(this.timDisconnectFromServ.Start)); // disconnect on timer tick
        } else {
          this.timDisconnectFromServ.Start(); // disconnect on timer tick
        }
      } catch (Exception) {
      }
    }
    private void SendConnectNowMessage() {
      // ask the service to start a session now
      oclServiceMessage msg = new oclServiceMessage(oclServiceMessage.MsgType.CONNECT_NOW);
      this.sockClient.Send(msg);
    }

    /// <summary>
    /// Stops itself first so it ticks only once; no Interval is set, so it uses the timer's
    /// default.
    /// </summary>
    private void timDisconnectFromServ_Tick(object sender, EventArgs e) {
      this.timDisconnectFromServ.Enabled = false;
      this.DisconnectFromService();
    }

    /// <summary>
    /// Combo item that pairs a localised label with its send option; DISPLAYMEMBER names the label
    /// property that the combos display.
    /// </summary>
    private class oclSchedOutgoingItem {
      public const string DISPLAYMEMBER = "PLabel";

      public oclSchedOutgoingItem(string strLabel, oclOptions.CSchedule.SendOutQ optionSendOutQ) {
        this.PLabel = strLabel;
        this.PSendOutQ = optionSendOutQ;
      }

      public string PLabel {
        get; set;
      }

      public oclOptions.CSchedule.SendOutQ PSendOutQ {
        get; set;
      }
    }
    #endregion

    /// <summary>
    /// Changes the help topic on each tab switch; only these three tabs are handled.
    /// </summary>
    private void tabServiceOptions_SelectedIndexChanged(object sender, EventArgs e) {
      if (this.tabServiceOptions.SelectedTab == this.tabpageSchedule) {
        SetHelptopicID(this.tabServiceOptions, 370);
      } else if (this.tabServiceOptions.SelectedTab == this.tabpageIncomingMail) {
        SetHelptopicID(this.tabServiceOptions, 804);
      } else if (this.tabServiceOptions.SelectedTab == this.tabpageLogging) {
        SetHelptopicID(this.tabServiceOptions, 330);
      }
    }

    /// <summary>
    /// An empty path selects the default radio, anything else the custom-folder radio. The radio
    /// change then enables or disables the path controls through radioThisFolder_CheckedChanged.
    /// </summary>
    private void TempFolderChoice(string strFolder) {
      if (String.IsNullOrEmpty(strFolder)) {
        this.radioDefault.Checked = true;
      } else {
        this.radioThisFolder.Checked = true;
      }
    }

    /// <summary>
    /// Clearing the box switches to the default radio, which also disables the box.
    /// </summary>
    private void txtTempFolder_TextChanged(object sender, EventArgs e) {
      TempFolderChoice(txtTempFolder.Text);
      SetDirty(true);
    }
  }
}
