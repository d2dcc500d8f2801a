/*
 * Runs the server side of the seamless-client handshake and of world transfers between servers. On
 * each join the server asks the client for a handshake, and a reply with a plugin version of at
 * least Seamless.SeamlessVersion adds the player to a shared set. In a transfer, the server asked
 * for its world answers over pub/sub with a trimmed snapshot and queues the player in
 * ReplicableEntity. The requesting server then adds the player's GPS entries, forwards everything
 * to the client and drops the player from the set. PatchCompenents must run before
 * SaveGPSCollection can copy any GPS, and Update60 broadcasts the online server list to clients.
 */
using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.GridEntities;
using Nexus.Networking;
using Nexus.NotificationSystem;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using Sandbox.Engine.Multiplayer;
using Sandbox.Engine.Platform;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Cube;
using Sandbox.Game.GameSystems.BankingAndCurrency;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.Replication.History;
using Sandbox.Game.Screens.Helpers;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using ServerNetwork;
using ServerNetwork.Threading;
using SeamlessClient;
using SeamlessClient.Messages;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;
using VRage.Game;
using VRage.Game.Entity;
using VRage.Game.ObjectBuilders.ComponentSystem;
using VRage.Group;
using VRage.Network;
using VRage.Replication;
using VRageMath;
using ServerNetwork.Entities;
using VRage.ObjectBuilders;
using Timer = System.Timers.Timer;
using Nexus.Sync;
using Nexus.SeamlessClients.SeamlessMessages;
using static Nexus.DataStructures.SubsriptionType;
using Type = System.Type;
using Sandbox.Game.Replication;
using System.Reflection;
using VRage.Collections;
using ServerNetwork.Sync;

namespace Nexus.SeamlessClients
{
    public class SeamlessController :ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        public override bool NeedsSectorToRun => true;

        /// <summary>
        /// Private per-identity GPS dictionary of MyGpsCollection, resolved in PatchCompenents.
        /// SaveGPSCollection returns null while this is unset.
        /// </summary>
        static FieldInfo playerGPS;
        public override void PatchCompenents()
        {
            playerGPS = typeof(MyGpsCollection).GetField("m_playerGpss", BindingFlags.Instance | BindingFlags.NonPublic);
        }

        /// <summary>
        /// Wires up three entry points: pub/sub world requests, player joins (which trigger the
        /// handshake request) and secure messages from clients on the seamless net ID.
        /// </summary>
        public override void ServerInitilized()
        {
            SubscriptionRecieved.SubscribeToTopic(MessageType.SeamlessWorldRequest, SubscriptionRecieved_SeamlessWorldRequest);
            PlayerSync.PlayerJoined += AskClientForSeamless;
            MyAPIGateway.Multiplayer.RegisterSecureMessageHandler(Seamless.SeamlessClientNetId, SeamlessClientMessage);

            base.ServerInitilized();
        }

        private void AskClientForSeamless(object sender, MyPlayer e)
        {
            ClientMessage clientMessage = new ClientMessage(ClientMessageType.RequestHanshake, Main.PluginVersion);
            MyAPIGateway.Multiplayer.SendMessageTo(Seamless.SeamlessClientNetId, clientMessage.Serialize(), e.Id.SteamId);
        }


        public static void RegisterSeamlessUser(ulong steamID)
        {
            if (!PlayersRunningSeamlessPlugin.Contains(steamID))
                PlayersRunningSeamlessPlugin.Add(steamID);
        }

        /// <summary>
        /// Steam IDs of clients whose seamless plugin passed the version check. It is static, so
        /// every instance and static caller shares it.
        /// </summary>
        static SynchronizedCollection<ulong> PlayersRunningSeamlessPlugin = new SynchronizedCollection<ulong>();

        /// <summary>
        /// Ignores messages from the server, payloads that fail to deserialize and senders with no
        /// identity in this session. Only handshake replies are acted on, and never on the lobby
        /// server.
        /// </summary>
        private void SeamlessClientMessage(ushort arg1, byte[] data, ulong fromClient, bool fromServer)
        {
            if (fromServer) return;

            ClientMessage incommingMessage;

            try
            {
                incommingMessage = data.Deserialize<ClientMessage>();
            }
            catch (Exception e)
            {
                Log.Error(e);
                return;
            }

            if (!MySession.Static.Players.TryGetIdentity(fromClient, out MyIdentity ident))
            {
                return;
            }

            if (incommingMessage.MessageType == ClientMessageType.RequestHanshake && !RegionHandler.IsLobby)
            {
                // A client that is already registered is not checked again.
                if (PlayersRunningSeamlessPlugin.Contains(fromClient))
                    return;

                // A string that is not a version is ignored.
                if (!Version.TryParse(incommingMessage.PluginVersion, out Version pluginVersion))
                    return;

                if (pluginVersion >= Seamless.SeamlessVersion)
                {
                    RegisterSeamlessUser(fromClient);
                    Log.Warn($"{ident.DisplayName} has up-to-date seamless client version: {pluginVersion.ToString()}");
                }
            }
        }

        /// <summary>
        /// The set holds Steam IDs, as stored by RegisterSeamlessUser, so the argument must be a
        /// Steam ID for a match.
        /// </summary>
        public static void RemovePlayerFromSeamlessList(ulong IdentityID)
        {
            if (PlayersRunningSeamlessPlugin.Contains(IdentityID))
            {
                Log.Info("Removing player from seamlessclients!");
                PlayersRunningSeamlessPlugin.Remove(IdentityID);
            }

        }
        public static bool IsPlayerRunningSeamlessClient(ulong IdentityID)
        {
            return PlayersRunningSeamlessPlugin.Contains(IdentityID);
        }

