using System;
using System.ServiceProcess;

namespace Lannetra.Service.Framework
{
	/// <summary>
	/// Describes a service host: its name for the service control manager and what it can do.
	/// Read by the harnesses and the installer.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
	public class oclWindowsServiceAttribute : Attribute
	{
		public oclWindowsServiceAttribute(string name)
		{
			Name = name;
			DisplayName = name;
			Description = string.Empty;
			EventLogSource = name;
			StartMode = ServiceStartMode.Manual;
		}

		public string Name { get; private set; }
		public string DisplayName { get; set; }
		public string Description { get; set; }
		public string EventLogSource { get; set; }
		public ServiceStartMode StartMode { get; set; }
		public bool CanStop { get; set; }
		public bool CanPauseAndContinue { get; set; }
		public bool CanShutdown { get; set; }
	}//oclWindowsServiceAttribute
}//Lannetra.Service.Framework
