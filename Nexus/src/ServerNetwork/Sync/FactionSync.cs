/*
 * Keeps faction changes matched across servers that share the Faction topic. Suffix patches on
 * MyFactionCollection run the private FactionSync hooks after a local faction is created, changes
 * state, is discovered, changes its auto-accept settings or is edited. Each hook fills a
 * FactionSyncMessage and publishes it. Other servers receive it in Sub_MessageRecievedEvent,
 * deserialize it in ApplyMessage and replay it through reflected game methods and network events.
 * While a change is replayed, its static Ignore flag is set so the hooks do not publish it again;
 * all flags start true and only InitilizeEvents clears them.
 */
using Nexus.DataStructures;
using Nexus.PubSub;
using NLog;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using System;
using System.Reflection;
using System.Threading.Tasks;
using static Nexus.DataStructures.SubsriptionType;
using Message = Nexus.PubSub.Message;
using Nexus.Utilities;
using Nexus.Commands;
using ProtoBuf;
using ProtoBuf.Meta;
using VRage;
using VRageMath;
using VRage.ObjectBuilders;
using VRage.ModAPI;
using VRage.Game.ModAPI;
using VRage.Network;

namespace ServerNetwork.Sync
{
    /// <summary>
    /// Component that installs the faction patches, holds the captured game methods and routes
    /// incoming messages to FactionSyncMessage.
    /// </summary>
    public class FactionSync : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Filled by PatchCompenents and read by FactionSyncMessage and FactionExtensions to call
        /// or raise game methods through reflection; they are null until patching has run.
        /// </summary>
        public static MethodInfo FactionCreate { get; set; }
        public static MethodInfo FacStateChangeSuccess { get; set; }
        public static MethodInfo ApplyFactionStateChange { get; set; }
        public static MethodInfo DiscoveredFaction { get; set; }
        public static MethodInfo AutoAcceptCrap { get; set; }
        public static MethodInfo FactionEditCrap { get; set; }
        public static MethodInfo SetDefaultFactionStates { get; set; }
        public static MethodInfo AfterFactionCreation { get; set; }
        public static MethodInfo AddNewFaction { get; set; }

        /// <summary>
        /// Flags are cleared before subscribing, so from this point local changes are published and
        /// remote ones are accepted.
        /// </summary>
        public override void ServerInitilized()
        {
            FactionSyncMessage.InitilizeEvents();
            SubscribeToTopic(MessageType.Faction, Sub_MessageRecievedEvent);
        }

        /// <summary>
        /// Picks the replay path from the message's Type. Creation and discovery are awaited
        /// because they go through Utility.InvokeAsync; the other three replay directly on the
        /// calling thread.
        /// </summary>
        public static async void ApplyMessage(byte[] Message)
        {
            var m = Utility.Deserialize<FactionSyncMessage>(Message);
            // AdjustPlayerReputation and RequestAllData have no branch here, so such messages are
            // deserialized and then dropped.
            switch (m.Type)
            {
                case FactionSyncMessage.MessageType.FactionCreated: await m.CreateNewFaction(); break;
                case FactionSyncMessage.MessageType.FactionStateChange: m.ChangeFactionState(); break;
                case FactionSyncMessage.MessageType.DiscoveredFaction: await m.DiscoverNewFaction(); break;
                case FactionSyncMessage.MessageType.AutoAcceptChanged: m.BroadcastAutoAcceptChange(); break;
                case FactionSyncMessage.MessageType.FactionEdit: m.BroadcastFactionEdit(); break;
            }
        }

        private static void Sub_MessageRecievedEvent(Message Message)
        {
            try
            {
                // Messages this server published itself come back on the same topic and are
                // skipped here, so a change is never applied twice on its origin.
                if (Message.FromServerID == ServerID) return;
                ApplyMessage(Message.Data);
            }
            catch (Exception ex)
            {
                // A failure while handling one message is logged as a warning and does not stop
                // the subscription.
                Log.Warn(ex);
            }
        }

