/*
 * Registers or removes a Windows service by running a ServiceInstaller inside a
 * TransactedInstaller. Install and uninstall share Run, which throws on non-NT platforms and adds
 * a LocalSystem process installer beside the service installer. It passes the executable path,
 * when given, through the install context. ServiceKeyFound separately looks for the service's key
 * in the registry.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.ServiceProcess;
using Microsoft.Win32;

namespace Lannetra.Config
{
    /// <summary>
    /// Installs and removes the Windows service through the service control manager. Where there
    /// is none (e.g. under Mono on Linux) both throw, and the callers show the message.
    /// </summary>
    public static class oclServiceInstaller
    {
        private const string REGKEY_Services = @"SYSTEM\CurrentControlSet\Services\";

        /// <summary>
        /// Null when the registry cannot be read.
        /// </summary>
        public static bool? ServiceKeyFound(string strServiceName)
        {
            try
            {
                // OpenSubKey returns null for a missing key, which gives false. Reading HKLM needs
                // read access there.
                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(REGKEY_Services + strServiceName))
                    return key != null;
            }
            catch (Exception)
            {
                // Any failure, such as denied access, is reported as unknown rather than as
                // absent.
                return null;
            }
        }

        public static void InstallService(string strExePath, string strServiceName, string strDisplayName, string strDescription, string[] aDependencies)
        {
            ServiceInstaller oService = new ServiceInstaller {
                ServiceName = strServiceName, DisplayName = strDisplayName, Description = strDescription,
                ServicesDependedOn = aDependencies, StartType = ServiceStartMode.Automatic };
            // The service is set to start automatically, with its dependencies passed as given.
            Run(strExePath, oService, true);
        }

        public static void UnInstallService(string strServiceName)
        {
            Run(null, new ServiceInstaller { ServiceName = strServiceName }, false);
        }

        private static void Run(string strExePath, ServiceInstaller oService, bool fInstall)
        {
            // Checked before any installer is built, so nothing is touched on other platforms.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                throw new PlatformNotSupportedException("The Windows service control manager is not available on this system; the service cannot be " + (fInstall ? "installed" : "removed") + " here.");
            using (TransactedInstaller oInstaller = new TransactedInstaller())
            {
                oInstaller.Installers.Add(new ServiceProcessInstaller { Account = ServiceAccount.LocalSystem });
                oInstaller.Installers.Add(oService);
                // /assemblypath names the executable the service runs, quoted so that paths with
                // spaces survive. Uninstall needs only the service name, so it passes no
                // arguments.
                oInstaller.Context = new InstallContext(null, strExePath == null ? new string[0] : new[] { "/assemblypath=\"" + strExePath + "\"" });
                // TransactedInstaller rolls back every installer if one fails. Install starts from
                // an empty state dictionary, and Uninstall is given null for the saved state.
                if (fInstall) oInstaller.Install(new Hashtable());
                else oInstaller.Uninstall(null);
            }
        }
    }
}
