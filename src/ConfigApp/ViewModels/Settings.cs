/*
 * View model wrapping one ConfigInfo. Every property reads and writes a field of Config, of its
 * Firebase part or of its Database part directly, so edits made through bindings are already in
 * the object passed to the connection tests and to saving. Setters raise change notices under
 * their own property name, and DatabasePlatformDriver also raises its derived title. Name raises
 * none here.
 */
using FireBridge.Service;

namespace ConfigApp.ViewModels
{
    /// <summary>
    /// Config entity
    /// </summary>
    public class Settings : ViewModel
    {
        /// <summary>
        /// Readonly only after construction: the second constructor replaces this default object
        /// with the one passed in.
        /// </summary>
        public readonly ConfigInfo Config = new ConfigInfo();


        /// <summary>
        /// Constructor
        /// </summary>
        public Settings()
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="configInfo"></param>
        public Settings(ConfigInfo configInfo)
        {
            // The default ConfigInfo from the field initializer is created first and then replaced
            // by the argument.
            Config = configInfo;
        }

        /// <summary>
        /// Service Name
        /// </summary>
        public string Name
        {
            get
            {
                // No change notice is raised from here; MenuItem.Title raises its own notice when
                // the name is set through a tree item.
                return Config.Name;
            }
            set
            {
                Config.Name = value;
            }
        }

        /// <summary>
        /// Service URL
        /// </summary>
        public string ServiceUrl
        {
            get
            {
                return Config.Firebase.Url;
            }
            set
            {
                Config.Firebase.Url = value;
                OnPropertyChanged("ServiceUrl");
            }
        }

        /// <summary>
        /// Service Api key
        /// </summary>
        public string ServiceApiKey
        {
            get
            {
                return Config.Firebase.ApiKey;
            }
            set
            {
                Config.Firebase.ApiKey = value;
                OnPropertyChanged("ServiceApiKey");
            }
        }

        /// <summary>
        /// Service Email
        /// </summary>
        public string ServiceEmail
        {
            get
            {
                return Config.Firebase.Email;
            }
            set
            {
                Config.Firebase.Email = value;
                OnPropertyChanged("ServiceEmail");
            }
        }

        /// <summary>
        /// Service Password
        /// </summary>
        public string ServicePassword
        {
            get
            {
                // Configuration writes this from its password box on each change.
                return Config.Firebase.Password;
            }
            set
            {
                Config.Firebase.Password = value;
                OnPropertyChanged("ServicePassword");
            }
        }




        /// <summary>
        /// Service ID
        /// </summary>
        public string ServiceID
        {
            get
            {
                return Config.ServiceID;
            }
            set
            {
                Config.ServiceID = value;
                OnPropertyChanged("ServiceID");
            }
        }
        
        /// <summary>
        /// Database driver type
        /// </summary>
        public string DatabasePlatformDriver
        {
            get
            {
                // Stored as DatabaseType in the database section. Configuration sets it from the
                // manager's platform driver when saving.
                return Config.Database.DatabaseType;
            }
            set
            {
                Config.Database.DatabaseType = value;
                OnPropertyChanged("DatabasePlatformDriver");
                // The title is computed from this value, so its notice is raised as well.
                OnPropertyChanged("DatabasePlatformDriverTitle");
            }
        }

        /// <summary>
        /// Database driver type title
        /// </summary>
        public string DatabasePlatformDriverTitle {
            get
            {
                // Exact, case-sensitive matches: "sqlserver" shows as MS SQL Server and "mysql" as
                // MySQL. Anything else, null included, shows as empty.
                if(DatabasePlatformDriver == "sqlserver")
                {
                    return "MS SQL Server";
                }
                else if(DatabasePlatformDriver == "mysql")
                {
                    return "MySQL";
                }
                return "";
            }
        }


        /// <summary>
        /// Database Platform
        /// </summary>
        public string DatabasePlatform
        {
            get
            {
                // Separate from DatabasePlatformDriver: this maps to Database.Platform, while the
                // driver maps to Database.DatabaseType.
                return Config.Database.Platform;
            }
            set
            {
                Config.Database.Platform = value;
                OnPropertyChanged("DatabasePlatform");
            }
        }


        /// <summary>
        /// Database Server
        /// </summary>
        public string DatabaseServer
        {
            get
            {
                return Config.Database.Server;
            }
            set
            {
                Config.Database.Server = value;
                OnPropertyChanged("DatabaseServer");
            }
        }

        /// <summary>
        /// Database Name
        /// </summary>
        public string DatabaseName
        {
            get
            {
                return Config.Database.Database;
            }
            set
            {
                Config.Database.Database = value;
                OnPropertyChanged("DatabaseName");
            }
        }

        /// <summary>
        /// Database User
        /// </summary>
        public string DatabaseUser
        {
            get
            {
                return Config.Database.Username;
            }
            set
            {
                Config.Database.Username = value;
                OnPropertyChanged("DatabaseUser");
            }
        }

        /// <summary>
        /// Database Password
        /// </summary>
        public string DatabasePassword
        {
            get
            {
                // Configuration sets this from its password box on each change.
                return Config.Database.Password;
            }
            set
            {
                Config.Database.Password = value;
                OnPropertyChanged("DatabasePassword");
            }
        }



        /// <summary>
        /// Security Key
        /// </summary>
        public string Key
        {
            get
            {
                // Kept in the database section of Config, not in the Firebase one.
                return Config.Database.Key;
            }
            set
            {
                Config.Database.Key = value;
                OnPropertyChanged("Key");
            }
        }
    }
}
