// Stand-in for the Nexus controller: its copy of the plug-in's protobuf-net message shapes
// (tags as in the plug-in's ServerStartMessage, ServerConfigs, Sector, Server, ServerDataQueue,
// DiscordAPIMessage, LogBuilder, OnlineServer). Fields without a ProtoMember are config-only.
using System.Collections.Generic;
using System.Xml.Serialization;
using ProtoBuf;

namespace Nexus.Controller
{
    public enum ServerType { SyncedSectored, SyncedNonSectored, NonSyncedNonSectored, StartSyncedNonSectored }

    public enum SectorTypes { LobbyServer, NormalSector, GeneralSpaceSector, Space }

    [ProtoContract]
    public class ServerStartMessage
    {
        [ProtoMember(1)] public bool SendingData;
        [ProtoMember(2)] public byte[] Data;
        [ProtoMember(3)] public ServerConfigs Config;
        [ProtoMember(4)] public List<Sector> AllSectors;
        [ProtoMember(5)] public List<Server> AllServers;
        [ProtoMember(7)] public string ControllerVersion;
    }

    [ProtoContract]
    public class ServerConfigs
    {
        [ProtoMember(3)] public string ServerAbbreviation = "";
        [ProtoMember(4)] public bool EnableRespawnSync;
        [ProtoMember(5)] public bool EnableSectorAbbreviations;
        [ProtoMember(6)] public bool EnableGPSSync;
        [ProtoMember(7)] public bool EnableToolBarSync;
        [ProtoMember(8)] public bool EnableUnknownSignalSync;
        [ProtoMember(9)] public bool EnableJumpWithCharacters;
        [ProtoMember(10)] public bool EnableAllyChat;
        [ProtoMember(11)] public ServerType ServerType;
        [ProtoMember(12)] public bool AllowInboundNPCTransfers;
        [ProtoMember(13)] public bool AllowOutboundNPCTransfers;
        [ProtoMember(14)] public bool EnableTransferMessages;
        [ProtoMember(15)] public bool ShowPlayerNamesOnTransfer;
        [ProtoMember(16)] public bool IgnoreLobbyTransfers;
        [ProtoMember(17)] public bool EnableSunRotationSync;
        [ProtoMember(18)] public bool EnableRespawnCustomData;
        [ProtoMember(19)] public bool EnableSectorInfoProvider;
        [ProtoMember(21)] public bool EnableChatSync;
        [ProtoMember(22)] public double WarningDistance = 1500;
        [ProtoMember(30), XmlIgnore] public Dictionary<string, byte[]> ControllerAddonConfgis = new Dictionary<string, byte[]>();

        public ServerConfigs MemberwiseCloneConfigs() => (ServerConfigs)MemberwiseClone();
    }

    [ProtoContract]
    public class Sector
    {
        [ProtoMember(1)] public string Name;
        [ProtoMember(2)] public int ServerID;
        [ProtoMember(3)] public string IPAddress;
        [ProtoMember(4)] public int Port;
        [ProtoMember(5)] public SectorTypes SectorType;
        [ProtoMember(6)] public double Radius;
        [ProtoMember(7)] public string CustomDescription = "";
        [ProtoMember(8)] public double X;
        [ProtoMember(9)] public double Y;
        [ProtoMember(10)] public double Z;
    }

    [ProtoContract]
    public class Server
    {
        [ProtoMember(1)] public string Name;
        [ProtoMember(2)] public int ServerID;
        [ProtoMember(3)] public string IPAddress;
        [ProtoMember(4)] public int Port;
        [ProtoMember(5)] public string ServerAbbreviation = "";
        [ProtoMember(20)] public bool EnableChatSync = true;
        [ProtoMember(6)] public ServerType SelectedServerType;
        [ProtoMember(7)] public bool AllowInboundNPCTransfers = true;
        [ProtoMember(8)] public bool AllowOutboundNPCTransfers = true;
        [ProtoMember(9)] public string DiscordHexColor = "#9192f8";
        [ProtoMember(10)] public string DiscordCommandIdentitfier = "!";
        [ProtoMember(11)] public ulong DiscordGlobalChannel;
        [ProtoMember(12)] public ulong DiscordAdminChannel;
        /// <summary>
        /// Players the controller reports as online on this server while the server itself is not
        /// connected (it stands in for the rest of the cluster).
        /// </summary>
        public List<OnlinePlayer> OnlinePlayers = new List<OnlinePlayer>();
    }

    [ProtoContract]
    public class ServerDataQueue
    {
        [ProtoMember(2)] public List<ServerDataQueueList> CommandQueue;
    }

    [ProtoContract]
    public class ServerDataQueueList
    {
        [ProtoMember(2)] public int MessageType;
        [ProtoMember(1)] public byte[] Data;
    }

    [ProtoContract]
    public class DiscordAPIMessage
    {
        [ProtoMember(10)] public ulong ChannelID;
        [ProtoMember(20)] public bool IsDiscordResponse;
        [ProtoMember(30)] public ulong DiscordAuthor;
        [ProtoMember(40)] public bool Embeded = true;
        [ProtoMember(41)] public string Author;
        [ProtoMember(42)] public string Message = "";
        [ProtoMember(43)] public string EmbedFooter;
        [ProtoMember(44)] public string EmbedHexColor;
        [ProtoMember(45)] public bool publish;
    }

    [ProtoContract]
    public class LogBuilder
    {
        [ProtoMember(10)] public string LogDate;
        [ProtoMember(15)] public int ServerID;
        [ProtoMember(20)] public byte[] LogFile;
        [ProtoMember(25)] public bool RequestingLog;
        [ProtoMember(30)] public ulong ChannelID;
        [ProtoMember(35)] public string FileName;
        [ProtoMember(40)] public string TargetLog;
        [ProtoMember(45)] public string Reply;
    }

    [ProtoContract]
    public class OnlineServer
    {
        [ProtoMember(1)] public int ServerID;
        [ProtoMember(2)] public string ServerName = "";
        [ProtoMember(3)] public ulong LobbyID;
        [ProtoMember(4)] public int MaxPlayers;
        [ProtoMember(5)] public List<OnlinePlayer> Players = new List<OnlinePlayer>();
        [ProtoMember(6)] public bool EnableWhitelist;
        [ProtoMember(7)] public List<ulong> Whitelist = new List<ulong>();
        [ProtoMember(8)] public List<ulong> ReservedSlots = new List<ulong>();
    }

    [ProtoContract]
    public class OnlinePlayer
    {
        [ProtoMember(1)] public ulong SteamID;
        [ProtoMember(2)] public string PlayerName = "";
        [ProtoMember(3)] public long IdentityID;
        [ProtoMember(4)] public int OnServer;
    }
}
