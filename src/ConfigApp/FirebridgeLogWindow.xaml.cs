/*
 * Hosts one named service inside this window and shows its log output live. On load the service
 * starts and a MultiLogger becomes the global Logger target, sending Info entries to this window
 * and Debug entries to a Firebase target built on the service's FirebaseManager. On close the
 * service stops, and the global target is cleared only if it is still this window's logger.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using FireBridge.Service;
using FireBridge.Topshelf;

using ConfigApp.Service;

namespace ConfigApp
{
    /// <summary>
    /// Interaction logic for FirebridgeLogWindow.xaml
    /// </summary>
    public partial class FirebridgeLogWindow : Window, ILogTarget
    {
        ServiceWrapper service;
        MultiLogger logger;

        public FirebridgeLogWindow(string serviceName)
        {
            InitializeComponent();
            service = new ServiceWrapper(serviceName);
        }


        public void Log(LogInfo log)
        {
            // Entries are written through the window's dispatcher so the TextBox is only touched
            // on its own thread.
            this.Dispatcher.Invoke(() =>
           {
               // Once the text passes 100 * 1000 = 100,000 characters it is wiped before the next
               // entry, which caps the box's size.
               if (txtLog.Text.Length > 100 * 1000)
               {
                   txtLog.Text = "";
               }
               txtLog.AppendText($"[{log.Level}] => {log.ClassName} {log.Message} \n");
               if (log.Request != null)
               {
                   var json = Utils.ToJson(log.Request);
                   txtLog.AppendText($"Request:");
                   txtLog.AppendText(json);
                   txtLog.AppendText("\n");
               }
               if (log.Exception != null)
               {
                   txtLog.AppendText(Utils.ExceptionToString(log.Exception));
                   txtLog.AppendText("\n\n");
               }
           });
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            service.StopService();
            // The window and the stopped service's target are let go, unless a later window took the log.
            if (Logger.LogTarget == logger) Logger.LogTarget = null;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            service.Start();



            logger = new MultiLogger();
            logger.AddTarget(this, LogLevel.Info);
            logger.AddTarget(new FirebaseLogTarget(service.FirebaseManager), LogLevel.Debug);

            Logger.LogTarget = logger;
        }

        private void btnTestService(object sender, RoutedEventArgs e)
        {
            // Sends the command text to the service that Window_Loaded started.
            service.ExecuteCommand("@GetInfo");
        }
    }
}
