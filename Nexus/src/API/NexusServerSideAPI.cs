/*
 * Answers a mod's NexusAPI calls with live Nexus state: online players and servers come from
 * OnlineServerSync, and sectors and servers from RegionHandler. Collections go back as serialized
 * bytes, and a null sector or server list becomes an empty one. Messages to other servers are
 * published on the ModAPI topic, grid backups go to PluginDependencyManager, and each Discord post
 * builds and pushes its own DiscordAPIMessage.
 */
using Nexus.BoundarySystem;
using Nexus.Commands;
using Nexus.PubSub;
using Nexus.Sync;
using Nexus.Utilities;
using Sandbox.Game.World;
using System.Collections.Generic;
using VRage.Game;
using VRageMath;

namespace Nexus.API
{
    /// <summary>
    /// Postfixes for the methods of a mod's NexusAPI class (see PluginAPISync): each replaces the
    /// mod method's result with the plug-in's answer, so parameter names must match the mod's.
    /// Lists and objects are returned as protobuf bytes.
    /// </summary>
    public static class NexusServerSideAPI
    {
        public static Main Plugin { get; set; }
        /// <summary>
        /// Read from the config on each use.
        /// </summary>
        private static int ServerID => Main.Config.ServerID;

        private static void IsRunningNexus(ref bool __result) => __result = true;

        private static void IsPlayerOnline(ref bool __result, long IdentityID) => __result = OnlineServerSync.GetAllOnlinePlayers().Exists(x => x.IdentityID == IdentityID);

        private static void GetSectorsObject(ref byte[] __result) => __result = Utility.Serialize(RegionHandler.Regions ?? new List<Sector>());

        private static void GetAllOnlinePlayersObject(ref byte[] __result) => __result = Utility.Serialize(OnlineServerSync.GetAllOnlinePlayers());

        private static void GetAllOnlineServersObject(ref byte[] __result) => __result = Utility.Serialize(OnlineServerSync.OnlineServers);

        private static void GetAllServersObject(ref byte[] __result) => __result = Utility.Serialize(RegionHandler.Servers ?? new List<Server>());

        /// <summary>
        /// Unlike the sector and server lists, an unknown local server gives null, not serialized
        /// empty data.
        /// </summary>
        private static void GetThisServerObject(ref byte[] __result) => __result = RegionHandler.ThisServer == null ? null : Utility.Serialize(RegionHandler.ThisServer);

        private static void BackupGrid(List<MyObjectBuilder_CubeGrid> GridObjectBuilders, long OwnerIdentity) => PluginDependencyManager.GridBackupInvoke(GridObjectBuilders, OwnerIdentity);

        private static void SendMessageToServer(int ServerID, ushort HandlerId, byte[] Data)
        {
            // The parameter ServerID is the destination, used both in the message and as the
            // publish target; the qualified NexusServerSideAPI.ServerID is this server, stamped as
            // the sender.
            Sockets.Publish(DataStructures.SubsriptionType.MessageType.ModAPI, new NexusAPI.CrossServerMessage(HandlerId, ServerID, NexusServerSideAPI.ServerID, Data), ServerID);
        }

        /// <summary>
        /// Reuses the single-server path with destination 0.
        /// </summary>
        private static void SendMessageToAllServers(ushort HandlerId, byte[] Data) => SendMessageToServer(0, HandlerId, Data);

        /// <summary>
        /// 0 before the sectors are known.
        /// </summary>
        private static void GetServerIDFromPosition(ref int __result, Vector3D Position) => __result = RegionHandler.GetSector(Position)?.ServerID ?? 0;

        private static void IsServerOnline(ref bool __result, int ServerID) => __result = OnlineServerSync.IsServerOnline(ServerID);

        private static void SendChatMessageToDiscord(ulong ChannelID, string Author, string Message)
        {
            var Discord = new DiscordAPIMessage(ChannelID);
            Discord.CreateChatMessage(Author, Message);
            // Nothing is sent until Push.
            Discord.Push();
        }

        /// <summary>
        /// A null EmbedColor is passed on unchanged to CreateEmbedMessage.
        /// </summary>
        private static void SendEmbedMessageToDiscord(ulong ChannelID, string EmbedTitle, string EmbedMsg, string EmbedFooter, string EmbedColor = null)
        {
            var Discord = new DiscordAPIMessage(ChannelID);
            Discord.CreateEmbedMessage(EmbedTitle, EmbedMsg, EmbedFooter, EmbedColor);
            Discord.Push();
        }
    }
}
