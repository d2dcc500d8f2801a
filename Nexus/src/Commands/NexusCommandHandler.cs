using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.PubSub;
using NLog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Security.Permissions;
using System.Text;
using Torch.Commands;
using Torch.API;
using Torch.API.Plugins;
using VRage.Game.ModAPI;
using VRageMath;
using Nexus.Utilities;
using ProtoBuf;
using System.Runtime.CompilerServices;


namespace Nexus.Commands
{
    /// <summary>
    /// Command context that collects replies in _response so they can be posted back instead of
    /// shown in game chat.
    /// </summary>
    public class NexusCommandHandler : CommandContext
    {
        public Action<string, string, string> OnResponse;

        public DiscordAPIMessage Command;

        public bool IsFinished = false;

        // Backing field
        public readonly StringBuilder _response = new StringBuilder();
        public NexusCommandHandler(ITorchBase torch, ITorchPlugin plugin, ulong steamIdSender, string rawArgs = null, List<string> args = null) : base(torch, plugin, steamIdSender, rawArgs, args)
        {
        }

        /// <summary>
        /// Before IsFinished, lines accumulate and are sent once as one message. After it, each
        /// line replaces Command.Message and is published on its own. sender and font are ignored.
        /// </summary>
        public override void Respond(string message, string sender = "Server", string font = "Blue")
        {
            _response.AppendLine(message);

            if (IsFinished)
            {
                Command?.UpdateMessage(message);
                Command?.Push();
            }

        }
    }

    /// <summary>
    /// Field numbers are the wire contract. FactionMessage has no ProtoMember, so it is not
    /// serialized and arrives as false on the other side.
    /// </summary>
    [ProtoContract]
    public class DiscordAPIMessage
    {
        /// <summary>
        /// Channel the message is sent to or came from
        /// </summary>
        [ProtoMember(10)]
        public ulong ChannelID = 0;
        /// <summary>
        /// Message is a response to another message
        /// </summary>
        [ProtoMember(20)]
        public bool IsDiscordResponse = false;
        /// <summary>
        /// Who is sending the Message
        /// </summary>
        [ProtoMember(30)]
        public ulong DiscordAuthor = 0;
        /// <summary>
        /// Wether or not to send the message as an embed
        /// </summary>
        [ProtoMember(40, IsRequired = true)]
        public bool Embeded = true;
        /// <summary>
        /// The title of the embed or the author. 
        /// If <see cref="Embeded"/> is marked true it will automatically format.
        /// </summary>
        [ProtoMember(41)]
        public string Author;
        /// <summary>
        /// The message
        /// </summary>
        [ProtoMember(42)]
        public string Message = "";

        //a custom text in the footer of an embed
        [ProtoMember(43)]
        public string EmbedFooter;
        [ProtoMember(44)]
        public string EmbedHexColor;
        [ProtoMember(45)]
        public bool publish = false;

        public bool FactionMessage = false;

        /// <summary>
        /// Server Command Recieved
        /// </summary>
        public DiscordAPIMessage()
        {
        }

        /// <summary>
        /// Discord Command Recieved
        /// </summary>
        /// <param name="TargetChannel"></param>
        public DiscordAPIMessage(ulong TargetChannel)
        {
            ChannelID = TargetChannel;
        }

        /// <summary>
        /// Builds a chat message to send to a discord channel
        /// </summary>
        public void CreateChatMessage(string Author, string Message, bool FactionMsg = false)
        {
            // Chat messages are sent as plain text, not as an embed.
            Embeded = false;
            IsDiscordResponse = true;
            this.Author = Author;
            this.Message = Message;
            FactionMessage = FactionMsg;
        }

        /// <summary>
        /// Sends a discord embed message to a discord channel
        /// </summary>
        /// <param name="EmbedTitle">Title of the embed message</param>
        /// <param name="EmbedDescription">Description of the embed message</param>
        /// <param name="EmbedHexColor">Hex code color for the vertical colored line to the side</param>
        /// <param name="EmbedFooter">small line of footer to the bottom of the embed message</param>
        public void CreateEmbedMessage(string EmbedTitle, string EmbedDescription, string EmbedFooter, string EmbedHexColor = null)
        {
            Embeded = true;
            IsDiscordResponse = true;
            Author = EmbedTitle;
            Message = EmbedDescription;
            this.EmbedFooter = EmbedFooter;
            this.EmbedHexColor = EmbedHexColor;
        }

        /// <summary>
        /// Marks the DiscordMessage for publishing
        /// </summary>
        /// <param name="val"></param>
        public void publishMessage(bool val = true)
        {
            // Only sets the flag; nothing is sent here.
            publish = val;
        }

        /// <summary>
        /// Updates the message.
        /// </summary>
        /// <param name="Message"></param>
        public void UpdateMessage(string Message)
        {
            this.Message = Message;
        }

        /// <summary>
        /// Publishes this message
        /// </summary>
        public void Push()
        {
            // Always addressed to server 0.
            Sockets.Publish(SubsriptionType.MessageType.DiscordMessage, this, 0);
        }
    }
}
