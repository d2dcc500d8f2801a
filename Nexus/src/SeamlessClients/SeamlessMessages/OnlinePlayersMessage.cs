/*
 * Protobuf payload that SeamlessController.Update60 fills with the known online servers and the
 * sending server's ID before sending it to clients. The field numbers 10 and 12 fix its wire
 * format.
 */
using Nexus;
using Nexus.GridEntities;
using System.Collections.Generic;
using VRage.Game;
using VRageMath;
using static Nexus.DataStructures.SubsriptionType;
using VRage.ObjectBuilders;
using ProtoBuf;
using Sandbox.Game.World;
using NLog;
using Nexus.BoundarySystem;
using Nexus.Sync;

namespace Nexus.SeamlessClients.SeamlessMessages
{
    [ProtoContract]
    public class OnlinePlayersMessage
    {

        [ProtoMember(10)]
        public List<OnlineServer> OnlineServers = new List<OnlineServer>();
        [ProtoMember(12)]
        public int currentServerID;
    }
}
