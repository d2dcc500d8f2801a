/*
 * A suffix patch on the faction collection's reputation setter turns each local reputation change
 * into a ReputationSyncMessage and publishes it. Messages arriving from other servers are queued
 * onto the game thread and replayed through that same setter. While a replay runs, a shared static
 * flag tells the patch not to publish, so a received change does not echo back onto the topic.
 */
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using ProtoBuf;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;

namespace Nexus.Sync
{
    /// <summary>
    /// Shares reputation changes between players and factions on the ReputationSync topic. A change
    /// made here is published to every server; a change received (or queued by the controller) is
    /// applied here without being published again.
    /// </summary>
    public class ReputationSync : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Set only while ApplyMessage is calling the setter, so the patch can tell a replayed
        /// change from one made on this server.
        /// </summary>
        private static bool Applying = false;

        public override void PatchCompenents()
        {
            Patcher.SuffixPatch<MyFactionCollection>("SetReputationBetweenPlayerAndFaction", nameof(ReputationChanged));
        }

        public override void ServerInitilized()
        {
            SubscribeToTopic(SubsriptionType.MessageType.ReputationSync, ReputationRecieved);
        }

        private static void ReputationChanged(long identityId, long factionId, int reputation)
        {
            if (Applying || !IsSynced || !Main.ServerRunning || Lobby.ServerInitilizer.IsLobbyServer)
                return;
            Sockets.Publish(SubsriptionType.MessageType.ReputationSync, new ReputationSyncMessage(identityId, factionId, reputation));
        }

        private void ReputationRecieved(Message e)
        {
            // A message carrying this server's own ID is dropped, so its own changes are not
            // applied a second time.
            if (e.FromServerID == ServerID || !Main.ServerRunning)
                return;
            Utility.InvokeAsync(() => ApplyMessage(e.Data), "ReputationSync");
        }

        /// <summary>
        /// Must run on the game thread.
        /// </summary>
        public static void ApplyMessage(byte[] Data)
        {
            var m = Utility.Deserialize<ReputationSyncMessage>(Data);
            try
            {
                Applying = true;
                MySession.Static.Factions.SetReputationBetweenPlayerAndFaction(m.IdentityID, m.FactionID, m.Reputation);
            }
            finally
            {
                // Clearing the flag in finally keeps it from staying set if the setter throws,
                // which would stop later local changes from being published.
                Applying = false;
            }
        }
    }

    [ProtoContract]
    public class ReputationSyncMessage
    {
        [ProtoMember(1)] public long IdentityID;
        [ProtoMember(2)] public long FactionID;
        [ProtoMember(3)] public int Reputation;

        public ReputationSyncMessage(long IdentityID, long FactionID, int Reputation)
        {
            this.IdentityID = IdentityID;
            this.FactionID = FactionID;
            this.Reputation = Reputation;
        }

        /// <summary>
        /// The parameterless constructor lets the serializer create an instance before it fills in
        /// the members.
        /// </summary>
        public ReputationSyncMessage() { }
    }
}
