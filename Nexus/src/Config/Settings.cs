/*
 * Holds the plugin configuration as bindable properties. Each setter goes through
 * SharedViewModel.SetValue, which raises PropertyChanged only when the value actually changes.
 * Saved settings take their defaults from the private fields. Members marked XmlIgnore are kept
 * out of the XML file and set at runtime: server type, received server configs, lobby flag and the
 * ignore container.
 */
using Nexus.BoundarySystem;
using Nexus.Sync;
using NLog;
using System.Collections.ObjectModel;
using System.Windows.Controls;
using System.Xml.Serialization;

namespace Nexus.Config
{
    public class SectorSettings
    {
    }

    public class Settings : SharedViewModel
    {
        public string ControllerIP
        {
            get => _ControllerIP;
            set => SetValue(ref _ControllerIP, value);
        }

        public string SubscriberPort
        {
            get => _SubscriberPort;
            set => SetValue(ref _SubscriberPort, value);
        }


        public string PublisherPort
        {
            get => _PublisherPort;
            set => SetValue(ref _PublisherPort, value);
        }
        /// <summary>
        /// Defaults to 10; ComponentBase reads it as this server's ID.
        /// </summary>
        public int ServerID
        {
            get => _ServerID;
            set => SetValue(ref _ServerID, value);
        }

        public string SpawnPadDir
        {
            get => _SpawnPadDir;
            set => SetValue(ref _SpawnPadDir, value);
        }

        public ObservableCollection<ulong> LobbyBrowserMods
        {
            get => _LobbyBrowserMods;
            set
            {
                // PropertyChanged fires only when a different collection instance is assigned.
                // Adding or removing items never passes through this setter.
                SetValue(ref _LobbyBrowserMods, value);
            }
        }

        public bool DebugMode
        {
            get => _DebugMode;
            set => SetValue(ref _DebugMode, value);
        }

        public bool WipeGridsInIncorrectSectorsOnStartup
        {
            get => _WipeGridsInIncorrectSectorsOnStartup;
            set => SetValue(ref _WipeGridsInIncorrectSectorsOnStartup, value);
        }

        [XmlIgnore]
        public ServerConfigs ServerConfig { get; set; }

        [XmlIgnore]
        public bool IsSynced
        {
            // Only NonSyncedNonSectored and StartSyncedNonSectored count as unsynced. Every other
            // ServerType, including the default SyncedSectored, counts as synced.
            get
            {
                if (ServerType == Server.ServerType.NonSyncedNonSectored || ServerType == Server.ServerType.StartSyncedNonSectored)
                {
                    return false;
                }
                else
                    return true;
            }
        }

        [XmlIgnore]
        public bool IsLobby
        {
            get => _IsLobby;
            set => SetValue(ref _IsLobby, value);
        }



        private string _SpawnPadDir;
        private string _ControllerIP = "127.0.0.1";
        private string _SubscriberPort = "3100";
        private string _PublisherPort = "3101";
        private int _ServerID = 10;
        private ObservableCollection<ulong> _LobbyBrowserMods = new ObservableCollection<ulong>();
        private bool _DebugMode = false;
        private bool _WipeGridsInIncorrectSectorsOnStartup = false;
        [XmlIgnore]
        public XMLIgnore ConfigIgnore { get; set; } = new XMLIgnore();
        /// <summary>
        /// Stays SyncedSectored until ProcessServerStart copies in the type from the server start
        /// message.
        /// </summary>
        [XmlIgnore]
        public Server.ServerType ServerType { get; set; } = Server.ServerType.SyncedSectored;
        [XmlIgnore]
        private bool _IsLobby = false;

    }


    public class XMLIgnore: SharedViewModel
    {
    }
}
