/*
 * A protobuf message for faction-chat requests sent to a Discord side. Each request method fills
 * Type and the fields it needs, then publishes the whole instance under DiscordFactionRequest.
 * Fields a method does not set keep their defaults, so one instance should serve one request. Key
 * is not a ProtoMember, so it stays local and is never sent.
 */
using ProtoBuf;

namespace Nexus.Commands
{
    [ProtoContract]
    public class FactionChatMessage
    {
        /// <summary>
        /// Serialized by numeric value, so reordering or inserting entries changes what existing
        /// receivers read.
        /// </summary>
        public enum MessageType
        {
            FactionRequestAdd,
            FactionRequestRemove,
            FactionRequestAuthenticate,
            FactionAddWhitelist,
            FactionRemoveWhitelist,
        }

        [ProtoMember(50)]
        public MessageType Type;

        [ProtoMember(100)] public long FactionID;
        [ProtoMember(101)] public string FactionTag;
        [ProtoMember(200)] public long FounderIdentity;
        [ProtoMember(250)] public ulong DiscordUserID;

        /// <summary>
        /// Without a ProtoMember attribute this value is not serialized; SetKey and IsKey work only
        /// on the local instance.
        /// </summary>
        public int Key;

        void SendMessageToServer()
        {
            // Publishes this same object, so every field set so far, including ones from an
            // earlier call on the instance, goes out.
            PubSub.Sockets.Publish(DataStructures.SubsriptionType.MessageType.DiscordFactionRequest, this);
        }

        public void RequestFactionChatLink(ulong DiscordUserID, long Founder, string FactionTag, long FactionID)
        {
            Type = MessageType.FactionRequestAdd;

            this.DiscordUserID = DiscordUserID;
            this.FounderIdentity = Founder;
            this.FactionTag = FactionTag;
            this.FactionID = FactionID;
            SendMessageToServer();
        }

        /// <summary>
        /// Sends only the type and faction ID; tag, founder and Discord ID stay at whatever they
        /// already held.
        /// </summary>
        public void RemoveFactionLink(long FactionID)
        {
            Type = MessageType.FactionRequestRemove;
            this.FactionID = FactionID;
            SendMessageToServer();
        }

        public void AuthenticateFaction(long FounderIdentityID, string FactionTag, long FactionID)
        {
            Type = MessageType.FactionRequestAuthenticate;
            this.FounderIdentity = FounderIdentityID;
            this.FactionTag = FactionTag;
            this.FactionID = FactionID;
            SendMessageToServer();
        }

        /// <summary>
        /// Fills only the type and tag before publishing.
        /// </summary>
        public void AddWhitelist(string FactionTag, long FactionID)
        {
            Type = MessageType.FactionAddWhitelist;
            this.FactionTag = FactionTag;
            SendMessageToServer();
        }

        public void RemoveWhitelist(string FactionTag)
        
        {
            Type = MessageType.FactionRemoveWhitelist;
            this.FactionTag = FactionTag;
            SendMessageToServer();
        }

        public void SetKey(int Key)
        {
            this.Key = Key;
        }

        /// <summary>
        /// Plain equality against the locally stored key.
        /// </summary>
        public bool IsKey(int Key)
        {
            if (this.Key == Key)
                return true;
            else
                return false;
        }
    }
}
