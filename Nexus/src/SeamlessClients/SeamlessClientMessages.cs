using Nexus.Utilities;
using ProtoBuf;
using System;
using VRage.Game;

namespace SeamlessClient
{
    /// <summary>
    /// What the server and the seamless client add-on agree on.
    /// </summary>
    public static class Seamless
    {
        /// <summary>
        /// Mod channel both sides register for seamless messages.
        /// </summary>
        public const ushort SeamlessClientNetId = 2936;
        /// <summary>
        /// Oldest client version the server hands players to.
        /// </summary>
        public static readonly Version SeamlessVersion = new Version(1, 0, 0);
    }
}

namespace SeamlessClient.Messages
{
    public enum ClientMessageType
    {
        RequestHanshake,
        ReceiveServerInfo,
        SendClientInfo
    }

    /// <summary>
    /// Envelope of every message on the seamless channel: its type, the sender's version and the
    /// serialized payload.
    /// </summary>
    [ProtoContract]
    public class ClientMessage
    {
        [ProtoMember(1)] public ClientMessageType MessageType;
        [ProtoMember(2)] public string PluginVersion = "0";
        [ProtoMember(3)] public byte[] MessageData;

        public ClientMessage(ClientMessageType MessageType, Version Version)
        {
            this.MessageType = MessageType;
            PluginVersion = Version.ToString();
        }

        public ClientMessage() { }

        public void SerializeData<T>(T Data) => MessageData = Utility.Serialize(Data);

        public byte[] Serialize() => Utility.Serialize(this);
    }

    /// <summary>
    /// A seamless transfer: where the client goes (game server id and address) and the world
    /// request for the player.
    /// </summary>
    [ProtoContract]
    public class TransferData
    {
        [ProtoMember(1)] public ulong LobbyID;
        [ProtoMember(2)] public string IPAdress;
        [ProtoMember(3)] public string ServerName;
        [ProtoMember(4)] public WorldRequest WorldRequest;

        public TransferData(ulong LobbyID, string IPAdress)
        {
            this.LobbyID = LobbyID;
            this.IPAdress = IPAdress;
        }

        public TransferData() { }
    }

    /// <summary>
    /// Sent by the origin server without WorldData; the destination fills WorldData and sends it
    /// back, and the origin adds the player's GPS entries before passing it to the client.
    /// </summary>
    [ProtoContract]
    public class WorldRequest
    {
        [ProtoMember(1)] public ulong PlayerID;
        [ProtoMember(2)] public long IdentityID;
        [ProtoMember(3)] public string PlayerName;
        [ProtoMember(4)] public byte[] WorldData;
        [ProtoMember(5)] public MyObjectBuilder_Gps GpsCollection;

        public WorldRequest(ulong PlayerID, long IdentityID, string PlayerName)
        {
            this.PlayerID = PlayerID;
            this.IdentityID = IdentityID;
            this.PlayerName = PlayerName;
        }

        public WorldRequest() { }

        public void SerializeWorldData(MyObjectBuilder_World World) => WorldData = Utility.Serialize(World);
    }
}
