using System;
using System.ServiceProcess;

namespace Lannetra.Service.Framework
{
	/// <summary>
	/// Runs an IWindowsService under the service control manager (or Mono's mono-service):
	/// each ServiceBase call is handed on to the service.
	/// </summary>
	public class oclWindowsServiceHarness : ServiceBase
	{
		/// <summary>
		/// The service control manager only passes custom commands 128..255; 128 + n reaches
		/// the host as command n.
		/// </summary>
		public const int CUSTOMCOMMAND_Base = 128;

		readonly IWindowsService moService;

		public oclWindowsServiceHarness(IWindowsService service)
		{
			if (service == null)
				throw new ArgumentNullException("service");
			moService = service;
			oclWindowsServiceAttribute oAttr = oclServiceHelper.GetAttribute<oclWindowsServiceAttribute>(service.GetType()) ?? new oclWindowsServiceAttribute(string.Empty);
			ServiceName = oAttr.Name;
			CanStop = oAttr.CanStop;
			CanPauseAndContinue = oAttr.CanPauseAndContinue;
			CanShutdown = oAttr.CanShutdown;
			// The host writes its own event log entries.
			AutoLog = false;
		}

		protected override void OnStart(string[] args)
		{ moService.OnStart(args); }

		protected override void OnStop()
		{ moService.OnStop(); }

		protected override void OnPause()
		{ moService.OnPause(); }

		protected override void OnContinue()
		{ moService.OnContinue(); }

		protected override void OnShutdown()
		{ moService.OnShutdown(); }

		protected override void OnCustomCommand(int command)
		{ moService.OnCustomCommand(command >= CUSTOMCOMMAND_Base ? command - CUSTOMCOMMAND_Base : command); }

		protected override void Dispose(bool disposing)
		{
			if (disposing)
				moService.Dispose();
			base.Dispose(disposing);
		}
	}//oclWindowsServiceHarness
}//Lannetra.Service.Framework
