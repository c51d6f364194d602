/*
 * Tree node view model that pairs a service's Settings with a status and child items. Title reads
 * and writes the config Name when Settings is present and otherwise uses a local string, which is
 * how the root node, with Settings set to null, keeps its own title. Setting Status raises change
 * notices for both Status and Image, so the bound icon follows the status.
 */
using System.Collections.ObjectModel;

namespace ConfigApp.ViewModels
{
    /// <summary>
    /// Menu Entity
    /// </summary>
    public class MenuItem : ViewModel
    {
        /// <summary>
        /// New items start as Stopped until the window's status poll sets Active or Inactive.
        /// </summary>
        private ServiceStatusEnum mStatus = ServiceStatusEnum.Stopped;
        private string mTitle = "";

        /// <summary>
        /// Configuration
        /// </summary>
        public Settings Settings { get; set; } = new Settings();
        
        /// <summary>
        /// Constructor
        /// </summary>
        public MenuItem()
        {
            Items = new ObservableCollection<MenuItem>();
        }

        /// <summary>
        /// Title
        /// </summary>
        public string Title
        {
            get
            {
                if(this.Settings != null)
                {
                    return this.Settings.Name;
                }
                return mTitle;
            }
            set
            {
                // Always stored locally as well, so the title survives if Settings is later set to
                // null.
                mTitle = value;
                if(this.Settings != null)
                {
                    this.Settings.Name = value;
                }
                OnPropertyChanged("Title");
            }
        }

        /// <summary>
        /// Status
        /// </summary>
        public ServiceStatusEnum Status
        {
            get
            {
                return mStatus;
            }
            set
            {
                mStatus = value;
                OnPropertyChanged("Status");
                OnPropertyChanged("Image");
            }
        }

        /// <summary>
        /// Image
        /// </summary>
        public string Image
        {
            get
            {
                switch (mStatus)
                {
                    case ServiceStatusEnum.Active: return "/Images/Running.ico";
                    case ServiceStatusEnum.Inactive: return "/Images/Inactive.ico";
                    case ServiceStatusEnum.Stopped: return "/Images/Stopped.ico";
                    case ServiceStatusEnum.Root: return "/Images/computer-512.png";
                    // Any other status gives an empty path and so no icon.
                    default: return "";
                }
            }
        }


        /// <summary>
        /// Child items
        /// </summary>
        public ObservableCollection<MenuItem> Items { get; set; }
    }
}
