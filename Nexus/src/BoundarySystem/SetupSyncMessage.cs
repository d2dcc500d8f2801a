/*
 * Carries the full sector and server lists in one protobuf message; protobuf-net uses the
 * parameterless constructor when deserializing.
 */
using System.Collections.Generic;

using NLog;
using ProtoBuf;

namespace Nexus.BoundarySystem
{
    [ProtoContract()]
    public class SetupSyncMessage
    {
        [ProtoMember(1)]
        public List<Sector> AllSectors;

        [ProtoMember(2)]
        public List<Server> AllServers;
        public SetupSyncMessage(List<Sector> Sectors, List<Server> Servers)
        {
            AllSectors = Sectors;
            AllServers = Servers;
        }
        public SetupSyncMessage()
        {

        }
    }
}
