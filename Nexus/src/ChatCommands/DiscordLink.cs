/*
 * Handles "d link <code>". The command takes the code a player got elsewhere and publishes it with
 * their Steam ID and display name on pub/sub channel 20100. Console calls are ignored.
 */
using System.Runtime.CompilerServices;
using Nexus.DataStructures;
using Nexus.PubSub;
using NLog;
using ProtoBuf;
using Sandbox.Game.World;
using Torch.Commands;
using Torch.Commands.Permissions;
using VRage.Game.ModAPI;


namespace Nexus.ChatCommands
{
    [Category("d")]
    public class DiscordLink : CommandModule
    {

        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Channel number that receivers of link requests must subscribe to.
        /// </summary>
        const int ChannelID = 20100;

        /// <summary>
        /// Wire format of a link request; the ProtoMember numbers are the tags the receiving side
        /// decodes by.
        /// </summary>
        [ProtoContract]
        public class DiscordLinkMessage
        {
            [ProtoMember(10)]
            public ulong steamID;
            [ProtoMember(20)]
            public string IngameName;
            [ProtoMember(30)]
            public int PassCode;
            /// <summary>
            /// Never set by the link command, so requests from it always carry false.
            /// </summary>
            [ProtoMember(40)]
            public bool GrantScripter = false;
        }

        [Command("link", "Confirm Links your SteamID to your DiscordID")]
        [Permission(MyPromoteLevel.None)]
        public void Link(int link)
        {
            if (Context.Player == null)
                return;

            Context.Respond("Processing Request! Check your discord for confirmation!");

            var Data = new DiscordLinkMessage();
            Data.IngameName = Context.Player.DisplayName;
            Data.steamID = Context.Player.SteamUserId;
            Data.PassCode = link;
            Sockets.PublishChannel(ChannelID, Data);
        }
    }
}
