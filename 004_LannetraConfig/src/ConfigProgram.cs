/*
 * Runs the configuration tool. It parses the command line, and in touch or stop mode it does that
 * one action and exits. Otherwise it lets only one instance run, reads the configuration, and may
 * start a trial license on a first setup. It then loops between the setup wizard and the main
 * form, driven by the form's DialogResult. Any exception escaping Main is written to the Windows
 * event log and rethrown.
 */
using System;
using System.Windows.Forms;
using Microsoft.Win32;
using GenUtilC;
using TalneFen;
using Resources = PmgResources.Properties.Resources;

namespace Lannetra.Config
{
	internal static class ConfigProgram
	{
		[STAThread]
		private static void Main(string[] args)
		{
			try
			{
				Application.EnableVisualStyles();
				Application.SetCompatibleTextRenderingDefault(false);

				bool fSlashI; string strConfigPath; string strAppPath;
				bool fTagg; bool fTouch; bool fStop;

				// If both touch and stop are requested, only touch runs, because it is checked
				// first and returns.
				oclUtilC.CommandLineArgs(args, out fSlashI, out strConfigPath, out strAppPath,
					out fTagg, out fTouch, out fStop);
				if (fTouch)
				{
					DoTouch(strConfigPath, strAppPath);
					return;
				}

				if (fStop)
				{
					StopService();
					return;
				}

				// The window message is registered before AlreadyRunning is checked, and a running
				// instance ends this one silently.
				CApplicationRunningHelper.DoRegisterWindowMessage();
				if (CApplicationRunningHelper.AlreadyRunning()) return;

				System.Threading.Mutex objMutex;
				// A second single-instance check uses a mutex keyed on the program title.
				if (oclUtilC.PrevInstanceIsRunning(Resources.PROGRAM_Title, out objMutex)) return;

				if (! fSlashI)
				{
					// When /I was not given, it is turned on whenever RunsOnCommtaskMachine
					// returns false for the application path.
					fSlashI = ! (oclUtilC.RunsOnCommtaskMachine(strAppPath, "PMailGat.exe"));
				}

				bool fCalledBySetup = false;
				//no args but not on commtask machine
				if (fSlashI && string.IsNullOrEmpty(strConfigPath))
				{
					//call browse to set strConfigPath
					if (oclUtilC.BrowseForIni(Resources.PROGRAM_Title, out strConfigPath))
					{
						// A path chosen by browsing marks the first main form as opened by setup;
						// cancelling the browse exits.
						fCalledBySetup = true;
					}
					else return;
				}

				// ReadConfig has already shown any messages, so a null result just ends the
				// program.
				oclPmgConfig oPmgConfig = ReadConfig(strConfigPath, strAppPath, fSlashI);
				if (oPmgConfig == null) return;
				// A first configuration needs /I off and an empty SendIncomingTo address.
				bool fIsInitialConfig = ! fSlashI && IsInitialConfig(oPmgConfig.PInternalMailServer);
				CheckForTrialLicense(oPmgConfig.PInternalMailServer, oPmgConfig.PLicensePmg, fIsInitialConfig);
				// On a first configuration the outgoing templates are flagged as up to date.
				if (fIsInitialConfig) oPmgConfig.POptions.M_ToFile_OutgoingTemplatesUpToDate(true);

				frmConfigMain fMain = null;
				// Example: the form closes with Retry, so the initial state is recomputed, fTagg
				// forces the wizard and the form reopens. With Ignore, the UI language is
				// reapplied and the form reopens without the wizard. Any other result ends the
				// loop.
				do
				{
					if (fTagg || fIsInitialConfig)
					{
						ShowWizard(fIsInitialConfig, oPmgConfig);
					}

					fMain = new frmConfigMain(oPmgConfig, fCalledBySetup);
					Application.Run(fMain);
					// These flags are cleared so that a reopened form does not show the wizard or
					// setup behaviour again unless Retry sets them.
					fCalledBySetup = false;
					fIsInitialConfig = false;
					fTagg = false;

					//aDialogResult auswerten
					if (fMain.DialogResult == DialogResult.Retry)
					{
						//rerun Wizard
						fIsInitialConfig = IsInitialConfig(oPmgConfig.PInternalMailServer);
						fTagg = true;
					}
					else if (fMain.DialogResult == DialogResult.Ignore)
					{
						//NewUiLanguage
						oclPmgConfig.SetUiLanguage(oPmgConfig.POptions, oPmgConfig.PConfig);
					}
				} while (fMain.DialogResult == DialogResult.Retry || fMain.DialogResult == DialogResult.Ignore);

				// The lists are terminated only after a normal exit from the loop; an exception
				// skips this.
				oPmgConfig.PRecipients.MTerminate();
				oPmgConfig.PPop3Accounts.MTerminate();
				oPmgConfig.POutgoing.MTerminate();
			}
			catch (Exception ex)
			{
				// After logging, the exception is rethrown so the process still ends with the
				// failure.
				System.Diagnostics.EventLog.WriteEntry("MailGate", ex.ToString(), System.Diagnostics.EventLogEntryType.Error);
				throw;
			}
		}

