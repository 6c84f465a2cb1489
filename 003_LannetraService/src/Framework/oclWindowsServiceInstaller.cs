using System;
using System.Collections;
using System.Configuration.Install;
using System.Reflection;
using System.ServiceProcess;

namespace Lannetra.Service.Framework
{
	/// <summary>
	/// Installs or removes the service (and its event log source) from the running executable,
	/// described by the oclWindowsServiceAttribute of T (the ServiceInstaller also
	/// registers the event log source of the service name). Needs a service control manager: under
	/// Mono the installer does nothing, reports nothing and throws nothing.
	/// </summary>
	public static class oclWindowsServiceInstaller
	{
		public static void RuntimeInstall<T>() where T : IWindowsService
		{
			using (TransactedInstaller ti = MakeInstaller<T>())
				ti.Install(new Hashtable());
		}

		public static void RuntimeUnInstall<T>() where T : IWindowsService
		{
			using (TransactedInstaller ti = MakeInstaller<T>())
				ti.Uninstall(null);
		}

		static TransactedInstaller MakeInstaller<T>() where T : IWindowsService
		{
			oclWindowsServiceAttribute oAttr = oclServiceHelper.GetAttribute<oclWindowsServiceAttribute>(typeof(T));
			if (oAttr == null)
				throw new InvalidOperationException(string.Format("{0} has no oclWindowsService attribute.", typeof(T).FullName));

			TransactedInstaller ti = new TransactedInstaller();
			ti.Installers.Add(new ServiceProcessInstaller { Account = ServiceAccount.LocalSystem });
			ti.Installers.Add(new ServiceInstaller {
				ServiceName = oAttr.Name,
				DisplayName = oAttr.DisplayName,
				Description = oAttr.Description,
				StartType = oAttr.StartMode });
			string strExe = Assembly.GetEntryAssembly().Location;
			ti.Context = new InstallContext(null, new string[] { "/assemblypath=" + strExe });
			return ti;
		}
	}//oclWindowsServiceInstaller
}//Lannetra.Service.Framework
