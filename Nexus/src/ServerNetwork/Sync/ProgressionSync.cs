/*
 * Mirrors research progress across servers. Hooks on three MySessionComponentResearch methods
 * (unlock, share and reset) publish a ProgressionSyncMessage on the Progression topic when the
 * cluster is synced. A server receiving one reads the payload named by MessageType and raises the
 * same game method with the received arguments through RaiseStaticEvent. IgnoreAll is set during
 * that call so the hooks do not publish the replayed change again.
 */
using System;
using System.IO.Compression;
using System.Reflection;
using ProtoBuf;
using Nexus.Utilities;
using Nexus.PubSub;
using Nexus.DataStructures;

using NLog;
using VRageMath;
using VRage.Network;
using Sandbox.Game.SessionComponents;
using VRage.ObjectBuilders;

namespace ServerNetwork.Sync
{
    public class ProgressionSync : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// True only while ApplyMessage runs. Every hook returns early while it is set.
        /// </summary>
        private static bool IgnoreAll = false;

        public override void ServerInitilized()
        {
            SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.Progression, Sub_MessageRecievedEvent);
            base.ServerInitilized();
        }

        /// <summary>
        /// Deserializes the message and replays it through the MethodInfo stored for its type. A
        /// MessageType value not listed does nothing.
        /// </summary>
        public static void ApplyMessage(byte[] Message)
        {
            ProgressionSyncMessage m = Utility.Deserialize<ProgressionSyncMessage>(Message);
            // Reset in the finally block, so a handler that throws does not turn off later
            // progression publishing on this server.
            IgnoreAll = true;
            try
            {
                Log.Warn($"Progression Update!");

                switch (m.MessageType)
                {
                    case ProgressionSyncMessage.MType.ProgressionSucces:
                        ResearchUpdated ProgressionSucces = m.ResearchUpdated;
                        ProgressionSucces.InvokeMethod(UnlockResearch);
                        break;
                    case ProgressionSyncMessage.MType.ShareResearch:
                        ResearchShared ShareResearch = m.ResearchShared;
                        ShareResearch.InvokeMethod(ShareReseach);
                        break;

                    case ProgressionSyncMessage.MType.ResetResearch:
                        ResetResearch ResetResearch = m.ResetReseach;
                        ResetResearch.InvokeMethod(ResetResearchMethod);
                        break;
                }
            }
            finally
            {
                IgnoreAll = false;
            }
        }

        /// <summary>
        /// Messages published by this server itself are dropped by ServerID. Any exception is
        /// logged as a warning instead of propagating.
        /// </summary>
        private static void Sub_MessageRecievedEvent(Message Message)
        {
            try
            {
                if (Message.FromServerID == ComponentBase.ServerID) { return; }
                ApplyMessage(Message.Data);
            }
            catch (Exception ex)
            {
                Log.Warn(ex);
            }
        }

        #region Patches
        private static MethodInfo UnlockResearch;
        private static MethodInfo ShareReseach;
        private static MethodInfo ResetResearchMethod;
        #endregion

        /// <summary>
        /// Each PrePatch call returns the game method's MethodInfo, which ApplyMessage later
        /// raises. The hook names are the static methods below.
        /// </summary>
        public override void PatchCompenents()
        {
            UnlockResearch = Patcher.PrePatch<MySessionComponentResearch>("UnlockResearchSuccess", new Type[] { typeof(long), typeof(SerializableDefinitionId), typeof(long) }, "ResearchSuccess");
            ShareReseach = Patcher.PrePatch<MySessionComponentResearch>("ShareResearch", new Type[] { typeof(long), typeof(long) }, "ShareResearch");
            ResetResearchMethod = Patcher.PrePatch<MySessionComponentResearch>("ResetResearchSync", new Type[] { typeof(long) }, "ResetResearchSync");

            base.PatchCompenents();
        }

        /// <summary>
        /// Packs the unlock arguments in the order of the hooked UnlockResearchSuccess (identity,
        /// definition, unlocker) and publishes them.
        /// </summary>
        static void ResearchSuccess(long identityId, SerializableDefinitionId id, long unlockerId)
        {
            if (IgnoreAll || !ComponentBase.IsSynced) { return; }

            ResearchUpdated lResearchUpdated = new ResearchUpdated(identityId, id, unlockerId);
            ProgressionSyncMessage lMessage = new ProgressionSyncMessage(ProgressionSyncMessage.MType.ProgressionSucces, lResearchUpdated);

            Sockets.Publish(SubsriptionType.MessageType.Progression, lMessage);
        }

        /// <summary>
        /// The argument order, receiver first and then sharer, matches ShareResearch and is kept by
        /// ResearchShared.
        /// </summary>
        static void ShareResearch(long toIdentity, long fromIdentityId)
        {
            if (IgnoreAll || !ComponentBase.IsSynced) { return; }

            ResearchShared lResearchShared = new ResearchShared(toIdentity, fromIdentityId);
            ProgressionSyncMessage lMessage = new ProgressionSyncMessage(ProgressionSyncMessage.MType.ShareResearch, lResearchShared);

            Sockets.Publish(SubsriptionType.MessageType.Progression, lMessage);
        }

        static void ResetResearchSync(long identityId)
        {
            if (IgnoreAll || !ComponentBase.IsSynced) { return; }

            ResetResearch lResetMessage = new ResetResearch(identityId);
            ProgressionSyncMessage lMessage = new ProgressionSyncMessage(ProgressionSyncMessage.MType.ResetResearch, lResetMessage);

            Sockets.Publish(SubsriptionType.MessageType.Progression, lMessage);
        }

        [ProtoContract]
        class ProgressionSyncMessage
        {

            [ProtoMember(11)]
            public readonly ResearchUpdated ResearchUpdated;

            [ProtoMember(12)]
            public readonly ResearchShared ResearchShared;

            [ProtoMember(13)]
            public readonly ResetResearch ResetReseach;

            [ProtoMember(10)]
            public MType MessageType {get; set;}

            /// <summary>
            /// Enum values travel as numbers, so reordering or inserting members changes what other
            /// servers read.
            /// </summary>
            public enum MType
            {
                ProgressionSucces,
                ShareResearch,
                ResetResearch
            }

            public ProgressionSyncMessage()
            {

            }

            /// <summary>
            /// Fills the one payload field matching the runtime type of DataObject. Any other
            /// object leaves all three payloads null, and the receiving side then calls
            /// InvokeMethod on a null payload.
            /// </summary>
            public ProgressionSyncMessage(MType type, object DataObject)
            {
                MessageType = type;
                
                if(DataObject is ResearchUpdated)
                {

                    ResearchUpdated = DataObject as ResearchUpdated;
                }
                else if (DataObject is ResearchShared)
                {

                    ResearchShared = DataObject as ResearchShared;
                }
                else if (DataObject is ResetResearch)
                {
                    ResetReseach = DataObject as ResetResearch;
                }
            }
        }

        [ProtoContract]
        class ResearchUpdated
        {
            [ProtoMember(10)]
            public readonly long IdentityID;

            [ProtoMember(20)]
            public readonly SerializableDefinitionId DefinitionID;

            [ProtoMember(30)]
            public readonly long UnlockerID;

            public ResearchUpdated(long identityId, SerializableDefinitionId id, long unlockerId)
            {
                IdentityID = identityId;
                DefinitionID = id;
                UnlockerID = unlockerId;
            }

            public ResearchUpdated()
            {

            }

            /// <summary>
            /// Raises the game method with the three stored values in the order that
            /// UnlockResearchSuccess declares.
            /// </summary>
            public void InvokeMethod(MethodInfo method)
            {
                method.RaiseStaticEvent(IdentityID, DefinitionID, UnlockerID);
            }
        }

        [ProtoContract]
        class ResearchShared
        {
            [ProtoMember(10)]
            public readonly long ToIdentitiy; //This is the identity that the reseaches are going to

            [ProtoMember(20)]
            public readonly long FromIdentityId; //This is the identity that is sharing the reseaches

            public ResearchShared(long toIdentity, long fromIdentityId)
            {
                ToIdentitiy = toIdentity;
                FromIdentityId = fromIdentityId;
            }

            public ResearchShared()
            {

            }

            public void InvokeMethod(MethodInfo method)
            {
                // Passes the receiver then the sharer, matching the hooked ShareResearch(long,
                // long).
                method.RaiseStaticEvent(ToIdentitiy, FromIdentityId);
            }
        }

        [ProtoContract]
        class ResetResearch
        {
            [ProtoMember(20)]
            public readonly long IdentityId;

            public ResetResearch(long Identity)
            {
                IdentityId = Identity;
            }

            public ResetResearch()
            {

            }

            public void InvokeMethod( MethodInfo method)
            {
                // Raises ResetResearchSync for the single stored identity.
                method.RaiseStaticEvent(IdentityId);
            }
        }

    }
}
