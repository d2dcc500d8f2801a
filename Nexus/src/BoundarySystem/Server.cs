/*
 * Protobuf contract describing one server in the cluster: its identity and address, chat sync, NPC
 * transfer permissions and Discord settings. The protobuf tags sit on the backing fields. The
 * public wrapper properties send their writes through SetValue from SharedViewModel.
 */
using Nexus.Config;
using Nexus.Entities;

using Nexus.PubSub;
using Nexus.Utilities;



using NLog;
using ProtoBuf;
using VRage.FileSystem;
using VRageMath;
using Sandbox;
using System.Drawing.Printing;
using Sandbox.Game.Entities;

namespace Nexus.BoundarySystem
{
    [ProtoContract()]
    public class Server : SharedViewModel, ServerNet
    {
        [ProtoMember(1)]
        public string Name { get; set; }
        [ProtoMember(2)]
        public int ServerID { get; set; }
        [ProtoMember(3)]
        public string IPAddress { get; set; }
        [ProtoMember(4)]
        public int Port { get; set; }
        /// <summary>
        /// Tags, not field names, identify each value in serialized data, so sender and receiver
        /// must use the same tag for each field.
        /// </summary>
        [ProtoMember(5)]
        private string _ServerAbbreviation = "";
        [ProtoMember(20)]
        private bool _EnableChatSync = true;
        [ProtoMember(6)]
        public ServerType _SelectedServerType = ServerType.SyncedSectored;
        [ProtoMember(7)]
        public bool _AllowInboundNPCTransfers = true;
        [ProtoMember(8)]
        public bool _AllowOutboundNPCTransfers = true;
        [ProtoMember(9)]
        public string _DiscordHexColor = "#9192f8";
        [ProtoMember(10)]
        public string _DiscordCommandIdentitfier = "!";
        [ProtoMember(11)]
        public ulong _DiscordGlobalChannel;
        [ProtoMember(12)]
        public ulong _DiscordAdminChannel;
        /// <summary>
        /// Each property reads its backing field and hands writes to SetValue by ref, so
        /// serialization sees whatever SetValue stores in that field.
        /// </summary>
        public string ServerAbbreviation { get => _ServerAbbreviation; set => SetValue(ref _ServerAbbreviation, value); }
        public bool EnableChatSync { get => _EnableChatSync; set => SetValue(ref _EnableChatSync, value); }
        public ServerType SelectedServerType { get => _SelectedServerType; set => SetValue(ref _SelectedServerType, value); }
        public bool AllowInboundNPCTransfers { get => _AllowInboundNPCTransfers; set => SetValue(ref _AllowInboundNPCTransfers, value); }
        public bool AllowOutboundNPCTransfers { get => _AllowOutboundNPCTransfers; set => SetValue(ref _AllowOutboundNPCTransfers, value); }
        public string DiscordHexColor { get => _DiscordHexColor; set => SetValue(ref _DiscordHexColor, value); }
        public string DiscordCommandIdentitfier { get => _DiscordCommandIdentitfier; set => SetValue(ref _DiscordCommandIdentitfier, value); }
        public ulong DiscordGlobalChannel { get => _DiscordGlobalChannel; set => SetValue(ref _DiscordGlobalChannel, value); }
        public ulong DiscordAdminChannel { get => _DiscordAdminChannel; set => SetValue(ref _DiscordAdminChannel, value); }
        /// <summary>
        /// protobuf-net writes enum members by their underlying value, so inserting or reordering
        /// members changes what a sent or stored number means.
        /// </summary>
        public enum ServerType
        {
            SyncedSectored,
            SyncedNonSectored,
            NonSyncedNonSectored,
            StartSyncedNonSectored
        }
    }
}