        public override void Close()
        {
            PlayerSync.PlayerJoined -= AskClientForSeamless;
        }


        /// <summary>
        /// Requests addressed to another server are ignored. Whether WorldData is present separates
        /// the two halves: without it, this server is being asked for its world; with it, this
        /// server is receiving the answer to a request it made earlier.
        /// </summary>
        private static void SubscriptionRecieved_SeamlessWorldRequest(PubSub.Message e)
        {
            if (e.ToServerID != ServerID)
                return;

            var transferData = e.Data.Deserialize<TransferData>();

            if (transferData.WorldRequest.WorldData == null) //This is a request for data
            {
                Log.Info($"{transferData.WorldRequest.PlayerName} requested world data for this server! (running seamless client)");

                transferData.ServerName = MyMultiplayer.Static.HostName;

                var worldData = MySession.Static.GetWorld(false, true);

                var checkpoint = worldData.Checkpoint;

                // Clears parts of the snapshot before it is sent: the workshop ID, the character
                // toolbar, all GPS entries, every identity's last death position and the clusters
                // list.
                checkpoint.WorkshopId = null;


                // Scenario edit mode stays on only if it was on and the session was not loaded as
                // a mission. A session loaded as a mission always sends it off.
                bool scenarioEditMode = checkpoint.Settings.ScenarioEditMode && !MySession.Static.LoadedAsMission;
                checkpoint.CharacterToolbar = null;
                checkpoint.Settings.ScenarioEditMode = scenarioEditMode;
                checkpoint.Gps.Dictionary.Clear();
                foreach (MyObjectBuilder_Identity identity in checkpoint.Identities)
                {
                    identity.LastDeathPosition = null;
                }

                worldData.Clusters = new List<BoundingBoxD>();


                transferData.WorldRequest.SerializeWorldData(worldData);


                // Sends the filled transfer data back to the server that asked for it.
                PubSub.Sockets.Publish(MessageType.SeamlessWorldRequest, transferData, e.FromServerID);

                // The player is marked as seamless and queued in ReplicableEntity, so full
                // replication is forced for them once PlayerSync reports their join here.
                SeamlessController.RegisterSeamlessUser(transferData.WorldRequest.PlayerID);
                ReplicableEntity.AddSwitchingClients(transferData.WorldRequest.PlayerID);

            }
            else if (transferData.WorldRequest.WorldData != null)
            {
                Log.Info("Recieved world request from destination server! Forwarding request to Client!");
                // The player's GPS comes from this server because the snapshot's GPS dictionary
                // was emptied on the server that built it.
                transferData.WorldRequest.GpsCollection = SaveGPSCollection(transferData.WorldRequest.IdentityID);
                Log.Info($"TransferReqGPS: {transferData.WorldRequest.GpsCollection.Entries.Count()}");


                ClientMessage clientMessage = new ClientMessage(ClientMessageType.ReceiveServerInfo, Seamless.SeamlessVersion);
                clientMessage.SerializeData(transferData);

                MyAPIGateway.Multiplayer.SendMessageTo(Seamless.SeamlessClientNetId, clientMessage.Serialize(), transferData.WorldRequest.PlayerID);

                // After forwarding, this server no longer counts the player as one of its seamless
                // clients.
                RemovePlayerFromSeamlessList(transferData.WorldRequest.PlayerID);

            }

        }

        /// <summary>
        /// Collects one identity's non-local GPS entries. On a server, an entry tied to an entity
        /// (EntityId not 0) is kept only if that entity still exists; off-server, every non-local
        /// entry is kept. The loop stops at the matching identity, because dictionary keys are
        /// unique.
        /// </summary>
        private static MyObjectBuilder_Gps SaveGPSCollection(long identity)
        {
                if (playerGPS == null)
                {
                    Log.Fatal("playerGPS is null in SeamlessController!");
                    return null;
                }

                MyObjectBuilder_Gps result = MyObjectBuilderSerializer.CreateNewObject<MyObjectBuilder_Gps>();
                result.Entries = new List<MyObjectBuilder_Gps.Entry>();

                var AllGps = (Dictionary<long, Dictionary<int, MyGps>>)playerGPS.GetValue(MySession.Static.Gpss);

                foreach (KeyValuePair<long, Dictionary<int, MyGps>> playersGPS in AllGps)
                {
                    if (playersGPS.Key != identity) { continue; }

                    foreach (KeyValuePair<int, MyGps> gps in playersGPS.Value)
                    {
                        if (!gps.Value.IsLocal && (!MySession.Static.IsServer || gps.Value.EntityId == 0L || MyEntities.GetEntityById(gps.Value.EntityId, false) != null))
                        {
                            result.Entries.Add(MySession.Static.Gpss.GetObjectBuilderEntry(gps.Value));
                        }
                    }
                    break;
                }
                return result;
        }


        #region ReplicationPatch

        /// <summary>
        /// Each call broadcasts the current online server list and this server's ID to all other
        /// connected clients on the seamless net ID. Errors are logged so the update loop keeps
        /// running.
        /// </summary>
        public override void Update60()
        {
            try
            {

                var messageType = ClientMessageType.SendClientInfo;

                ClientMessage clientMessage = new ClientMessage(messageType, Seamless.SeamlessVersion);

                OnlinePlayersMessage playersMessage = new OnlinePlayersMessage();


                playersMessage.OnlineServers = OnlineServerSync.OnlineServers;
                playersMessage.currentServerID = RegionHandler.ThisServer.ServerID;

                clientMessage.SerializeData(playersMessage);

                MyAPIGateway.Multiplayer.SendMessageToOthers(Seamless.SeamlessClientNetId, clientMessage.Serialize());

            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        #endregion
    }

}