		private static void DoTouch(string strConfigPath, string strAppPath)
		{
			try
			{
				// Calling ParmsChanged on a freshly built config object is what signals the
				// service to reload.
				new oclConfig(strConfigPath, strAppPath, "SOFTWARE\\Belbedor\\BELBEDOR MailGate", false).ParmsChanged(); //touch it
				AutoClosingMessageBox.Show("Configuration data will be reloaded by the BELBEDOR MailGate service.",
					Resources.PROGRAM_Title, MessageBoxIcon.Information, 10000);
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, Resources.PROGRAM_Title, MessageBoxButtons.OK, MessageBoxIcon.Stop);
			}
		}

		private static void StopService()
		{
			//Dienst kontrollieren
			try
			{
				string strErr;
				// Passing false asks ControlPmgService to stop the service. A false result and an
				// exception are both reported in a message box.
				if (!uctlDashboard.ControlPmgService(false, out strErr))
				{
					AutoClosingMessageBox.Show(string.Format("Service could not be stopped: {0}", strErr), Resources.PROGRAM_Title, MessageBoxIcon.Stop, 10000);
				}
			}
			catch (Exception exx)
			{
				AutoClosingMessageBox.Show(string.Format("Service could not be stopped (ex): {0}", exx.Message), Resources.PROGRAM_Title, MessageBoxIcon.Stop, 10000);
			}
		}

		private static oclPmgConfig ReadConfig(string strConfigPath, string strAppPath, bool fSlashI)
		{
			bool fSuccess; string strRegistryPath; System.Collections.Generic.List<string> aErr;
			// The constructor reports success and an error list, and the list may be null. Each
			// message is shown as a warning if loading succeeded and as an error otherwise.
			oclPmgConfig oPmgConfig = new oclPmgConfig(strConfigPath, strAppPath, fSlashI, out fSuccess, out strRegistryPath, out aErr, false);
			if (aErr != null)
			{
				foreach (string strErr in aErr)
				{
					MessageBox.Show(strErr, Resources.PROGRAM_Title, MessageBoxButtons.OK,
						fSuccess ? MessageBoxIcon.Warning : MessageBoxIcon.Error);
				}
			}
			if (!fSuccess) return null;

			return oPmgConfig;
		}