        public override void PatchCompenents()
        {
            // The explicit type array picks one overload of FactionCreationFinished; its 13 types
            // match the parameters of FactionCreated in the same order.
            Patcher.SuffixPatch<MyFactionCollection>("FactionCreationFinished", new Type[] { typeof(long), typeof(long), typeof(string), typeof(string), typeof(string), typeof(string), typeof(bool), typeof(string), typeof(SerializableDefinitionId?), typeof(int), typeof(Vector3), typeof(Vector3), typeof(int) }, nameof(FactionCreated));
            // CreateFactionSuccess is only looked up, not patched, so CreateNewFaction can raise
            // it to announce a replayed faction.
            FactionCreate = Patcher.GetMethod<MyFactionCollection>("CreateFactionSuccess", new Type[] { typeof(MyFactionCollection.AddFactionMsg) });
            FacStateChangeSuccess = Patcher.SuffixPatch<MyFactionCollection>("FactionStateChangeSuccess", nameof(FactionStateChange));
            DiscoveredFaction = Patcher.SuffixPatch<MyFactionCollection>("AddDiscoveredFaction", nameof(DiscoveredNewFaction));
            AutoAcceptCrap = Patcher.SuffixPatch<MyFactionCollection>("ChangeAutoAcceptSuccess", nameof(ChangeAutoAccept));
            FactionEditCrap = Patcher.SuffixPatch<MyFactionCollection>("EditFactionSuccess", nameof(FactionEdit));

            // These three are only looked up: they let a replayed creation run the same add,
            // after-creation and default-state steps as a local one.
            AfterFactionCreation = Patcher.GetMethod<MyFactionCollection>("AfterFactionCreated");
            SetDefaultFactionStates = Patcher.GetMethod<MyFactionCollection>("SetDefaultFactionStates");
            AddNewFaction = Patcher.GetMethod<MyFactionCollection>("Add", new Type[] { typeof(MyFaction) });
        }

        private static MethodInfo Method(string v)
        {
            return typeof(FactionSync).GetMethod(v, BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic);
        }

        private static void FactionCreated(long factionId, long founderId, string factionTag, string factionName, string description, string privateInfo, bool createFromDef = false, string type = "None", SerializableDefinitionId? factionIconGroupId = null, int factionIconId = 0, Vector3 factionColor = default, Vector3 factionIconColor = default, int score = 0)
        {
            // Skips publishing while a remote creation is being replayed or when IsSynced is
            // false.
            if (FactionSyncMessage.IgnoreFactionCreate || !IsSynced) return;
            // Rebuilds the game's AddFactionMsg from the hook's arguments so the receiving server
            // gets the same fields the game used.
            MyFactionCollection.AddFactionMsg msg = new MyFactionCollection.AddFactionMsg
            {
                FactionId = factionId,
                FounderId = founderId,
                FactionTag = factionTag,
                FactionName = factionName,
                FactionDescription = description,
                FactionPrivateInfo = privateInfo,
                CreateFromDefinition = createFromDef,
                FactionColor = factionColor,
                FactionIconColor = factionIconColor,
                Type = type.ToString(),
                FactionIconGroupId = factionIconGroupId,
                FactionIconId = factionIconId,
                FactionScore = score
            };
            FactionSyncMessage message = new FactionSyncMessage();
            message.FactionCreated(msg);
        }

        private static void FactionStateChange(MyFactionStateChange action, long fromFactionId, long toFactionId, long playerId, long senderId)
        {
            if (FactionSyncMessage.IgnoreStateChange || !IsSynced) return;
            // Before a leave or kick is published, DiscordFactionChatSystem.AuthenticationCheck is
            // run for the faction that lost the member.
            if (action == MyFactionStateChange.FactionMemberLeave || action == MyFactionStateChange.FactionMemberKick) DiscordFactionChatSystem.AuthenticationCheck(fromFactionId);
            new FactionSyncMessage().FactionStateChanged(action, fromFactionId, toFactionId, playerId, senderId);
        }

