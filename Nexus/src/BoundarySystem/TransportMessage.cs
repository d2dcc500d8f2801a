/*
 * Envelope for a transfer: the target server ID, a TransportType and a payload. SerializeMessage
 * fills the payload through Utility.Serialize, and the receiver deserializes it by type.
 */
using System;
using Nexus.Utilities;

namespace Nexus.BoundarySystem
{
    [ProtoBuf.ProtoContract()]
    public class TransportMessage
    {

        [ProtoBuf.ProtoMemberAttribute(2)]
        public int ToServer;
        [ProtoBuf.ProtoMemberAttribute(3)]
        public TransportSystem.TransportType MessageType;

        [ProtoBuf.ProtoMemberAttribute(4)]
        public byte[] Message;


        public TransportMessage(int ToServerID, TransportSystem.TransportType Type) { 
            ToServer= ToServerID;
            MessageType= Type;
        }
        public void SerializeMessage<T>(T Data)
        { 
            Message = Utility.Serialize<T>(Data);
        }
        public TransportMessage() { }
    }
}
