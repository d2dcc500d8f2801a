using System;
using System.Linq;
using System.Text;
using NetMQ;
using Nexus;
using Nexus.Commands;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Sync;
using Nexus.Utilities;
using Xunit;

namespace Plugin.Tests
{
    public class MessageTests
    {
        [Fact]
        public void ServerStartMessage_CompressesSavesAndReadsThemBack()
        {
            // A short fragment repeated 200 times compresses very well, which is what makes the
            // under-a-tenth bound at the next assertion hold.
            var save = Encoding.UTF8.GetBytes(string.Concat(Enumerable.Repeat("<MyObjectBuilder_Checkpoint/>", 200)));
            var message = new ServerStartMessage { Data = ServerStartMessage.Compress(save) };
            Assert.True(message.Data.Length < save.Length / 10);

            // Compress and decompress are checked across a serialize and deserialize round trip,
            // not just in memory.
            var copy = Utility.Deserialize<ServerStartMessage>(Utility.Serialize(message));
            Assert.True(copy.TryGetCompressedData(out var back));
            Assert.Equal(save, back);

            // A message with no Data counts as success and yields null, unlike corrupt data.
            Assert.True(new ServerStartMessage().TryGetCompressedData(out var none));
            Assert.Null(none);
            // Five arbitrary bytes are not a valid compressed stream, so the read reports failure
            // instead of throwing.
            Assert.False(new ServerStartMessage { Data = new byte[] { 1, 2, 3, 4, 5 } }.TryGetCompressedData(out _));
        }

        /// <summary>
        /// "2.5.05" passes while "2.5.4" fails, so the parts are compared as numbers (05 as 5), not
        /// as text; compared as text, "2.5.05" would sort below "2.5.4".
        /// </summary>
        [Theory]
        [InlineData("2.5.05", true)]
        [InlineData("2.5.10", true)]
        [InlineData("2.5.4", false)]
        [InlineData("", false)]
        [InlineData(null, false)]
        public void ServerStartMessage_ChecksTheMinimumControllerVersion(string version, bool passes)
        {
            Assert.Equal(passes, new ServerStartMessage { ControllerVersion = version }.CheckMinimumControllerVersion());
        }

        /// <summary>Flags whose default is true still arrive false: a player out of a seat, a plain chat line to Discord.</summary>
        [Fact]
        public void Wire_KeepsFalseFlagsThatDefaultToTrue()
        {
            Assert.False(Utility.Deserialize<PlayerItem>(Utility.Serialize(new PlayerItem { IsInSeat = false })).IsInSeat);
            var chat = new DiscordAPIMessage();
            chat.CreateChatMessage("Vega", "hello");
            Assert.False(Utility.Deserialize<DiscordAPIMessage>(Utility.Serialize(chat)).Embeded);
        }

        /// <summary>The plug-in receives "&lt;to&gt;-&lt;channel&gt;" topics from the controller and publishes five frames.</summary>
        [Fact]
        public void Sockets_AndSubscriber_FrameMessagesAsTheControllerExpects()
        {
            TestHost.Network();
            int id = Main.Config.ServerID;
            Message received = null;
            // The callback runs on the receiving side and gets the decoded Message for channel
            // 10280.
            SubscriptionRecieved.SubscribeToChannel(10280, m => received = m);
            // From 0 and to this server's ID: the controller's frames are resent until the
            // subscriber has joined and the callback has fired.
            Assert.True(TestHost.SendUntil(id, 10280, 0, new byte[] { 7, 8 }, () => received != null));
            // TopicType, FromServerID and ToServerID come from frames 1 to 3 of the controller's
            // message.
            Assert.Equal(new[] { 10280, 0, id }, new[] { received.TopicType, received.FromServerID, received.ToServerID });
            Assert.Equal(new byte[] { 7, 8 }, received.Data);

            // A channel given up and claimed again hears the controller again.
            SubscriptionRecieved.UnSubscribeChannel(10280);
            Message again = null;
            SubscriptionRecieved.SubscribeToChannel(10280, m => again = m);
            Assert.True(TestHost.SendUntil(id, 10280, 0, new byte[] { 9 }, () => again != null));

            // The third argument is the target server, so the topic becomes "4-10110". The from
            // frame is filled with this server's own ID.
            Sockets.PublishChannel(10110, "hello", 4);
            var sent = TestHost.Receive("4-10110");
            Assert.NotNull(sent);
            Assert.Equal(new[] { 10110, id, 4 }, new[] { sent[1].ConvertToInt32(), sent[2].ConvertToInt32(), sent[3].ConvertToInt32() });
            // The payload frame holds the object serialized with Utility.Serialize, so a string
            // round-trips through Deserialize<string>.
            Assert.Equal("hello", Utility.Deserialize<string>(sent[4].ToByteArray()));
        }
    }
}