		private static void CheckForTrialLicense(oclInternalMailServer oInternalMailServer, GenUtilB.oclLicensePmg oLicensePmg, bool fIsInitialConfig)
		{
			bool fGuidNotEmpty = ! string.IsNullOrEmpty(oLicensePmg.P_strLCode);
			if (fIsInitialConfig && !fGuidNotEmpty)
			{
				string strWhy = string.Empty;
				// A trial is attempted only on a first configuration with an empty license code.
				// On success the license is initialised with GiveMeOne; otherwise the reason in
				// strWhy is shown.
				if (GenUtilB.oclLicensePmg.EinbauZumAusprob("BELBEDOR MailGate", 900, ref strWhy))
				{
					oLicensePmg.M_Init(GenUtilB.oclLicensePmg.GetLicenseFrom.GiveMeOne, false);
				}
				else
				{
					MessageBox.Show(strWhy, Resources.PROGRAM_Title, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}
			}
		}
		private static bool IsInitialConfig(oclInternalMailServer oInternalMailServer)
		{
			// An empty or null SendIncomingTo address counts as not yet configured.
			return string.IsNullOrEmpty(oInternalMailServer.P_strSendIncomingTo);
		}

		private static bool strlike(string strIn, string strSearch)
		{
			return GenUtilC.oclUtilC.StringLike(strIn, strSearch);
		}

		private static bool ShowWizard(bool fIsInitialConfig, Lannetra.Config.oclPmgConfig oPmgConfig)
		{
			Lannetra.Config.Wizard.WizardHost.CWizConfig oWizConfig = null;

			Lannetra.Config.Wizard.WizardHost wiz;
			// The outgoing settings take their license flag from the license object before any
			// wizard page reads them.
			oPmgConfig.POutgoing.P_fLic = oPmgConfig.PLicensePmg.P_AllowOutgoing;
			bool fTreatTeilnemer = false;
			// The POP3 account and recipient pages are added only when both lists are empty.
			fTreatTeilnemer = (oPmgConfig.PPop3Accounts.PListEmpty && oPmgConfig.PRecipients.PListEmpty);

			// On Retry the wizard is rebuilt from scratch, and oWizConfig carries the previous
			// wizard's state into the new one.
			do  //retry
			{
				wiz = new Lannetra.Config.Wizard.WizardHost(oPmgConfig, oWizConfig);
				wiz.WizardCompleted += new Lannetra.Config.Wizard.WizardHost.WizardCompletedEventHandler(wiz_WizardCompleted);
				// Page numbers are counted in order. Example: with outgoing allowed and both lists
				// empty, Welcome is 1, Internal 2, Outgoing 3, server type 4, POP3 5, recipients 6
				// and Finished 7. Without outgoing and with filled lists, the pages are numbered
				// 1, 2, 3 and 4.
				int iPage = 0;
				iPage++;
				wiz.WizardPages.Add(
					(int)Lannetra.Config.Wizard.WizardHost.EPage.Welcome, new Lannetra.Config.Wizard.uctl01Welcome(), iPage);

				iPage++;
				wiz.WizardPages.Add(
					(int)Lannetra.Config.Wizard.WizardHost.EPage.Internal, new Lannetra.Config.Wizard.uctl02MailServer(), iPage);

				if (oPmgConfig.PLicensePmg.P_AllowOutgoing)
				{
					iPage++;
					wiz.WizardPages.Add(
						(int)Lannetra.Config.Wizard.WizardHost.EPage.Outgoing, new Lannetra.Config.Wizard.uctl03Outgoing(), iPage);
				}

				// The Domino, Exchange and generic pages share one page number, and each is added
				// with the list of server types it belongs to.
				iPage++; //Domino
				wiz.WizardPages.Add(
					(int)Lannetra.Config.Wizard.WizardHost.EPage.Internal_Domino, new Lannetra.Config.Wizard.uctl04MailServerDomino(),
					iPage, new System.Collections.Generic.List<oclInternalMailServer.SmtpServerType>() { oclInternalMailServer.SmtpServerType.DominoR5 });
				wiz.WizardPages.Add( //ExchangeXX
					(int)Lannetra.Config.Wizard.WizardHost.EPage.Internal_Exchange, new Lannetra.Config.Wizard.uctl04MailSrvExchange20XX(),
					iPage, new System.Collections.Generic.List<oclInternalMailServer.SmtpServerType>() { 
						oclInternalMailServer.SmtpServerType.Exch2k10, 
						oclInternalMailServer.SmtpServerType.Exch2k13,
						oclInternalMailServer.SmtpServerType.Exch2k7
					});
				wiz.WizardPages.Add(
					(int)Lannetra.Config.Wizard.WizardHost.EPage.Internal_Bonn, new Lannetra.Config.Wizard.uctl04MailServerGeneric(),
					iPage, new System.Collections.Generic.List<oclInternalMailServer.SmtpServerType>() { 
						oclInternalMailServer.SmtpServerType.OTHER, 
						oclInternalMailServer.SmtpServerType.OTHER,
                        oclInternalMailServer.SmtpServerType.OTHER,
						oclInternalMailServer.SmtpServerType.OTHER,
					});

				if (fTreatTeilnemer)
				{
					iPage++;
					wiz.WizardPages.Add(
						(int)Lannetra.Config.Wizard.WizardHost.EPage.Pop3Account, new Lannetra.Config.Wizard.uctl05Pop3Account(), iPage);

					iPage++;
					wiz.WizardPages.Add(
						(int)Lannetra.Config.Wizard.WizardHost.EPage.Reclist, new Lannetra.Config.Wizard.uctl06Recipient(), iPage);
				}

				iPage++;
				wiz.WizardPages.Add(
					(int)Lannetra.Config.Wizard.WizardHost.EPage.Finished, new Lannetra.Config.Wizard.uctl07Finished(), iPage);

				wiz.LoadWizard(fIsInitialConfig);
				Application.Run(wiz);

				// On OK every part is written to file, and ParmsChanged comes last so the service
				// reloads only after all writes. POP3 accounts are written together with the
				// recipients before the recipient list itself.
				if (wiz.DialogResult == DialogResult.OK)
				{
					if (fTreatTeilnemer)
					{
						oPmgConfig.PPop3Accounts.M_Pop3AccountsToFile(oPmgConfig.PRecipients);
						oPmgConfig.PRecipients.MToFile();
					}

					oPmgConfig.PInternalMailServer.M_ToFile();
					oPmgConfig.PPop3Accounts.M_OptionsToFile();
					oPmgConfig.POptions.PSchedule.M_ToFile();
					oPmgConfig.POptions.M_ToFile();
					oPmgConfig.POutgoing.M_ToFile();
					oPmgConfig.PConfig.ParmsChanged();
				}
				else if (wiz.DialogResult == DialogResult.Retry)
				{
					oPmgConfig.POptions.P_UI_Language = wiz.PUI_Lang;
					oWizConfig = wiz.PWizConfig;
					oclPmgConfig.SetUiLanguage(oPmgConfig.POptions, oPmgConfig.PConfig);
				}
			} while (wiz.DialogResult == DialogResult.Retry);

			return true;
		}

		private static void wiz_WizardCompleted()
		{
		}
	}
}
