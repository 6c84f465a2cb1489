/*
 * Dispatches on the command line: "-install" or "-uninstall" (case-insensitive) registers or
 * removes the service through the installer, and any other arguments run the service host. Before
 * the host is created, the UI culture is set from stored configuration. Interactive sessions run
 * the host through the console harness; otherwise it runs under the Service Control Manager. The
 * harness is kept in a static field so that WaitOnConsoleOrStopService can stop the service later.
 */
using System;
using System.ServiceProcess;
using System.Configuration.Install;
using System.Threading;
using System.Globalization;
using Lannetra.Service.Framework;
using Lannetra.Config;
using Lannetra.Service;
using System.Diagnostics;
using System.IO;


namespace Lannetra.Service  {
	static class Program  {
		static oclWindowsServiceHarness wsHarness;
		private static void Main(string[] args) {
			try {
				// "-install" is checked first, so it wins if both switches are given.
				if (oclServiceHelper.Contains(args, "-install", StringComparer.InvariantCultureIgnoreCase)) {
					oclWindowsServiceInstaller.RuntimeInstall<oclServiceHost>();
				} else if (oclServiceHelper.Contains(args, "-uninstall", StringComparer.InvariantCultureIgnoreCase)) {
					oclWindowsServiceInstaller.RuntimeUnInstall<oclServiceHost>();
				} else {
					SetUiLanguage();
					oclServiceHost host = new oclServiceHost();
					if (Environment.UserInteractive) {
						oclConsoleHarness.Run(args, host);
					} else {
						// Kept in the static field so WaitOnConsoleOrStopService can stop it; in
						// console mode it stays null.
						wsHarness = new oclWindowsServiceHarness(host);
						System.ServiceProcess.ServiceBase.Run(wsHarness);
					}
				}
			} catch (Exception exc) {
				oclConsoleHarness.WriteToConsole(ConsoleColor.Red, exc.ToString());
				// The pause only happens under an attached debugger, so the red exception text
				// stays readable before the console closes.
				if (Environment.UserInteractive && Debugger.IsAttached) {
					Console.WriteLine("Une touche pour terminer...");
					Console.ReadKey(true);
				}
			}
		}


		private static void SetUiLanguage() {
			TalneFen.oclConfig oblConfig = new TalneFen.oclConfig(string.Empty, string.Empty, "SOFTWARE\\Belbedor\\BELBEDOR MailGate", true);
			// Any language value other than the three handled here leaves the current UI culture
			// unchanged.
			switch (TalneFen.oclOptions.MGet_UI_Language(oblConfig)) {
				case TalneFen.oclConfig.oeLangID.English:
					System.Threading.Thread.CurrentThread.CurrentUICulture = new CultureInfo("en");
					break;
				case TalneFen.oclConfig.oeLangID.French:
					System.Threading.Thread.CurrentThread.CurrentUICulture = new CultureInfo("fr");
					break;
				case TalneFen.oclConfig.oeLangID.German:
					System.Threading.Thread.CurrentThread.CurrentUICulture = new CultureInfo("de");
					break;
			}
		}


		public static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e) {
			string strMsg;
			Exception exc = e.ExceptionObject as Exception;
			// InvalidDataException messages are logged as they are, while other exceptions get a
			// prefix; both use event id 1000 and then stop or wait.
			if (e.ExceptionObject is System.IO.InvalidDataException) {
				strMsg = exc.Message;
				oclServiceHost.WriteToConsoleOrEventlog(strMsg, false, EventLogEntryType.Error, 1000);
				WaitOnConsoleOrStopService();
			} else if (e.ExceptionObject != null) {
				strMsg = string.Format("An exception occurred in Main(): {0}", exc.Message);
				oclServiceHost.WriteToConsoleOrEventlog(strMsg, false, EventLogEntryType.Error, 1000);
				WaitOnConsoleOrStopService();
			}
		}


		/// <summary>
		/// In a console session this blocks until Enter is pressed; as a service it stops the
		/// harness only if Main created one.
		/// </summary>
		public static void WaitOnConsoleOrStopService() {
			if (Environment.UserInteractive) {
				Console.ReadLine();
			} else {
				if (wsHarness != null) {
					wsHarness.Stop();
				}
			}
		}
	}
}