        private static void DiscoveredNewFaction(MyPlayer.PlayerId playerId, long factionId, bool triggerEvent = true)
        {
            if (FactionSyncMessage.IgnoreDiscoveredFaction || !IsSynced) return;
            new FactionSyncMessage().DiscoveredNewFaction(playerId, factionId, triggerEvent);
        }

        private static void ChangeAutoAccept(long factionId, bool autoAcceptMember, bool autoAcceptPeace)
        {
            if (FactionSyncMessage.IgnoreAutoAcceptCrap || !IsSynced) return;
            new FactionSyncMessage().ChangeAutoAccept(factionId, autoAcceptMember, autoAcceptPeace);
        }

        /// <summary>
        /// Receives the game's own edit message and sender, which are forwarded unchanged.
        /// </summary>
        private static void FactionEdit(MyFactionCollection.AddFactionMsg msgEdit, long senderId) 
        {
            if (FactionSyncMessage.IgnoreFactionEdit || !IsSynced) return;
            new FactionSyncMessage().FactionEdit(msgEdit, senderId);
        }
    }

    /// <summary>
    /// Protobuf contract for every faction message type; Type tells the receiver which group of
    /// members is filled, and the rest keep their defaults.
    /// </summary>
    [ProtoContract]
    internal class FactionSyncMessage
    {
        [ProtoIgnore]
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Static and shared by all messages: true means the matching hook must not publish. They
        /// start true so nothing is sent before the server is initialized.
        /// </summary>
        public static bool IgnoreFactionCreate { get; private set; } = true;
        public static bool IgnoreStateChange { get; private set; } = true;
        public static bool IgnoreDiscoveredFaction { get; private set; } = true;
        public static bool IgnoreAutoAcceptCrap { get; private set; } = true;
        public static bool IgnoreFactionEdit { get; private set; } = true;

        [ProtoMember(1)]
        public MessageType Type { get; set; }
        /// <summary>
        /// Serialized through Type as the enum's numeric value, so inserting or reordering names
        /// changes how older senders' messages are read.
        /// </summary>
        public enum MessageType
        {
            FactionCreated,
            FactionStateChange,
            DiscoveredFaction,
            AdjustPlayerReputation,
            AutoAcceptChanged,
            FactionEdit,
            RequestAllData
        }

        /// <summary>
        /// Shared by DiscoveredFaction and AutoAcceptChanged messages; Faction is likewise shared
        /// by FactionCreated and FactionEdit, and SenderID by FactionStateChange and FactionEdit.
        /// </summary>
        [ProtoMember(3)]
        public long FactionID { get; set; }
        //Create New Faction
        [ProtoMember(7)]
        public MyFactionCollection.AddFactionMsg Faction { get; set; }

        //Change Faction State
        [ProtoMember(20)]
        public MyFactionStateChange ChangeEnum { get; set; }
        [ProtoMember(21)]
        public long FromFactionID { get; set; }
        [ProtoMember(22)]
        public long ToFactionID { get; set; }
        [ProtoMember(23)]
        public long PlayerID { get; set; }
        [ProtoMember(24)]
        public long SenderID { get; set; }

        //Discovered New Faciton
        [ProtoMember(30)]
        public ulong PlayerSteamID { get; set; }
        /// <summary>
        /// Together with PlayerSteamID this carries a MyPlayer.PlayerId, split into plain fields
        /// for serialization and rebuilt in DiscoverNewFaction.
        /// </summary>
        [ProtoMember(31)]
        public int PlayerSerialID { get; set; }
        [ProtoMember(32)]
        public bool TriggerEvent { get; set; }

        //Auto Accept change
        [ProtoMember(40)]
        public bool AutoAcceptMember { get; set; }
        [ProtoMember(41)]
        public bool AutoAcceptPeace { get; set; }

        public FactionSyncMessage() { }

        /// <summary>
        /// Each builder method sets Type and only the fields its message kind uses, then publishes
        /// this instance.
        /// </summary>
        public void FactionCreated(MyFactionCollection.AddFactionMsg NewFaction)
        {
            Type = MessageType.FactionCreated;
            Faction = NewFaction;
            Publish();
        }

        public void FactionStateChanged(MyFactionStateChange action, long fromFactionId, long toFactionId, long playerId, long senderId)
        {
            Type = MessageType.FactionStateChange;
            ChangeEnum = action;
            FromFactionID = fromFactionId;
            ToFactionID = toFactionId;
            PlayerID = playerId;
            SenderID = senderId;
            Publish();
        }

        public void DiscoveredNewFaction(MyPlayer.PlayerId playerId, long factionId, bool triggerEvent = true)
        {
            Type = MessageType.DiscoveredFaction;
            PlayerSteamID = playerId.SteamId;
            PlayerSerialID = playerId.SerialId;
            FactionID = factionId;
            TriggerEvent = triggerEvent;
            Publish();
        }

        public void ChangeAutoAccept(long factionId, bool autoAcceptMember, bool autoAcceptPeace)
        {
            Type = MessageType.AutoAcceptChanged;
            FactionID = factionId;
            AutoAcceptMember = autoAcceptMember;
            AutoAcceptPeace = autoAcceptPeace;
            Publish();
        }
        public void FactionEdit(MyFactionCollection.AddFactionMsg msgEdit, long senderId)
        {
            Type = MessageType.FactionEdit;
            Faction = msgEdit;
            SenderID = senderId;
            Publish();
        }

        /// <summary>
        /// Replays a remote creation inside Utility.InvokeAsync with IgnoreFactionCreate set, so
        /// the creation hook does not publish it again; the finally clears the flag even if a step
        /// throws.
        /// </summary>
        public async Task CreateNewFaction()
        {
            await Utility.InvokeAsync(() =>
            {
                IgnoreFactionCreate = true;
                try
                {
                    // A faction with the same id means the servers disagree; the message is logged
                    // and dropped rather than overwriting the existing faction.
                    var exsitingTags = MySession.Static.Factions.TryGetFactionById(Faction.FactionId);
                    if (exsitingTags != null)
                    {
                        Log.Fatal($"Faction {exsitingTags.Tag}:{exsitingTags.FactionId} already exsists! Recieved: {Faction.FactionName}:{Faction.FactionId}. Is this desync?");
                        return;
                    }
                    // CreateFactionInternal logs and swallows its own exceptions, so the steps
                    // below run even if the add failed.
                    Faction.CreateFactionInternal();
                    // Reserves the id locally so this server does not hand the same entity id to
                    // something else later.
                    MyEntityIdentifier.MarkIdUsed(Faction.FactionId);
                    // Announces the new faction with the game's CreateFactionSuccess event, then
                    // sets default faction states locally and raises the same method as an event.
                    Events.RaiseStaticEvent(FactionSync.FactionCreate, Faction, default, null);
                    FactionSync.SetDefaultFactionStates.Invoke(null, new object[] { Faction.FactionId });
                    Events.RaiseStaticEvent(FactionSync.SetDefaultFactionStates, Faction.FactionId, default, null);
                }
                finally
                {
                    IgnoreFactionCreate = false;
                }
            }, nameof(CreateNewFaction));
        }

        /// <summary>
        /// Replays the state change by raising FactionStateChangeSuccess with the received values;
        /// the flag keeps the patched method's suffix from publishing it back.
        /// </summary>
        public void ChangeFactionState()
        {
            IgnoreStateChange = true;
            try
            {
                Events.RaiseStaticEvent(FactionSync.FacStateChangeSuccess, ChangeEnum, FromFactionID, ToFactionID, PlayerID, SenderID, default, null);
            }
            finally
            {
                IgnoreStateChange = false;
            }
        }

        public async Task DiscoverNewFaction()
        {
            await Utility.InvokeAsync(() =>
            {
                IgnoreDiscoveredFaction = true;
                try
                {
                    // AddDiscoveredFaction is invoked on the session's faction collection, so the
                    // target is that instance rather than null.
                    FactionSync.DiscoveredFaction.Invoke(MySession.Static.Factions, new object[] { new MyPlayer.PlayerId(PlayerSteamID, PlayerSerialID), FactionID, TriggerEvent });
                }
                finally
                {
                    IgnoreDiscoveredFaction = false;
                }
            }, nameof(DiscoverNewFaction));
        }

        /// <summary>
        /// Same flag-around-event pattern as ChangeFactionState, for auto-accept settings.
        /// </summary>
        public void BroadcastAutoAcceptChange()
        {
            IgnoreAutoAcceptCrap = true;
            try
            {
                Events.RaiseStaticEvent(FactionSync.AutoAcceptCrap, FactionID, AutoAcceptMember, AutoAcceptPeace, default, null);
            }
            finally
            {
                IgnoreAutoAcceptCrap = false;
            }
        }

        /// <summary>
        /// Same pattern for edits, passing the received AddFactionMsg and sender on to
        /// EditFactionSuccess.
        /// </summary>
        public void BroadcastFactionEdit()
        {
            Log.Info("Hit Faction Edit");
            IgnoreFactionEdit = true;
            try
            {
                Events.RaiseStaticEvent(FactionSync.FactionEditCrap, Faction, SenderID, default, null);
            }
            finally
            {
                IgnoreFactionEdit = false;
            }
        }

        /// <summary>
        /// Called from ServerInitilized; until then all hooks stay silent.
        /// </summary>
        public static void InitilizeEvents()
        {
            IgnoreFactionCreate = false;
            IgnoreStateChange = false;
            IgnoreDiscoveredFaction = false;
            IgnoreAutoAcceptCrap = false;
            IgnoreFactionEdit = false;
        }

        /// <summary>
        /// Sends the whole message object on the Faction topic; receivers skip it when it comes
        /// from their own ServerID.
        /// </summary>
        private void Publish()
        {
            Sockets.Publish(SubsriptionType.MessageType.Faction, this, 0);
        }
    }

    internal static class FactionExtensions
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Builds the MyFaction from a received AddFactionMsg, adds it through the reflected Add,
        /// runs AfterFactionCreated and then makes the founder a member. Any exception is logged as
        /// fatal and not rethrown.
        /// </summary>
        public static void CreateFactionInternal(this MyFactionCollection.AddFactionMsg Faction)
        {
            try
            {
                // Create ICON ID Logic
                string factionIconResult = string.Empty;
                VRage.Game.WorkshopId? subscribedModId = null;
                // Without an icon group id the icon check is skipped, so the icon string and mod
                // id keep their initial values.
                if (Faction.FactionIconGroupId != null)
                {
                    MyFactionCollection.CanPlayerUseFactionIcon((SerializableDefinitionId)Faction.FactionIconGroupId, Faction.FactionIconId, Faction.FounderId, out factionIconResult, out subscribedModId);
                }
                FactionSync.AddNewFaction.Invoke(MySession.Static.Factions, new object[] { new MyFaction(Faction.FactionId, Faction.FactionTag, Faction.FactionName, Faction.FactionDescription, Faction.FactionPrivateInfo, Faction.FounderId, Faction.Type, GetVector(Faction.FactionColor), GetVector(Faction.FactionIconColor), factionIconResult, subscribedModId, Faction.FactionScore, 0f) });
                FactionSync.AfterFactionCreation.Invoke(null, new object[] { Faction.FounderId, Faction.FactionId });
                MySession.Static.Factions.AddPlayerToFaction(Faction.FounderId, Faction.FactionId);
            }
            catch (Exception ex)
            {
                Log.Fatal(ex);
            }
        }

        /// <summary>
        /// Copies X, Y and Z into a Vector3 for the MyFaction constructor; for example (1, 0.5, 0)
        /// becomes the Vector3 (1, 0.5, 0).
        /// </summary>
        public static Vector3 GetVector(this SerializableVector3 Vector)
        {
            return new Vector3(Vector.X, Vector.Y, Vector.Z);
        }

    }
}
