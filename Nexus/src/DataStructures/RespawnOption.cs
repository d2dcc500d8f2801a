/*
 * Two protobuf-serializable holders: one pairs a grid ID with a block ID, both defaulting to 0,
 * and the other carries a list of cube grid object builders.
 */
using Nexus.BoundarySystem;
using ProtoBuf;
using System.Collections.Generic;
using VRage.Game;
using VRage.Library.Utils;
using VRageMath;
using VRage.Utils;

namespace Nexus.DataStructures
{
    [ProtoContract]
    public class RespawnOption
    {
        [ProtoMember(1)]
        public long RespawnGridID = 0;
        [ProtoMember(2)]
        public long RespawnBlockID = 0;
    }

    [ProtoContract]
    public class ClientGridBuilder
    {
        [ProtoMember(1)]
        public List<MyObjectBuilder_CubeGrid> Grids = new List<MyObjectBuilder_CubeGrid>();
    }
}
