/*
 * Patches the dedicated server's Steam reporting so that a synced lobby advertises itself
 * differently. The three game methods are patched as soon as an instance is created, and the
 * prefixes then let the game's own code run or skip it depending on sync and lobby state. On the
 * lobby, a configured mod list replaces the real one in the browser settings and in the mod count.
 * The reported bot player count comes from online-player sync messages sent by server 0.
 */
using HarmonyLib;
using Nexus.Config;
using Nexus.Sync;
using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using ProtoBuf;
using Sandbox;
using Sandbox.Definitions;
using Sandbox.Engine.Multiplayer;
using Sandbox.Engine.Networking;
using Sandbox.Engine.Platform;
using Sandbox.Game;
using Sandbox.Game.World;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using VRage;
using VRage.Game;
using VRage.Library;
using VRage.Serialization;
using VRage.Utils;

namespace Nexus.Lobby
{
    public class SteamIntercept
    {
        private static readonly Logger Log = LogManager.GetLogger("Nexus");

        private static Settings Config => Main.Config;
        private static bool IsLobbyServer => RegionHandler.IsLobby;

        readonly static Type SteamP2P = Type.GetType("VRage.Steam.MySteamPeer2Peer, VRage.Steam");
        public SteamIntercept()
        {
            ApplySteamPatch();
        }

        public void BeginRecievingPlayers()
        {
            SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.LobbyOnlinePlayerSync, OnlinePlayerSub_MessageRecievedEvent);
        }

        public void ApplySteamPatch()
        {
            Patcher.PrePatch<MyCachedServerItem>("SendSettingsToSteam", "SendSettingsToSteamMethod");
            Patcher.PrePatch<MyDedicatedServer>("SendGameTagsToSteam", "SendGameTagsToSteam");
            Patcher.PrePatch<MyDedicatedServerBase>("UpdateSteamServerData", "SteamUpdateService");
        }

        /// <summary>
        /// Finds a static method of this class by name, public or not; returns null if none
        /// matches.
        /// </summary>
        public static MethodInfo GetMethod(string v) { return typeof(SteamIntercept).GetMethod(v, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic); }

        /// <summary>
        /// Prefix for UpdateSteamServerData: an unsynced server skips the game's update, and a
        /// synced one keeps it only when it is the lobby.
        /// </summary>
        static bool SteamUpdateService()
        {
            if (Config.IsSynced == false)
                return false;

            return IsLobbyServer;
        }

        /// <summary>
        /// Accepted only from server ID 0 while the server runs; a null or empty list reports 0.
        /// </summary>
        private void OnlinePlayerSub_MessageRecievedEvent(Message e)
        {
            if (e.FromServerID != 0 || !Main.ServerRunning)
                return;

            LobbyOnlinePlayerMessage Message = Utility.Deserialize<LobbyOnlinePlayerMessage>(e.Data);
            int PlayerCount = 0;

            if (Message.Data != null && Message.Data.Count != 0)
            {
                PlayerCount = Message.Data.Count;
            }

            MyGameService.GameServer.SetBotPlayerCount(PlayerCount);
        }

        /// <summary>
        /// Prefix for SendSettingsToSteam. Unsynced or non-dedicated servers skip the original.
        /// Non-lobby servers, and a lobby without LobbyBrowserMods, let it run. Otherwise this
        /// method writes the settings itself and skips the original.
        /// </summary>
        public static bool SendSettingsToSteamMethod()
        {
            if (Config.IsSynced == false)
                return false;

            if (!IsLobbyServer)
                return true;

            if (Config.LobbyBrowserMods.Count == 0)
                return true;

            if (!MySandboxGame.IsDedicated || MyGameService.GameServer == null)
                return false;

            byte[] ServerSettings;
            using (var memoryStream = new MemoryStream())
            {
                SerializableDictionary<string, short> blockTypeLimits = MySession.Static.Settings.BlockTypeLimits;
                var myServerData = new MyCachedServerItem.MyServerData
                {
                    Settings = MySession.Static.Settings,
                    ExperimentalMode = MySession.Static.IsSettingsExperimental(false),
                    Mods = Config.LobbyBrowserMods.Select(x => new WorkshopId(x)).ToList(),
                    Description = MySandboxGame.ConfigDedicated?.ServerDescription
                };
                myServerData.Settings.BlockTypeLimits = blockTypeLimits;
                Serializer.Serialize(memoryStream, myServerData);
                // The protobuf-serialized server data is compressed before it is split into
                // chunks.
                ServerSettings = MyCompression.Compress(memoryStream.ToArray());
            }

            // Key sc holds the compressed length, and keys sc0, sc1, ... hold Base64 of
            // consecutive 93-byte slices, the last one shorter. Example: 200 bytes gives
            // Ceiling(200/93) = 3 chunks of 93, 93 and 14 bytes. Exactly 186 bytes gives 2 full
            // chunks, because check = 93 is not below 93.
            MyGameService.GameServer.SetKeyValue("sc", ServerSettings.Length.ToString());
            for (var i = 0; i < Math.Ceiling(ServerSettings.Length / 93d); i++)
            {
                var chunk = new byte[93];
                var check = ServerSettings.Length - 93 * i;
                if (!(check < 93))
                    Array.Copy(ServerSettings, i * 93, chunk, 0, 93);
                else
                {
                    chunk = new byte[check];
                    Array.Copy(ServerSettings, i * 93, chunk, 0, check);
                }

                // Each full 93-byte chunk encodes to 124 Base64 characters.
                MyGameService.GameServer.SetKeyValue("sc" + i, Convert.ToBase64String(chunk));
            }

            Log.Warn("Successfully updated mod data!");

            // Returning false skips the game's own send, because the keys are already set.
            return false;
        }

        /// <summary>
        /// Prefix that always lets the original run; on a synced lobby it first overwrites the
        /// private m_modCount of the multiplayer instance with the number of configured browser
        /// mods.
        /// </summary>
        public static bool SendGameTagsToSteam()
        {
            if (Config.IsSynced == false)
                return true;

            if (!IsLobbyServer)
                return true;

            Type type = typeof(MyDedicatedServerBase);
            FieldInfo field = type.GetField("m_modCount", BindingFlags.Instance | BindingFlags.NonPublic);
            field.SetValue(MyMultiplayer.Static, Config.LobbyBrowserMods.Count);

            return true;
        }
    }

    /// <summary>
    /// Online-player list sent by server 0; SteamIntercept uses only its entry count.
    /// </summary>
    [ProtoContract]
    public class LobbyOnlinePlayerMessage
    {
        [ProtoMember(2)]
        public readonly List<OnlinePlayer> Data;

        public LobbyOnlinePlayerMessage(List<OnlinePlayer> AllPlayers)
        {
            Data = AllPlayers;
        }

        public LobbyOnlinePlayerMessage() { }
    }
}
