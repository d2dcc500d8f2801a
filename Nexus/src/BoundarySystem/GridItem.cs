/*
 * Pairs a cube grid's display name with its object builder serialized to bytes, in a protobuf
 * struct that carries both.
 */
namespace Nexus.BoundarySystem
{
    [ProtoBuf.ProtoContract()]
    public struct GridItem
    {
        [ProtoBuf.ProtoMemberAttribute(1)]
        public string GridName;
        [ProtoBuf.ProtoMemberAttribute(2)]
        public byte[] GridObject;
        

        public GridItem(VRage.Game.MyObjectBuilder_CubeGrid Grid)
        {
            GridName= Grid.DisplayName;
            GridObject=  Nexus.Utilities.EntityBase.SerializeOB<VRage.Game.MyObjectBuilder_CubeGrid>(Grid);
        }

    }



}
