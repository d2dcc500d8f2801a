using ProtoBuf;
using System;
using System.Linq;

namespace Nexus.DataStructures
{
    /// <summary>
    /// Values are sent as topic ids, so every server must use the same numbers. Entries go up in
    /// steps of 10, and new ones are appended with a new value instead of renumbering.
    /// </summary>
    public class SubsriptionType
    {
        /// <summary>
        /// The message types (topics) that a subscription can register to. 
        /// </summary>
        [ProtoContract]
        public enum MessageType
        {
            /// <summary>
            /// To Subscribe to any Identity changes
            /// </summary>
            PlayerID = 10010,
            /// <summary>
            /// To subscribe to any Faction changes
            /// </summary>
            Faction = 10020,
            /// <summary>
            /// To Subscribe to send/recieve any chat messages from clients across servers
            /// </summary>
            Chat = 10030,
            /// <summary>
            /// To Subscribe To command syncing
            /// </summary>
            ScriptedChat = 10040,
            /// <summary>
            /// To subscribe to any econ changes
            /// </summary>
            Econ = 10050,
            /// <summary>
            /// To subscribe before identity to recieve Char builders and send asynchronous sync messages
            /// </summary>
            Progression = 10060,
            /// <summary>
            /// To subscribe to any role changes
            /// </summary>
            PlayerRole = 10070,
            /// <summary>
            /// To subscribe to player data changes
            /// </summary>
            PlayerData = 10080,
            /// <summary>
            /// To Recieve/Publish Async Sector Checkpoints
            /// </summary>
            CheckpointUpdate = 10090,
            /// <summary>
            /// To send/recieve requests to execute a specific command type (SpawnGrid,RemoveGrid,ChangeBlockDisplayName,etc
            /// </summary>
            RequestCommandQueue = 10100,
            /// <summary>
            /// To handle request and sending of players
            /// </summary>
            SendPlayers = 10110,
            /// <summary>
            /// To request servers online player lists
            /// </summary>
            RequestOnlinePlayers = 10120,
            /// <summary>
            /// Sent when the player has joined the server
            /// </summary>
            PlayerJoined = 10130,
            /// <summary>
            /// To manage transport requests/responses
            /// </summary>
            TransportSync = 10140,
            /// <summary>
            /// To make sure data does not become a desync
            /// </summary>
            ServerDataSync = 10150,
            SectorSync = 10160,
            /// <summary>
            /// For the Lobby to recieve PlayerRoles/Factions and connection requests
            /// </summary>
            LobbyData = 10170,
            /// <summary>
            /// For the Lobby to recieve Online Players and Online Request Requests
            /// </summary>
            LobbyOnlinePlayerSync = 10180,
            /// <summary>
            /// To log unknown signals via trace
            /// </summary>
            UnknownSignal = 10190,
            /// <summary>
            /// Syncs the regions available to respawn at
            /// </summary>
            RespawnLocationsSync = 10200,
            /// <summary>
            /// Syncs all online servers for lobby querys
            /// </summary>
            OnlineServerSync = 10210,
            /// <summary>
            /// To allow lobby to create a spawnpad and send necassary data to any server
            /// </summary>
            LobbySpawnPad = 10220,
            /// <summary>
            /// To Transport a player to a server
            /// </summary>
            PlayerTransport = 10230,
            /// <summary>
            /// Recieve Client Data for Seamless Clients/Client gps import and builder check
            /// </summary>
            SeamlessWorldRequest = 10240,
            /// <summary>
            /// For the ModAPI to subscribe to Rep changes, etc
            /// </summary>
            ModAPI = 10250,
            /// <summary>
            /// To sync current sun rotation
            /// </summary>
            SunRotationSync = 10260,
            /// <summary>
            /// To Sync Reputation Change
            /// </summary>
            ReputationSync = 10270,
            /// <summary>
            /// To Send Discord Messages to a channel
            /// </summary>
            DiscordMessage = 10280,
            /// <summary>
            /// To Send Discord Messages to faction channel
            /// </summary>
            DiscordFactionRequest = 10290,
            /// <summary>
            /// To Sync Planets from server via <see cref="API.PlanetAPI"/>
            /// </summary>
            PlanetSync = 10300,
			Wormhole = 10300,
		    /// <summary>
		    /// Send and recieve request and logs for similar timestamps
		    /// </summary>
		    LogRequest = 10310,
            /// <summary>
            /// For the paypal logs
            /// </summary>
            PayPal = 10320,
            /// <summary>
            /// Frequent debug listings, left out of the debug log and never unsubscribed
            /// </summary>
            DebugList = 10330
		}
    }
}
