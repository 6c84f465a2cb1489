using System;

namespace Lannetra.Service.Framework
{
	/// <summary>
	/// The entry points a service host offers; the console harness and the service harness call them.
	/// </summary>
	public interface IWindowsService : IDisposable
	{
		void OnStart(string[] args);
		void OnStop();
		void OnPause();
		void OnContinue();
		void OnShutdown();
		void OnCustomCommand(int command);
	}//IWindowsService
}//Lannetra.Service.Framework
