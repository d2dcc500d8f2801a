/*
 * Protobuf contract for a server's network identity. Members 1–5 fix the wire layout, so
 * renumbering them breaks serialized data.
 */
using ProtoBuf;

namespace Nexus.BoundarySystem
{
    [ProtoContract]
    public interface ServerNet
    {
        [ProtoMember(1)] string Name { get; set; }
        [ProtoMember(2)] int ServerID { get; set; }
        [ProtoMember(3)] string IPAddress { get; set; }
        [ProtoMember(4)] int Port { get; set; }
        [ProtoMember(5)] Server.ServerType SelectedServerType { get; }
    }
}
