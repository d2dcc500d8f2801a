using ProtoBuf;
using System.Collections.Generic;

namespace Nexus.DataStructures
{
    /// <summary>
    /// Message to one player's client mod on mod channel 2935: grids to show them (respawn ships)
    /// or the order to clear the grids shown before.
    /// </summary>
    [ProtoContract]
    public class ServerMessage
    {
        [ProtoMember(1)] public ulong SteamID;
        [ProtoMember(2)] public string Message = "";
        [ProtoMember(3)] public List<ClientGridBuilder> GridBuilders = new List<ClientGridBuilder>();
        [ProtoMember(4)] public bool ClearRenderedGrids = false;

        public ServerMessage(ulong SteamID, string Message)
        {
            this.SteamID = SteamID;
            this.Message = Message;
        }

        public ServerMessage() { }
    }
}
