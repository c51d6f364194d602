using System.ComponentModel;

namespace ConfigApp.ViewModels
{
    /// <summary>
    /// Base of the view models: tells the bindings which property changed.
    /// </summary>
    public class ViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
