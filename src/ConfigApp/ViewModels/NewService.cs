/*
 * Validation model for the new-service dialog. A name is valid when it isn't blank and no item in
 * ExistingItems has the same title, ignoring case. Setting ServiceName also raises notices for
 * IsValid and ErrorMessage, because both are computed from it on each read.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace ConfigApp.ViewModels
{
    /// <summary>
    /// New service entity
    /// </summary>
    public class NewService : ViewModel
    {
        string mServiceName;

        /// <summary>
        /// Existing items
        /// </summary>
        public ObservableCollection<MenuItem> ExistingItems { get; set; }

        /// <summary>
        /// Service Name
        /// </summary>
        public string ServiceName
        {
            get
            {
                return mServiceName;
            }
            set
            {
                mServiceName = value;
                OnPropertyChanged("ServiceName");
                OnPropertyChanged("IsValid");
                OnPropertyChanged("ErrorMessage");
            }
        }

        /// <summary>
        /// Is Name Exists
        /// </summary>
        /// <returns></returns>
        public bool NameExists()
        {
            if (ExistingItems != null)
            {

                // Copied into a List so Find can be used. The comparison is ordinal and ignores
                // case, so "Orders" matches an existing "orders". With no ExistingItems nothing
                // matches.
                var items = new List<MenuItem>(ExistingItems);
                var foundItem = items.Find(e => string.Equals(e.Title, mServiceName, StringComparison.OrdinalIgnoreCase));
                if (foundItem != null)
                {
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// Error Message
        /// </summary>
        public string ErrorMessage
        {
            get
            {
                if (NameExists())
                {
                    return "Service name already exists";
                }
                // Also empty for a blank name; only duplicates get a message.
                return "";
            }
        }

        /// <summary>
        /// Validation result
        /// </summary>
        public bool IsValid
        {
            get
            {
                // Null, empty or whitespace-only names fail before the duplicate check runs.
                if (string.IsNullOrWhiteSpace(mServiceName)) return false;
                else if(NameExists()) return false;
                return true;
            }
        }
    }
}
