using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using ProtoBuf;
using Sandbox;
using Sandbox.Engine.Multiplayer;
using Sandbox.Engine.Networking;
using Sandbox.Game.World;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nexus.Sync
{
    /// <summary>
    /// Every server publishes its state (players, slots, whitelist) once a second on the
    /// OnlineServerSync topic and keeps the last state heard from each server. A server not heard
    /// from for OfflineAfter counts as offline.
    /// </summary>
    public class OnlineServerSync : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        public static readonly TimeSpan OfflineAfter = TimeSpan.FromSeconds(10);
        private static readonly object UpdateLock = new object();
        public override bool NeedsSyncToRun => false;

        public enum FailedJoinMessage
        {
            None,
            ServerOffline,
            ServerIsFull,
            Whitelisted
        }

        /// <summary>
        /// Replaced as a whole on every change, so readers on other threads can enumerate it safely.
        /// </summary>
        public static List<OnlineServer> OnlineServers { get; private set; } = new List<OnlineServer>();

        public override void ServerInitilized()
        {
            SubscribeToTopic(SubsriptionType.MessageType.OnlineServerSync, OnlineServerRecieved);
        }

        public override void Update60()
        {
            if (!Main.ServerRunning || RegionHandler.ThisServer == null)
                return;
            try
            {
                var This = GetThisServer();
                UpdateServer(This);
                Sockets.Publish(SubsriptionType.MessageType.OnlineServerSync, This);
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        private static OnlineServer GetThisServer()
        {
            var TorchConfig = Main.ServerInstance?.Config;
            var This = new OnlineServer()
            {
                ServerID = ServerID,
                ServerName = RegionHandler.ThisServer.Name,
                LobbyID = MyGameService.GameServer?.ServerId ?? 0,
                MaxPlayers = MySession.Static.MaxPlayers,
                EnableWhitelist = TorchConfig?.EnableWhitelist ?? false,
                Whitelist = TorchConfig?.Whitelist?.ToList() ?? new List<ulong>(),
                ReservedSlots = MySandboxGame.ConfigDedicated?.Reserved?.ToList() ?? new List<ulong>(),
            };
            foreach (var Player in MySession.Static.Players.GetAllRealPlayers())
                This.Players.Add(new OnlinePlayer(Player.Id.SteamId, Player.DisplayName, Player.Identity?.IdentityId ?? 0, ServerID));
            return This;
        }

        private void OnlineServerRecieved(Message e)
        {
            var Server = Utility.Deserialize<OnlineServer>(e.Data);
            if (Server == null || Server.ServerID == 0)
                return;
            UpdateServer(Server);
        }

        /// <summary>
        /// Stores the state as last seen now and drops servers not heard from for OfflineAfter.
        /// </summary>
        public static void UpdateServer(OnlineServer Server)
        {
            Server.LastSeen = DateTime.UtcNow;
            lock (UpdateLock)
            {
                var Servers = OnlineServers.Where(x => x.ServerID != Server.ServerID && DateTime.UtcNow - x.LastSeen < OfflineAfter).ToList();
                Servers.Add(Server);
                OnlineServers = Servers.OrderBy(x => x.ServerID).ToList();
            }
        }

        public static OnlineServer GetOnlineServer(int ServerID)
        {
            return OnlineServers.FirstOrDefault(x => x.ServerID == ServerID && DateTime.UtcNow - x.LastSeen < OfflineAfter);
        }

        public static bool IsServerOnline(int ServerID) => GetOnlineServer(ServerID) != null;

        public static List<OnlinePlayer> GetAllOnlinePlayers()
        {
            return OnlineServers.Where(x => DateTime.UtcNow - x.LastSeen < OfflineAfter).SelectMany(x => x.Players).ToList();
        }

        /// <summary>
        /// A player can join an online server that is not full, or that they are already on, or on
        /// which they hold a reserved slot; a whitelisted server also needs them on its whitelist.
        /// </summary>
        public static bool CanJoin(int ServerID, ulong SteamID, out FailedJoinMessage Reason)
        {
            var Server = GetOnlineServer(ServerID);
            if (Server == null)
            {
                Reason = FailedJoinMessage.ServerOffline;
                return false;
            }
            if (Server.EnableWhitelist && !Server.Whitelist.Contains(SteamID))
            {
                Reason = FailedJoinMessage.Whitelisted;
                return false;
            }
            bool AlreadyThere = Server.Players.Any(x => x.SteamID == SteamID);
            if (!AlreadyThere && Server.MaxPlayers > 0 && Server.Players.Count >= Server.MaxPlayers && !Server.ReservedSlots.Contains(SteamID))
            {
                Reason = FailedJoinMessage.ServerIsFull;
                return false;
            }
            Reason = FailedJoinMessage.None;
            return true;
        }

        /// <summary>
        /// True only if every player can join; the reason is the first refusal. With no players
        /// only the online check applies.
        /// </summary>
        public static bool CanJoin(int ServerID, List<ulong> SteamIDs, out FailedJoinMessage Reason)
        {
            if (!IsServerOnline(ServerID))
            {
                Reason = FailedJoinMessage.ServerOffline;
                return false;
            }
            foreach (var SteamID in SteamIDs)
            {
                if (!CanJoin(ServerID, SteamID, out Reason))
                    return false;
            }
            Reason = FailedJoinMessage.None;
            return true;
        }
    }

    /// <summary>
    /// One server's state as published on the OnlineServerSync topic.
    /// </summary>
    [ProtoContract]
    public class OnlineServer
    {
        [ProtoMember(1)] public int ServerID;
        [ProtoMember(2)] public string ServerName = "";
        /// <summary>
        /// The game server's id in the game service, which seamless clients join by.
        /// </summary>
        [ProtoMember(3)] public ulong LobbyID;
        [ProtoMember(4)] public int MaxPlayers;
        [ProtoMember(5)] public List<OnlinePlayer> Players = new List<OnlinePlayer>();
        [ProtoMember(6)] public bool EnableWhitelist;
        [ProtoMember(7)] public List<ulong> Whitelist = new List<ulong>();
        [ProtoMember(8)] public List<ulong> ReservedSlots = new List<ulong>();
        public DateTime LastSeen;
    }

    [ProtoContract]
    public class OnlinePlayer
    {
        [ProtoMember(1)] public ulong SteamID;
        [ProtoMember(2)] public string PlayerName = "";
        [ProtoMember(3)] public long IdentityID;
        [ProtoMember(4)] public int OnServer;

        public OnlinePlayer(ulong SteamID, string PlayerName, long IdentityID, int OnServer)
        {
            this.SteamID = SteamID;
            this.PlayerName = PlayerName;
            this.IdentityID = IdentityID;
            this.OnServer = OnServer;
        }

        public OnlinePlayer() { }
    }
}
