/*
 * Modal dialog for entering a new service name. It binds to a NewService model, which callers fill
 * with the existing items before ShowDialog and read ServiceName from afterwards.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using ConfigApp.ViewModels;

namespace ConfigApp
{
    /// <summary>
    /// Interaction logic for NewConfig.xaml
    /// </summary>
    public partial class NewConfig : Window
    {
        public NewService Model { get; set; } = new NewService();

        public NewConfig()
        {
            // Set before InitializeComponent. It centres the dialog on Owner, which callers assign
            // before showing it.
            this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            InitializeComponent();
            this.DataContext = Model;
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes the dialog and makes ShowDialog return true.
            this.DialogResult = true;
        }

        private void txtConfigName_KeyDown(object sender, KeyEventArgs e)
        {
            // Only the letter keys A to Z pass. Digits, punctuation and all other keys are marked
            // handled.
            if (e.Key >= Key.A && e.Key <= Key.Z)
            {
                //all good
            }
            else
            {
                e.Handled = true;
            }
            
        }

        private void txtConfigName_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Space is stopped at the preview stage, before the text box handles it.
            if(e.Key == Key.Space)
            {
                e.Handled = true;
            }
        }
    }
}
