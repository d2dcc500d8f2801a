/*
 * Handles players arriving and leaving for the Nexus system. A patch on
 * MyPlayerCollection.RemovePlayer handles log-off. Handlers on the sync layer's PlayerJoined event
 * and the multiplayer ClientJoined event handle arrival. ServerInitilized subscribes both
 * handlers, and Close unsubscribes the PlayerJoined one. Lobby servers stop early in every
 * handler, and most per-player work also needs Config.IsSynced.
 */
using ProtoBuf;
using Sandbox;
using Sandbox.Definitions;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using VRage;
using System;
using System.Linq;
using Nexus.DataStructures;
using NLog;
using VRageMath;
using Nexus.Sync;
using Nexus.SeamlessClients;
using Nexus.Utilities;

namespace Nexus.Utilities
{
    public class PlayerJoinedController : ComponentBase
    {
        public override bool NeedsSyncToRun => false;

        #region Server Setup and Cleanup

        public override void Close()
        {
            try
            {
                // The unsubscribe is wrapped so any exception it throws cannot keep base.Close
                // from running.
                ServerNetwork.Sync.PlayerSync.PlayerJoined -= PlayerSync_PlayerJoinedSuccessful;
            }
            catch
            { }

            base.Close();
        }

        public override void PatchCompenents()
        {
            // Targets the (MyPlayer, bool) overload and links the static RemovePlayer below
            // through nameof, so renaming that method keeps the link.
            Patcher.PrePatch<MyPlayerCollection>("RemovePlayer", new Type[] { typeof(MyPlayer), typeof(bool) }, nameof(RemovePlayer));
            base.PatchCompenents();
        }

        public override void ServerInitilized()
        {
            ServerNetwork.Sync.PlayerSync.PlayerJoined += PlayerSync_PlayerJoinedSuccessful;
            MyMultiplayer.Static.ClientJoined += Static_ClientJoined;
            base.ServerInitilized();
        }

        #endregion Server Setup and Cleanup

        #region Patches and Events
        private static readonly NLog.Logger Log = LogManager.GetCurrentClassLogger();

        private static void RemovePlayer(MyPlayer player, bool removeCharacter = true)
        {
            // Continues only for a named, non-bot player on a synced, running server; a bot or an
            // empty name returns here.
            if (!(Config.IsSynced && !player.IsBot && !string.IsNullOrEmpty(player.DisplayName)) || !Main.ServerRunning)
                return;

            // This runs before the lobby check, so lobby servers also drop the player from the
            // seamless list.
            SeamlessController.RemovePlayerFromSeamlessList(player.Id.SteamId);

			if (Lobby.ServerInitilizer.IsLobbyServer)
                return;
			Log.Info($"{player.DisplayName}Logged off! Clearing Data from NexusSystem!");
            
            // The save runs before the awaiting spawns are cleared.
            PlayerDataSync.RunPlayerDataSaved(player); // Force performs a player data save on logoff 

            RespawnLocationsSync.ClearAwaitingSpawns(player.Id.SteamId);
        }

        private static void Static_ClientJoined(ulong remoteUserId, string Name)
        {
            if (Lobby.ServerInitilizer.IsLobbyServer || !Config.IsSynced)
                return;

            var input = MySession.Static.Players.TryGetPlayerIdentity(new MyPlayer.PlayerId(remoteUserId));

            if (input == null)
                return;

            // Building the message is what publishes it, because the constructor calls Publish.
            var message = new PlayerJoinedMessage(remoteUserId, input.IdentityId, input.DisplayName);
        }

        private static void PlayerSync_PlayerJoinedSuccessful(object sender, MyPlayer e)
        {
			// When the player joins the lobby or server and does their first time load, run the code to correctly initilize their player variables

			if (Lobby.ServerInitilizer.IsLobbyServer || e.IsBot)
                return;
            // Gates are sent before the IsSynced check, so unsynced servers still send them to
            // every non-bot player.
            Nexus.BoundarySystem.GateSystem.SendGatesToPlayer(e.Id.SteamId);
            // Stuff after here would only matter when connecting to indevidual servers. If the main purpose of this connection was connecting to the lobby server, stop here.
            if (!Config.IsSynced)
                return;

            if (e.IsBot || string.IsNullOrEmpty(e.DisplayName))
                return;
            Log.Info($"{e.DisplayName} successfully connected! Running First Connection Methods!");
            RespawnLocationsSync.CheckAutoSpawn(e.Id.SteamId);
            CharacterUtilities.ForceApplyCharacter(e);
        }
        #endregion
    }
    [ProtoContract]
    public class PlayerJoinedMessage
    {
        /// <summary>
        /// These member numbers fix the wire layout, so the sending and receiving nodes must use
        /// the same numbers.
        /// </summary>
        [ProtoMember(1)]
        public ulong SteamID;
        [ProtoMember(2)]
        public long IdentityID;
        [ProtoMember(3)]
        public string DisplayName;

        public PlayerJoinedMessage(ulong SteamID, long IdentityID, string DisplayName)
        {
            this.SteamID = SteamID;
            this.IdentityID = IdentityID;
            this.DisplayName = DisplayName;
            // A message is published as soon as it is built with values. The parameterless
            // constructor below leaves the fields unset and publishes nothing.
            PubSub.Sockets.Publish(SubsriptionType.MessageType.PlayerJoined, this);
        }
        public PlayerJoinedMessage() { }
    }
}
