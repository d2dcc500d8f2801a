/*
 * Protobuf messages for the lobby player sync: a list of players, each with Steam ID and name plus
 * the name and ID of the server they were last on.
 */
using ProtoBuf;
using System.Collections.Generic;
using VRage.Serialization;

namespace Nexus.Lobby
{
    [ProtoContract]
    public class LobbySyncMessage
    {
        [ProtoMember(2)]
        public readonly List<PlayerData> Data;

        public LobbySyncMessage(List<PlayerData> AllPlayers)
        {
            Data = AllPlayers;
        }

        public LobbySyncMessage() { }
    }

    [ProtoContract]
    public class PlayerData
    {
        [ProtoMember(2)]
        public readonly ulong SteamID;
        [ProtoMember(3)]
        public readonly string PlayerName;

        [ProtoMember(7)]
        public string LastServerName = "";
        [ProtoMember(8)]
        public int LastServerID = 0;

        /// <summary>
        /// Sets only the ID and the name; LastServerName and LastServerID keep their defaults of an
        /// empty string and 0.
        /// </summary>
        public PlayerData(ulong PlayerID, string Name)
        {
            SteamID = PlayerID;
            PlayerName = Name;
        }
        public PlayerData() { }
    }
}
