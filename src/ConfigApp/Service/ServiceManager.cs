/*
 * Lists the stored configurations and runs one Windows service for each. Install and uninstall
 * launch the Topshelf host exe in the app folder with a verb and an instance argument, then wait
 * for it. Status, start and stop go through ServiceController on the prefixed name. The connection
 * tests and the driver lookup pass straight to a ConfigManager over the same folder, which
 * GetAllServices and GetInstalledServices also read. Start and stop ask IsServiceRunning first, so
 * starting a running service or stopping one that is not running returns at once.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using System.Threading.Tasks;

using ConfigApp.ViewModels;
using FireBridge.Service;

namespace ConfigApp.Service
{
    /// <summary>
    /// The configs in the Config folder and their Windows services: each config runs as the Topshelf
    /// instance FireBridge$&lt;name&gt; of FireBridge.Topshelf.exe, which lies beside the app.
    /// </summary>
    public class ServiceManager
    {
        private const string ServicePrefix = "FireBridge$";

        /// <summary>
        /// Rooted at the app's own folder, the same folder RunHost takes the host exe from; each
        /// call below reads the configs afresh.
        /// </summary>
        private readonly ConfigManager configManager = new ConfigManager(AppContext.BaseDirectory);

        public List<Settings> GetAllServices()
        {
            return configManager.FindAllConfigurations().Select(c => new Settings(c)).ToList();
        }

        /// <summary>
        /// A service that is not installed counts as not running.
        /// </summary>
        public bool IsServiceRunning(string name)
        {
            try
            {
                using (var service = new ServiceController(ServicePrefix + name))
                {
                    // Only Running counts, so a service in StartPending, StopPending or Paused
                    // reads as not running.
                    return service.Status == ServiceControllerStatus.Running;
                }
            }
            catch (InvalidOperationException)
            {
                // ServiceController reports a name with no service by throwing
                // InvalidOperationException when Status is read.
                return false;
            }
        }

        public void InstallService(string name)
        {
            RunHost("install", name);
        }

        public void UninstallService(string name)
        {
            RunHost("uninstall", name);
        }

        public void StartService(string name)
        {
            // A name with no installed service passes this check, and Start then throws
            // InvalidOperationException.
            if (IsServiceRunning(name)) return;
            using (var service = new ServiceController(ServicePrefix + name))
            {
                service.Start();
                // WaitForStatus throws System.ServiceProcess.TimeoutException if the state is not
                // reached within 30 seconds; the same holds for Stopped below.
                service.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
            }
        }

        public void StopService(string name)
        {
            if (!IsServiceRunning(name)) return;
            using (var service = new ServiceController(ServicePrefix + name))
            {
                service.Stop();
                service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(30));
            }
        }

        /// <summary>
        /// Removes the stored config.
        /// </summary>
        public void RemoveService(string name)
        {
            configManager.DeleteConfig(name);
        }

        /// <summary>
        /// The configs whose service is installed.
        /// </summary>
        public List<Settings> GetInstalledServices()
        {
            var installed = ServiceController.GetServices().Select(s => s.ServiceName).ToList();
            // For example, a config named Shop is kept only if FireBridge$Shop is among the
            // service names read once above.
            return GetAllServices().Where(s => installed.Contains(ServicePrefix + s.Name)).ToList();
        }

        public Task<bool> TestFirebaseConnection(ConfigInfo config)
        {
            return configManager.TestFirebaseConnection(config);
        }

        public bool TestDatabaseConnection(ConfigInfo config)
        {
            return configManager.TestDatabaseConnection(config);
        }

        public Task<string> GetPlatformDriver(ConfigInfo config)
        {
            return configManager.GetPlatformDriver(config);
        }

        private static void RunHost(string verb, string name)
        {
            // InstallService("Shop") runs FireBridge.Topshelf.exe with the arguments install
            // -instance:Shop, with no window and no shell.
            var host = new ProcessStartInfo(Path.Combine(AppContext.BaseDirectory, "FireBridge.Topshelf.exe"), $"{verb} -instance:{name}")
            {
                UseShellExecute = false,
                CreateNoWindow = true
            };
            using (var process = Process.Start(host))
            {
                // Blocks the caller until the host exits, with no timeout.
                process.WaitForExit();
            }
        }
    }
}
