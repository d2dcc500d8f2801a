/*
 * Keeps player and identity records consistent across a group of game servers that share the
 * PlayerID topic. Hooks on the game's player collection publish a PlayerJoined message when a real
 * player joins, and an IdentityCreated message when an identity is created outside a new-player
 * request. Other servers rebuild the same identity, player, faction defaults and bank account
 * inside Utility.InvokeAsync. AllowRequest and AllowIdentityRequest gate publishing: both stay
 * false until ServerInitilized, and AllowRequest is cleared while remote messages are applied so
 * rebuilt records are not echoed back. Serial 0 identities get ids derived from the SteamID, so
 * each server computes the same id.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using NLog;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using ProtoBuf;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using Sandbox.Game.GameSystems.BankingAndCurrency;
using Sandbox.Engine.Multiplayer;
using VRage.Network;
using VRage.GameServices;
using VRage.Game;
using VRage.ObjectBuilders;
using VRageMath;
using static Sandbox.Game.Multiplayer.Sync;

namespace ServerNetwork.Sync
{
    public class PlayerSync : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        #region Dictionaries/Files
        //Core Files...
        private static FieldInfo PlayerIdentityIds; //m_playerIdentityIds
        private static FieldInfo IdentityPlayerIds; //m_identityPlayerIds
        private static FieldInfo AllIdentities; //m_allIdentities
        private static MethodInfo AddPlayers;
        private static MethodInfo AddPlayer; //public void AddPlayer(MyPlayer.PlayerId playerId, MyPlayer player)
        private static MethodInfo AddClient;
        private static MethodInfo RemoveClient;
        /// <summary>
        /// Holds the MethodInfo returned when CreateNewIdentity is attached to the game's
        /// AfterCreateIdentity. CreateIdentity, EnsureIdentity and preCreateNewIDentity invoke it
        /// on MySession.Static.Players with (identity, false, true) after building an identity.
        /// </summary>
        private static MethodInfo AfterCreateIdentity;
        /// <summary>
        /// The non-public MyIdentity (string, long, string, Vector3) constructor.
        /// preCreateNewIDentity uses it to build an identity whose id it chose itself.
        /// </summary>
        private static ConstructorInfo info;
        /// <summary>
        /// The game's CreateNewPlayerInternal, invoked by EnsurePlayer with (client, player id,
        /// player builder) to build a player from a remote builder.
        /// </summary>
        private static MethodInfo CreatePlayerInternal;
        #endregion

        #region Methods
        private static MethodInfo NewPlayerSuccess;
        #endregion

        #region Patches
        public static FieldInfo MPlayerDisplayName;
        public static FieldInfo MPlayers;
        #endregion

        #region Events
        public static event EventHandler<MyPlayer> PlayerJoined;
        #endregion


        /// <summary>
        /// AllowRequest gates both publishing hooks. AllowIdentityRequest gates only identity
        /// publishing and is flipped by the two new-player-request hooks.
        /// </summary>
        private static bool AllowRequest = false;
        private static bool AllowIdentityRequest = false;

        private static readonly object ApplyLock = new object();
        /// <summary>
        /// Counts ApplyMessageAsync calls in progress, guarded by ApplyLock, so overlapping calls
        /// restore AllowRequest only when the last one ends. For two overlapping messages the count
        /// goes 1, 2, 1 (still false), 0 (true).
        /// </summary>
        private static int ApplyingMessages = 0;

        public override void PatchCompenents()
        {
            ApplyPlayerIDPatch();
        }

        /// <summary>
        /// Resolves private members of MyPlayerCollection, MyIdentity and MySyncLayer by reflection
        /// and registers the hooks. A field name that GetField cannot find leaves that FieldInfo
        /// null, so its first use throws.
        /// </summary>
        private static void ApplyPlayerIDPatch()
        {
            PlayerIdentityIds = typeof(MyPlayerCollection).GetField("m_playerIdentityIds", BindingFlags.NonPublic | BindingFlags.Instance);
            IdentityPlayerIds = typeof(MyPlayerCollection).GetField("m_identityPlayerIds", BindingFlags.NonPublic | BindingFlags.Instance);
            AllIdentities = typeof(MyPlayerCollection).GetField("m_allIdentities", BindingFlags.NonPublic | BindingFlags.Instance);

            AddPlayer = Patcher.GetMethod<MyPlayerCollection>("AddPlayer", new Type[] { typeof(MyPlayer.PlayerId), typeof(MyPlayer) });

            info = typeof(MyIdentity).GetConstructor(BindingFlags.NonPublic | BindingFlags.Instance, null, new Type[] { typeof(string), typeof(long), typeof(string), typeof(Vector3) }, null);

            // NewPlayerRequestPrefx clears AllowIdentityRequest and NewPlayerRequestSfx sets it
            // again. Identities created while a new-player request is handled are therefore not
            // published as IdentityCreated; the PlayerJoined message carries the identity builder
            // instead.
            Patcher.SuffixPatch<MyPlayerCollection>("OnNewPlayerRequest", new Type[] { typeof(MyPlayerCollection.NewPlayerRequestParameters) }, "NewPlayerRequestSfx");
            Patcher.PrePatch<MyPlayerCollection>("OnNewPlayerRequest", new Type[] { typeof(MyPlayerCollection.NewPlayerRequestParameters) }, "NewPlayerRequestPrefx");

            AddPlayers = Patcher.GetMethod<MyPlayerCollection>("LoadPlayerInternal");

            AddClient = Patcher.GetMethod<MySyncLayer>("OnClientJoined", new Type[] { typeof(ulong), typeof(string) });
            RemoveClient = Patcher.GetMethod<MySyncLayer>("OnClientLeft", new Type[] { typeof(ulong), typeof(MyChatMemberStateChangeEnum) });

            CreatePlayerInternal = Patcher.GetMethod<MyPlayerCollection>("CreateNewPlayerInternal");

            // preCreateNewIDentity replaces the respawn component's identity creation for serial 0
            // players. The CreateNewIdentity method below is attached to AfterCreateIdentity to
            // publish new identities.
            Patcher.PrePatch<SpaceEngineers.Game.World.MySpaceRespawnComponent>("CreateNewIdentity", "preCreateNewIDentity");
            AfterCreateIdentity = Patcher.SuffixPatch<MyPlayerCollection>("AfterCreateIdentity", "CreateNewIdentity");

            MPlayerDisplayName = typeof(MyPlayer).GetField("DisplayName", BindingFlags.Instance | BindingFlags.Public);
            MPlayers = typeof(MyPlayerCollection).GetField("m_players", BindingFlags.Instance | BindingFlags.NonPublic);

            NewPlayerSuccess = Patcher.GetMethod<MyPlayerCollection>("OnNewPlayerSuccess", new Type[] { typeof(ulong), typeof(int) });

        }

        /// <summary>
        /// Both flags are off until here, so nothing is published before the server is initialized.
        /// </summary>
        public override void ServerInitilized()
        {
            AllowRequest = true;
            AllowIdentityRequest = true;

            base.SubscribeToTopic(SubsriptionType.MessageType.PlayerID, Sub_MessageRecievedEvent);
        }

        /// <summary>
        /// async void, so the try/catch is what keeps an exception from escaping the subscription
        /// callback. Messages this server published itself are skipped by comparing ServerID.
        /// </summary>
        private async void Sub_MessageRecievedEvent(Message Message)
        {
            try
            {
                if (Message.FromServerID == ComponentBase.ServerID) { return; }
                await ApplyMessageAsync(Message.Data);
            }
            catch (Exception ex)
            {
                Log.Warn(ex);
            }
        }

        public static async Task ApplyMessageAsync(byte[] Message)
        {
            PlayerSyncMessage m = Utility.Deserialize<PlayerSyncMessage>(Message);
            // Cleared for the whole await, so other local joins during that window are not
            // published either. It is set again only once every message being applied completes.
            lock (ApplyLock)
            {
                ApplyingMessages++;
                AllowRequest = false;
            }

            try
            {
                // A Type value not listed does nothing but still passes through the counter and
                // the finally block.
                switch (m.Type)
                {
                    case PlayerSyncMessage.PlayerSyncType.PlayerJoined:
                        await CreateNewPlayer(m.PlayerID);
                        break;
                    case PlayerSyncMessage.PlayerSyncType.IdentityCreated:
                        await CreateIdentity(m.Identity);
                        break;
                    default:
                        break;
                }
            }
            finally
            {
                lock (ApplyLock)
                {
                    ApplyingMessages--;
                    if (ApplyingMessages == 0)
                    {
                        AllowRequest = true;
                    }
                }
            }
        }

        /// <summary>
        /// Rebuilds a remote player. A missing identity or inconsistent id maps lead to the
        /// recreate branch. An identity that is found and consistent only gets its name and times
        /// refreshed, and only if its SteamID matches.
        /// </summary>
        private static async Task CreateNewPlayer(NewPlayerIDMessage message)
        {
            MyObjectBuilder_Identity IdentityBuilder = message.IdentityBuilder;
            MyObjectBuilder_Player PlayerBuilder = message.PlayerBuilder;
            MyPlayer.PlayerId PlayerID = new MyPlayer.PlayerId(message.SteamID, message.SerialId);

            await Utility.InvokeAsync(() =>
            {
                MyIdentity localIdentity = MySession.Static.Players.TryGetPlayerIdentity(PlayerID);

                // Because of the short-circuit, ValidatePlayerData runs only when an identity was
                // found. Any repair it makes to the two maps returns false and sends this call
                // into the recreate branch.
                if (localIdentity == null || !ValidatePlayerData(PlayerID))
                {
                    //Identities
                    localIdentity = EnsureIdentity(IdentityBuilder);
                    // EnsureIdentity reuses an identity with the builder's id. After a failed
                    // validation the existing identity is kept and only the player is built again.
                    MyPlayer localPlayer = EnsurePlayer(PlayerID, PlayerBuilder);

                    if (localPlayer == null)
                    {
                        Log.Error($"Player creation failed! Report to Dev!");
                        return;
                    }

                    MySession.Static.Factions.CompatDefaultFactions(PlayerID);
                    // The account is created only when none exists, so syncing the same player
                    // again adds no second account.
                    if (!MyBankingSystem.Static.TryGetAccountInfo(localIdentity.IdentityId, out var _))
                    {
                        MyBankingSystem.Static.CreateAccount(localIdentity.IdentityId);
                    }

                    // Removes the Sync.Clients entry for this SteamID, which EnsurePlayer adds
                    // when it finds none, once the player has been created.
                    Clients.RemoveClient(message.SteamID);
                    Log.Warn($"{localIdentity.DisplayName} has been successfully synced with ID: {localIdentity.IdentityId}");
                    localIdentity.LastLoginTime = DateTime.Now;
                    localIdentity.LastLogoutTime = DateTime.Now;
                }
                else
                {
                    // The received name is accepted only when the identity maps to a player with
                    // the same SteamID. A mismatch falls through to the Fatal log and leaves local
                    // data unchanged.
                    if (MySession.Static.Players.TryGetPlayerId(localIdentity.IdentityId, out MyPlayer.PlayerId myPlayerId) && myPlayerId.SteamId == message.SteamID)
                    {
                        localIdentity.LastLoginTime = DateTime.Now;
                        localIdentity.LastLogoutTime = DateTime.Now;
                        localIdentity.SetDisplayName(message.Name);

                        //If players are identical.
                        Log.Info($"{localIdentity.DisplayName} passed ValidationChecks! SteamID: {myPlayerId.SteamId}, PlayerID: {localIdentity.IdentityId}");
                        return;
                    }

                    Log.Fatal($"{localIdentity.DisplayName} failed Identity Validation! [Recieved {message.Name}:{message.SteamID}] [Local {localIdentity.DisplayName}:{myPlayerId.SteamId}]");
                }
            }, "CreateNewPlayer");
        }

        /// <summary>
        /// The identity builder arrives as bytes and is decoded before the InvokeAsync work. An id
        /// already present locally is logged and ignored, so a duplicate never replaces an
        /// identity. AllowRequest is false here, set by ApplyMessageAsync, so the CreateNewIdentity
        /// hook does not publish this identity again.
        /// </summary>
        private static async Task CreateIdentity(NewIdentity Identity)
        {
            MyObjectBuilder_Identity IdentityBuilder = Identity.IdentityBuilder.DeserializeOB<MyObjectBuilder_Identity>();

            await Utility.InvokeAsync(() =>
            {

                MyIdentity localIdentity = MySession.Static.Players.TryGetIdentity(IdentityBuilder.IdentityId);

                if (localIdentity != null)
                {
                    Log.Fatal($"New Identity already exsists! [Recieved {IdentityBuilder.DisplayName}:{IdentityBuilder.IdentityId}] [Local: {localIdentity.DisplayName}:{localIdentity.IdentityId}]");
                    return;
                }

                localIdentity = ((MyIdentity.Friend)MySession.Static.Players).CreateNewIdentity(IdentityBuilder);

                AfterCreateIdentity.Invoke(MySession.Static.Players, new object[] { localIdentity, false, true });

                Log.Warn($"Successfully created {localIdentity.DisplayName} : {localIdentity.IdentityId} Identity! IsNPC: {Identity.AddToNPCs}");

                // The NPC mark is added only when requested and not already set.
                if (Identity.AddToNPCs)
                {
                    if (!MySession.Static.Players.IdentityIsNpc(localIdentity.IdentityId))
                    {
                        MySession.Static.Players.MarkIdentityAsNPC(localIdentity.IdentityId);
                    }
                }
            }, "CreateIdentity");
        }

        /// <summary>
        /// Checks both private maps. Returns true only when ID maps to an identity that maps back
        /// to ID; every other case repairs what it can and returns false. For example, ID→7 with
        /// 7→ID gives true, and ID→7 with 7→other rewrites 7→ID and gives false.
        /// </summary>
        private static bool ValidatePlayerData(MyPlayer.PlayerId ID)
        {
            ConcurrentDictionary<MyPlayer.PlayerId, long> m_PlayerIdentityIds = (ConcurrentDictionary<MyPlayer.PlayerId, long>)PlayerIdentityIds.GetValue(MySession.Static.Players);
            Dictionary<long, MyPlayer.PlayerId> m_IdentityPlayerIds = (Dictionary<long, MyPlayer.PlayerId>)IdentityPlayerIds.GetValue(MySession.Static.Players);

            if (m_PlayerIdentityIds.ContainsKey(ID))
            {
                //If playerDictionary has the user check if identitydictionary has user!
                long identityId = m_PlayerIdentityIds[ID];
                if (m_IdentityPlayerIds.ContainsKey(identityId))
                {
                    MyPlayer.PlayerId mappedPlayerId = m_IdentityPlayerIds[identityId];
                    if (mappedPlayerId != ID)
                    {
                        Log.Fatal($"{ID.SteamId} doesnt match {mappedPlayerId.SteamId} from the IdentityDictionary! Resetting!");
                        // Points the identity back at ID before returning false, so the recreate
                        // branch sees the identity map agree with the player map.
                        m_IdentityPlayerIds[identityId] = ID;
                        return false;
                    }
                }
                else
                {
                    Log.Fatal($"PlayerDictionary has user {ID.SteamId} however IdentityDictionary didnt. Attempting to remove exsisting user from PlayerDictionary to force recreate!");
                    // Drops the one-sided entry, so the player map no longer holds ID when the
                    // player is recreated.
                    m_PlayerIdentityIds.TryRemove(ID, out _);
                    return false;
                }
            }
            else
            {
                //If player dictionary didnt have the user, then check if identity dictionary has the user (most likely to be true).
                if (m_IdentityPlayerIds.ContainsValue(ID))
                {
                    Log.Fatal($"PlayerDictionary didnt have user {ID.SteamId}. However Identity Dictionary did. Attempting to Remove Exsisting player from IdentityDictionary!");
                    // Scans for the identity still mapped to ID. ContainsValue above guarantees a
                    // match, so FirstOrDefault never falls back to the default key 0 here.
                    long staleIdentityId = m_IdentityPlayerIds.FirstOrDefault(x => x.Value == ID).Key;
                    m_IdentityPlayerIds.Remove(staleIdentityId);
                }
                else
                {
                    Log.Info($"User is not in any Dictionary! This is a new user! Creating!");
                }

                return false;
            }


            return true;
        }

        /// <summary>
        /// Returns the local identity with the builder's id, or creates one from the builder and
        /// runs AfterCreateIdentity on it.
        /// </summary>
        public static MyIdentity EnsureIdentity(MyObjectBuilder_Identity builder)
        {
            MyIdentity myIdentity = MySession.Static.Players.TryGetIdentity(builder.IdentityId);
            if (myIdentity != null)
            {
                return myIdentity;
            }
            myIdentity = ((MyIdentity.Friend)MySession.Static.Players).CreateNewIdentity(builder);
            AfterCreateIdentity.Invoke(MySession.Static.Players, new object[] { myIdentity, false, true });
            return myIdentity;
        }

        /// <summary>
        /// Gets or registers a Sync.Clients entry for the SteamID, then builds the player through
        /// CreateNewPlayerInternal. Returns null when either step yields null, and CreateNewPlayer
        /// then stops before factions or banking.
        /// </summary>
        public static MyPlayer EnsurePlayer(MyPlayer.PlayerId pid, MyObjectBuilder_Player playerOb)
        {
            //Ensures that the player is created on the Client itself!
            ulong steamId = pid.SteamId;
            if (!Clients.TryGetClient(steamId, out var client))
            {
                client = Clients.AddClient(steamId, playerOb.DisplayName);
            }

            if (client == null)
            {
                Log.Error($"Couldnt create client for {pid.SteamId}!");
                return null;
            }

            MyPlayer myPlayer = (MyPlayer)CreatePlayerInternal.Invoke(MySession.Static.Players, new object[] { client, pid, playerOb });


            if (myPlayer == null)
            {
                Log.Error($"Error creating PlayerInternally for {pid.SteamId}!");
                return null;
            }

            // NewIdentity is true and the builder is the received one. The message is written
            // through the replication server's SendPlayerData so clients get this player's data.
            PlayerDataMsg msg = new PlayerDataMsg
            {
                ClientSteamId = pid.SteamId,
                PlayerSerialId = pid.SerialId,
                NewIdentity = true,
                PlayerBuilder = playerOb
            };

            MyReplicationServer myReplicationServer2 = ((MyReplicationServer)MyMultiplayer.Static.ReplicationLayer);
            myReplicationServer2.SendPlayerData(delegate (MyPacketDataBitStreamBase x)
            {
                VRage.Serialization.MySerializer.Write(x.Stream, ref msg);
            });

            return myPlayer;
        }

        /// <summary>
        /// Restores AllowIdentityRequest first, so even an early return or exception below leaves
        /// identity publishing enabled.
        /// </summary>
        private static void NewPlayerRequestSfx(MyPlayerCollection.NewPlayerRequestParameters parameters)
        {
            //Send
            try
            {
                AllowIdentityRequest = true;

                if (ComponentBase.Config.DebugMode) Log.Info($"NewPlayerRequestSFX: RealPlayer:{parameters.RealPlayer} IsWildLife:{parameters.IsWildlifeEntity} SteamID:{parameters.ClientSteamId} InitialPlayer:{parameters.InitialPlayer}");

                // Bots and wildlife are neither raised as joins nor published.
                if (!parameters.RealPlayer || parameters.IsWildlifeEntity) { return; }

                // For calls from the network, the claimed ClientSteamId must equal the sender.
                // Otherwise the sender fails validation and nothing is raised or published.
                if (!MyEventContext.Current.IsLocallyInvoked)
                {
                    if (parameters.ClientSteamId != MyEventContext.Current.Sender.Value)
                    {
                        Log.Error("Failed to verify client!");
                        (MyMultiplayer.Static as MyMultiplayerServerBase).ValidationFailed(MyEventContext.Current.Sender.Value);
                        return;
                    }
                }

                MyPlayer.PlayerId iPlayerID = new MyPlayer.PlayerId(parameters.ClientSteamId, parameters.PlayerSerialId);
                MyIdentity identity = MySession.Static.Players.TryGetPlayerIdentity(iPlayerID);
                MyPlayer localPlayer = MySession.Static.Players.GetPlayerById(iPlayerID);

                if (identity == null)
                {
                    Log.Fatal($"Getting Identity returned null! Keen issue??");
                    return;
                }

                if (localPlayer == null)
                {
                    Log.Fatal($"Getting Player returned null! Report!");
                    return;
                }

                // PlayerJoined fires for each real player found here, even when publishing is off.
                PlayerJoined?.Invoke(null, localPlayer);

                // Publishes only when no remote message is being applied and the cluster is
                // synced. The display name is set first so the identity builder sent carries it.
                if (AllowRequest && ComponentBase.IsSynced)
                {
                    identity.SetDisplayName(parameters.DisplayName);

                    new PlayerSyncMessage().SendNewPlayerCreated(parameters.ClientSteamId, parameters.PlayerSerialId, parameters.DisplayName, localPlayer.GetObjectBuilder(), identity.GetObjectBuilder());
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private static void NewPlayerRequestPrefx(MyPlayerCollection.NewPlayerRequestParameters parameters)
        {
            AllowIdentityRequest = false;
        }

        /// <summary>
        /// Attached to AfterCreateIdentity, with the same parameters. Publishes only when synced,
        /// when no remote message is being applied, and when no new-player request is being
        /// handled.
        /// </summary>
        private static void CreateNewIdentity(MyIdentity identity, bool addToNpcs = false, bool sendToClients = true)
        {
            if (!AllowRequest || !ComponentBase.IsSynced) { return; }
            if (!AllowIdentityRequest) { return; }

            new PlayerSyncMessage().SendNewIDentityCreated(identity, addToNpcs, sendToClients);
        }

        private static bool preCreateNewIDentity(ref MyIdentity __result, string identityName, MyPlayer.PlayerId playerId, string modelName, bool initialPlayer = false)
        {
            // Offsets the SteamID into a separate id range, for example SteamID 5 gives
            // 100000000000000005. A SteamID above about 9.12e18 minus the offset overflows the
            // ulong sum or the Int64 conversion and throws.
            // Only serial 0 maps one to one to a SteamID; other serials use the game's own ids.
            if (playerId.SerialId != 0) { return true; }
            long identityId = Convert.ToInt64(playerId.SteamId + 100_000_000_000_000_000ul);

            // Builds the identity through the private constructor with the derived id. Reflection
            // passes the null Vector3 argument as its default value.
            __result = (MyIdentity)info.Invoke(new object[] { identityName, identityId, modelName, null });
            AfterCreateIdentity.Invoke(MySession.Static.Players, new object[] { __result, false, true });

            // Returning false, by the prefix convention that __result implies, makes the game use
            // this identity instead of creating its own.
            return false;
        }
    }

    [ProtoContract]
    class PlayerSyncMessage : SyncBase
    {
        /// <summary>
        /// The ProtoMember numbers here and in the two payload classes are the wire tags shared
        /// between servers. Changing one breaks messages exchanged with servers that still use the
        /// old number.
        /// </summary>
        [ProtoMember(5)]
        public PlayerSyncType Type { get; private set; }

        [ProtoMember(12)]
        public NewPlayerIDMessage PlayerID;

        [ProtoMember(13)]
        public NewIdentity Identity;

        public static bool AllowSyncMessage { get; private set; }

        public enum PlayerSyncType
        {
            PlayerJoined,
            IdentityCreated
        }

        public PlayerSyncMessage()
        {

        }

        public void SendNewPlayerCreated(ulong clientSteamId, int playerSerialId, string displayName, MyObjectBuilder_Player PlayerObject, MyObjectBuilder_Identity IdentityObject)
        {
            // Exactly one payload is filled per message, matching Type. ApplyMessageAsync reads
            // only the payload its Type names.
            Type = PlayerSyncType.PlayerJoined;
            PlayerID = new NewPlayerIDMessage(clientSteamId, playerSerialId, displayName, PlayerObject, IdentityObject);
            Publish(SubsriptionType.MessageType.PlayerID);
        }

        public void SendNewIDentityCreated(MyIdentity identity, bool addToNpcs = false, bool sendToClients = true)
        {
            Type = PlayerSyncType.IdentityCreated;
            Identity = new NewIdentity(identity.GetObjectBuilder(), addToNpcs, sendToClients);
            Publish(SubsriptionType.MessageType.PlayerID);
        }
    }

    [ProtoContract]
    class NewPlayerIDMessage
    {
        [ProtoMember(10)]
        public readonly ulong SteamID;

        [ProtoMember(20)]
        public readonly int SerialId;

        [ProtoMember(30)]
        public readonly string Name;

        [ProtoMember(42)]
        public readonly MyObjectBuilder_Player PlayerBuilder;

        [ProtoMember(44)]
        public readonly MyObjectBuilder_Identity IdentityBuilder;

        public NewPlayerIDMessage(ulong clientSteamId, int playerSerialId, string displayName, MyObjectBuilder_Player PlayerObject, MyObjectBuilder_Identity IdentityObject)
        {
            SteamID = clientSteamId;
            SerialId = playerSerialId;
            Name = displayName;
            PlayerBuilder = PlayerObject;
            IdentityBuilder = IdentityObject;
        }

        /// <summary>
        /// protobuf-net uses this parameterless constructor when reading the message back.
        /// </summary>
        public NewPlayerIDMessage()
        {

        }
    }

    [ProtoContract]
    class NewIdentity
    {
        [ProtoMember(1)]
        public readonly bool SendToClients;

        [ProtoMember(2)]
        public readonly bool AddToNPCs;

        /// <summary>
        /// Stored as bytes from SerializeOB rather than as a builder. CreateIdentity decodes it
        /// with DeserializeOB.
        /// </summary>
        [ProtoMember(44)]
        public readonly byte[] IdentityBuilder;

        public NewIdentity(MyObjectBuilder_Identity identity, bool addToNpcs = false, bool sendToClients = true)
        {
            IdentityBuilder = identity.SerializeOB();
            AddToNPCs = addToNpcs;
            SendToClients = sendToClients;
        }
        public NewIdentity()
        {

        }
    }
}
