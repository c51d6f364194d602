/*
 * Lists the configured services in a tree under one root item, shows the selected one's Settings,
 * and drives install, start, stop, removal and testing through a ServiceManager. Each child item
 * holds one Settings object, while the root has none, and that is how the handlers and the context
 * menu tell them apart. A DispatcherTimer polls every two seconds and sets each child's Status
 * from whether its service runs, which changes its icon. Items made with the new-service dialog
 * join the root's Items, which the dialog also reads to reject duplicate names.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Diagnostics;

using ConfigApp.Service;
using ConfigApp.ViewModels;

using MenuItem = ConfigApp.ViewModels.MenuItem;


namespace ConfigApp
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Backs Settings. A null value means the root or nothing is selected, and that hides the
        /// settings view.
        /// </summary>
        private Settings m_Settings = null;
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// One manager per window, used both for status polling and for the menu actions.
        /// </summary>
        ServiceManager serviceManager = new ServiceManager();

        /// <summary>
        /// Runs its Tick on the UI thread, so the status polling can set bound properties directly.
        /// </summary>
        DispatcherTimer dispatcherTimer = new DispatcherTimer();

        /// <summary>
        /// Configuration view
        /// </summary>
        public Settings Settings
        {
            get { return m_Settings; }
            set
            {
                m_Settings = value;
                // SettingsVisibility is derived from Settings, so both names are raised after each
                // assignment.
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Settings"));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("SettingsVisibility"));
            }
        }

        /// <summary>
        /// Application version
        /// </summary>
        public string Version
        {
            get
            {
                // Reads the file version of the assembly that holds FireClient, not of this
                // application.
                var assembly = typeof(FireBridge.Service.FireClient).Assembly;
                var asseblyInfo = FileVersionInfo.GetVersionInfo(assembly.Location);

                var version = asseblyInfo.FileVersion;
                var index = version.LastIndexOf('.');
                if (index > 0)
                {
                    version = version.Substring(0, index);
                }

                return "v" + version;
            }
        }


        /// <summary>
        /// Current path
        /// </summary>
        public string CurrentPath
        {
            // The folder the application runs from, which is also the folder Configuration passes
            // to ConfigManager when saving.
            get { return AppContext.BaseDirectory; }
        }

        /// <summary>
        /// Update service status
        /// </summary>
        private void UpdateServiceStatus()
        {
            // Walks only the root's direct children, so the root keeps its Root status. Each
            // service is looked up by its Config.Name.
            foreach (MenuItem menuItem in m_Root.Items)
            {
                var isOnline = serviceManager.IsServiceRunning(menuItem.Settings.Config.Name);
                menuItem.Status = isOnline ? ServiceStatusEnum.Active : ServiceStatusEnum.Inactive;
            }
        }

        /// <summary>
        /// Configuration View Visibility
        /// </summary>
        public Visibility SettingsVisibility
        {
            get
            {
                // Hidden rather than Collapsed, so the view keeps its layout space while empty.
                return Settings != null ? Visibility.Visible : Visibility.Hidden;
            }
        }




        /// <summary>
        /// Root node with no Settings. The object initializer sets Title while the default Settings
        /// still exists and then sets Settings to null, so the title afterwards comes from the
        /// stored "Services" text.
        /// </summary>
        MenuItem m_Root = new MenuItem()
        {
            Title = "Services",
            Status = ServiceStatusEnum.Root,
            Settings = null
        };

        /// <summary>
        /// Constructor
        /// </summary>
        public MainWindow()
        {
            InitializeComponent();
            DataContext = this;

            // Each Settings returned becomes one child item, whose Title is read from the config
            // Name.
            var services = serviceManager.GetAllServices();
            foreach (var s in services)
            {
                m_Root.Items.Add(new MenuItem() { Settings = s });
            }

            trvMenu.Items.Add(m_Root);
            dispatcherTimer.Tick += (object sender, EventArgs e) => UpdateServiceStatus();
            // new TimeSpan(0, 0, 2) takes hours, minutes and seconds, so this is a 2 second poll.
            dispatcherTimer.Interval = new TimeSpan(0, 0, 2);
            dispatcherTimer.Start();

            // Sets the icons at once rather than after the first two-second tick.
            UpdateServiceStatus();
        }

        /// <summary>
        /// Get Menu Item from source
        /// </summary>
        /// <param name="sender"></param>
        /// <returns></returns>
        private MenuItem GetMenuItem(object sender)
        {
            // Handlers get a control whose DataContext is the tree's MenuItem. Null comes back if
            // the sender isn't a FrameworkElement or its DataContext isn't a MenuItem, and callers
            // then do nothing.
            if (sender is FrameworkElement fe)
            {
                var menuItem = fe.DataContext as MenuItem;
                return menuItem;
            }
            return null;
        }


        /// <summary>
        /// Start service menu
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mnuStartService(object sender, RoutedEventArgs e)
        {
            var menuItem = GetMenuItem(sender);
            if (menuItem != null)
            {
                // Installation comes before starting, so the service is registered before it is
                // started. The tree icon changes on the next poll.
                serviceManager.InstallService(menuItem.Settings.Config.Name);
                serviceManager.StartService(menuItem.Settings.Config.Name);
            }
        }



        /// <summary>
        /// Called when item in tree is selected
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void trvMenu_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Selecting the root, whose Settings is null, clears Settings and so hides the
            // settings view.
            var selectedItem = e.NewValue as MenuItem;
            if (selectedItem != null && selectedItem.Settings != null)
            {
                // The item's own Settings object is exposed, not a new one, so anything bound to
                // Settings edits this item's config.
                Settings = selectedItem.Settings;
            }
            else
            {
                Settings = null;
            }
        }


        /// <summary>
        /// Called when user clicks on new service
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void newServiceClick(object sender, RoutedEventArgs e)
        {
            var newConfig = new NewConfig();
            newConfig.Owner = this;

            // The dialog model compares the typed name against these items' titles, ignoring case.
            newConfig.Model.ExistingItems = m_Root.Items;

            if (newConfig.ShowDialog() == true)
            {
                // The new item keeps its default Settings, so setting Title also writes the config
                // Name. The item is only added to the tree; nothing here writes it to disk.
                m_Root.Items.Add(new MenuItem()
                {
                    Title = newConfig.Model.ServiceName
                });

            }
        }



        /// <summary>
        /// Called when user clicks on stop service
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mnuStopService(object sender, RoutedEventArgs e)
        {
            var menuItem = GetMenuItem(sender);
            if (menuItem != null)
            {
                // Stops before uninstalling, the reverse of the order in mnuStartService.
                serviceManager.StopService(menuItem.Settings.Config.Name);
                serviceManager.UninstallService(menuItem.Settings.Config.Name);
            }
        }

        /// <summary>
        /// Called when user clicks on remove service
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mnuRemoveService(object sender, RoutedEventArgs e)
        {
            var menuItem = GetMenuItem(sender);
            if (menuItem != null)
            {
                // Owned by this window so the prompt stays in front of it; only Yes goes on.
                var result = MessageBox.Show(this, "Are you sure you want to remove selected service?", "Remove Service", MessageBoxButton.YesNo);
                if (result == MessageBoxResult.Yes)
                {
                    // The service is removed through the manager first, and then its item leaves
                    // the tree, which also drops it from later status polls.
                    serviceManager.RemoveService(menuItem.Settings.Config.Name);
                    m_Root.Items.Remove(menuItem);
                }
            }
        }

        /// <summary>
        /// Called when user clicks on test service
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mnuTestService(object sender, RoutedEventArgs e)
        {
            var menuItem = GetMenuItem(sender);
            if (menuItem != null)
            {
                // Each click opens a separate non-modal log window, which starts the service of
                // this name when it loads.
                var testService = new FirebridgeLogWindow(menuItem.Settings.Config.Name);
                // Owned by this window, so it closes with it and stays above it.
                testService.Owner = this;
                testService.Show();
            }
        }

        /// <summary>
        /// We don't want to show context menu for root service!
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ContextMenu_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            var menuItem = GetMenuItem(sender);
            if (menuItem != null)
            {
                // Marking the event handled keeps the menu closed, so only items with Settings get
                // a context menu. When no item can be found for the sender, the menu opens as
                // usual.
                e.Handled = menuItem.Settings == null;
            }
        }

        /// <summary>
        /// Called when user clicks on duplicate service
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mnuDuplicateAs(object sender, RoutedEventArgs e)
        {
            var newConfig = new NewConfig();
            newConfig.Owner = this;

            newConfig.Model.ExistingItems = m_Root.Items;

            if (newConfig.ShowDialog() == true)
            {
                // The source item is read after the dialog closes. The new Title has already
                // written the Name into newItem's own Settings.
                var menuItem = GetMenuItem(sender);
                var newItem = new MenuItem()
                {
                    Title = newConfig.Model.ServiceName
                };

                if (menuItem != null)
                {
                    try
                    {
                        // Copies the database and Firebase fields one by one, while ServiceID, Key
                        // and DatabaseType stay at their defaults. Any exception ends the copy at
                        // that field and is swallowed, and the item is added anyway.
                        newItem.Settings.Config.Database.Database = menuItem.Settings.Config.Database.Database;
                        newItem.Settings.Config.Database.Password = menuItem.Settings.Config.Database.Password;
                        newItem.Settings.Config.Database.Server = menuItem.Settings.Config.Database.Server;
                        newItem.Settings.Config.Database.Username = menuItem.Settings.Config.Database.Username;
                        newItem.Settings.Config.Database.Platform = menuItem.Settings.Config.Database.Platform;

                        newItem.Settings.Config.Firebase.ApiKey = menuItem.Settings.Config.Firebase.ApiKey;
                        newItem.Settings.Config.Firebase.Url = menuItem.Settings.Config.Firebase.Url;
                        newItem.Settings.Config.Firebase.Email = menuItem.Settings.Config.Firebase.Email;
                        newItem.Settings.Config.Firebase.Password = menuItem.Settings.Config.Firebase.Password;
                    }
                    catch
                    {

                    }
                }

                // Added even when no source item was found, in which case it carries only the new
                // name.
                m_Root.Items.Add(newItem);
            }
        }

        /// <summary>
        /// Start all services
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mnuStartAll(object sender, RoutedEventArgs e)
        {
            // Works from the installed services the manager reports, not from the tree.
            var services = serviceManager.GetInstalledServices();
            foreach (var s in services)
            {
                serviceManager.StartService(s.Name);
            }
        }

        /// <summary>
        /// Stop all services
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mnuStopAll(object sender, RoutedEventArgs e)
        {
            // Same source as mnuStartAll, so services outside the tree are stopped too.
            var services = serviceManager.GetInstalledServices();
            foreach (var s in services)
            {
                serviceManager.StopService(s.Name);
            }
        }

        /// <summary>
        /// Restart all services
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void mnuRestartAll(object sender, RoutedEventArgs e)
        {
            var services = serviceManager.GetInstalledServices();
            foreach (var s in services)
            {
                // Every service is stopped in a first pass before any is started in a second pass,
                // so all are down together before the restarts begin.
                serviceManager.StopService(s.Name);
            }

            foreach (var s in services)
            {
                serviceManager.StartService(s.Name);
            }
        }
    }
}
