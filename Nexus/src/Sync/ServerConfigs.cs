/*
 * Protobuf-serialized set of per-server feature switches that travels inside a ServerStartMessage.
 * Every boolean flag starts as false, ServerAbbreviation starts as an empty string and
 * WarningDistance starts at 1500. A newly built instance therefore has every feature turned off
 * until the sender sets it.
 */
using System.Collections.Generic;
using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.GridEntities;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using Nexus.SectorSystem;

namespace Nexus.Sync
{
    [ProtoBuf.ProtoContract]
    public class ServerConfigs
    {
        /// <summary>
        /// The default is an empty string rather than null, so string operations on a new instance
        /// need no null check.
        /// </summary>
        [ProtoBuf.ProtoMember(3)]
        public string ServerAbbreviation = "";

        [ProtoBuf.ProtoMember(4)]
        public bool EnableRespawnSync = false;

        [ProtoBuf.ProtoMember(5)]
        public bool EnableSectorAbbreviations = false;

        [ProtoBuf.ProtoMember(6)]
        public bool EnableGPSSync = false;

        [ProtoBuf.ProtoMember(7)]
        public bool EnableToolBarSync = false;

        [ProtoBuf.ProtoMember(8)]
        public bool EnableUnknownSignalSync = false;

        [ProtoBuf.ProtoMember(9)]
        public bool EnableJumpWithCharacters = false;

        [ProtoBuf.ProtoMember(10)]
        public bool EnableAllyChat = false;

        /// <summary>
        /// This has no initializer, so a new instance holds the enum's default value.
        /// </summary>
        [ProtoBuf.ProtoMember(11)]
        public Server.ServerType ServerType;

        [ProtoBuf.ProtoMember(12)]
        public bool AllowInboundNPCTransfers = false;

        [ProtoBuf.ProtoMember(13)]
        public bool AllowOutboundNPCTransfers = false;

        [ProtoBuf.ProtoMember(14)]
        public bool EnableTransferMessages = false;

        [ProtoBuf.ProtoMember(15)]
        public bool ShowPlayerNamesOnTransfer = false;

        [ProtoBuf.ProtoMember(16)]
        public bool IgnoreLobbyTransfers = false;

        [ProtoBuf.ProtoMember(17)]
        public bool EnableSunRotationSync = false;

        [ProtoBuf.ProtoMember(18)]
        public bool EnableRespawnCustomData = false;

        [ProtoBuf.ProtoMember(19)]
        public bool EnableSectorInfoProvider = false;

        [ProtoBuf.ProtoMember(21)]
        public bool EnableChatSync = false;

        /// <summary>
        /// A new instance starts at 1500; that is the value used unless the sender assigns another.
        /// </summary>
        [ProtoBuf.ProtoMember(22)]
        public double WarningDistance = 1500; //This is an override!

        /// <summary>
        /// Byte blobs keyed by name; their contents are opaque to this class. The field starts as
        /// an empty Dictionary, so lookups on a new instance need no null check.
        /// </summary>
        [ProtoBuf.ProtoMember(30)]
        public IDictionary<string, byte[]> ControllerAddonConfgis = new Dictionary<string, byte[]>();
    }
}
