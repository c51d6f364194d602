/*
 * Edits one service configuration held in the Settings dependency property and offers three
 * actions on its Config: a Firebase connection test, a database connection test and a save. The
 * control is its own binding source. The two password boxes copy their text into Settings on each
 * change, so Config already holds the typed passwords when any button runs. Save first asks the
 * ServiceManager for the platform driver and stores it in Settings, then writes the whole Config
 * to disk under its Name.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using ConfigApp.ViewModels;
using ConfigApp.Service;

namespace ConfigApp
{
    /// <summary>
    /// Interaction logic for Configuration.xaml
    /// </summary>
    public partial class Configuration : UserControl
    {
        /// <summary>
        /// Registered as a dependency property so a parent can bind a Settings object in; the
        /// default metadata leaves it null until one is set.
        /// </summary>
        public static readonly DependencyProperty SettingsProperty =
            DependencyProperty.Register("Settings",
                                        typeof(Settings),
                                        typeof(Configuration),
                                        new PropertyMetadata());
        ServiceManager serviceManager = new ServiceManager();

        /// <summary>
        /// Configuration entity
        /// </summary>
        public Settings Settings
        {
            get { return (Settings)GetValue(SettingsProperty); }
            set { SetValue(SettingsProperty, value); }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public Configuration()
        {
            InitializeComponent();
            // Makes the control its own binding source, so bindings resolve against its Settings
            // property.
            DataContext = this;
            // Password is read on each change and copied into Settings, whose setters write
            // straight into Config.Firebase.Password or Config.Database.Password.
            servicePassword.PasswordChanged += (s, e) => Settings.ServicePassword = servicePassword.Password;
            databasePassword.PasswordChanged += (s, e) => Settings.DatabasePassword = databasePassword.Password;
        }

        /// <summary>
        /// Called when user clicks on test firebase connection button
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void btnTestFirebaseConnection(object sender, RoutedEventArgs e)
        {
            // Awaited so the UI thread stays free during the test; the result only picks which
            // message box appears.
            var connected = await serviceManager.TestFirebaseConnection(Settings.Config); 
            if (connected)
            {
                MessageBox.Show("Connected succesfully", "Config", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            else
            {
                MessageBox.Show("Failed to connect to firebridge.", "Config", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }

        /// <summary>
        /// Called when user clicks on test database connection button
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnTestDatabaseConnection(object sender, RoutedEventArgs e)
        {
            // Runs synchronously on the UI thread, so the window waits until the test returns.
            var connected = serviceManager.TestDatabaseConnection(Settings.Config); 
            if (connected)
            {
                MessageBox.Show("Connected succesfully", "Config", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            else
            {
                MessageBox.Show("Failed to connect to SQL Server", "Config", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }

        /// <summary>
        /// Called when user clicks on save configuration button
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void btnSaveConfiguration(object sender, RoutedEventArgs e)
        {
            try
            {
                // The driver is fetched before saving so the saved Config carries it, because the
                // setter writes it into Config.Database.DatabaseType.
                var driver = await serviceManager.GetPlatformDriver(Settings.Config);
                Settings.DatabasePlatformDriver = driver;

                // A ConfigManager rooted at the application folder writes Config, with its Name as
                // the entry name. Any exception from the driver lookup or from the write lands in
                // the message box below instead of escaping this async void handler.
                var configManager = new FireBridge.Service.ConfigManager(AppContext.BaseDirectory);
                configManager.SaveConfig(Settings.Config, Settings.Config.Name);
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Failed to save configuration. Error: {ex.Message}", "Config", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
