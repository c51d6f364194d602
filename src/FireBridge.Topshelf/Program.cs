/*
 * Hosts a bridge service under Topshelf. Main sets the host to run as LocalSystem and to build one
 * ServiceWrapper for the instance name Topshelf supplies. Start logs unhandled exceptions, then
 * Run loads that instance's config, gets a FireClientManager, sets up its logger and starts it.
 * Stop asks the manager to stop and always reports success. The manager is shared state that only
 * exists after Run has executed.
 */
using Topshelf;

using System;
using FireBridge.Service;

namespace FireBridge.Topshelf
{
    public class ServiceWrapper : ServiceControl
    {
        readonly ILog Log;

        /// <summary>
        /// Configuration is read from the application's base directory, and name picks which
        /// instance config Run loads later.
        /// </summary>
        public ServiceWrapper(string name)
        {
            Log = Logger.GetLogger<ServiceWrapper>();

            ConfigManager = new ConfigManager(AppContext.BaseDirectory);
            ConfigWatcher = new System.IO.FileSystemWatcher();
            ConfigWatcher.Changed += ConfigWatcher_Changed;
            InstanceName = name;
        }
        public FireClientManager FirebaseManager { get; private set; }
        private ConfigManager ConfigManager = default;
        private System.IO.FileSystemWatcher ConfigWatcher;

        private string InstanceName = default;

        public bool Start(HostControl hostControl)
        {
            // Every call to Start adds another handler, and an exception object that is not an
            // Exception is not logged.
            AppDomain.CurrentDomain.UnhandledException += (s, e) =>
            {
                var exception = e.ExceptionObject as Exception;

                if (exception != null) 
                    Log.Exception(exception, "");
            };

            Run();
            // StartAsync is not awaited, so this returns true before the manager has finished
            // starting.
            return true;
        }


        public bool Stop(HostControl hostControl)
        {
            try
            {
                // StopAsync logs its own faults, so this catch only meets a manager that never started.
                FirebaseManager.StopAsync();
            }
            catch { }
            // Success is reported even when stopping threw.
            return true;
        }

        /// <summary>
        /// Runs the instance in this process, as the ConfigApp's test window does.
        /// </summary>
        public void Start() => Run();

        /// <summary>
        /// Stop never reads its HostControl, so passing null is harmless.
        /// </summary>
        public void StopService() => Stop(null);

        /// <summary>
        /// This depends on Run having set FirebaseManager first.
        /// </summary>
        public void ExecuteCommand(string command) => FirebaseManager.ExecuteCommand(command);

        private void Run()
        {
            ConfigInfo info = ConfigManager.GetInstanceConfig(InstanceName);
            FirebaseManager = FireClientManager.GetInstance(info);

            // The logger comes first, so a failure while starting is logged.
            FirebaseManager.SetupLogger();
            FirebaseManager.StartAsync();
        }

        private void ConfigWatcher_Changed(object sender, System.IO.FileSystemEventArgs e)
        {
            if (e.ChangeType == System.IO.WatcherChangeTypes.Changed)
            {

            }
        }
    }

    internal sealed class Start
    {
        private Start() { }

        [STAThread]
        public static void Main()
        {
            int exitCode = (int)HostFactory.Run(x =>
            {
                // Topshelf passes the instance name here, so installs with different instance
                // names each load their own config.
                x.Service<ServiceWrapper>(
                    hs 
                        => new ServiceWrapper(hs.InstanceName), 
                    s => { });
                x.RunAsLocalSystem();

                x.SetDescription("FireBridge Sync Service");
                x.SetDisplayName("FireBridge");
                x.SetServiceName("FireBridge");
            });

            // The exit code from HostFactory.Run becomes the exit code of the process.
            Environment.ExitCode = exitCode;
        }
    }
}
