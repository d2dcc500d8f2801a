/*
 * Inbound half of the controller link. The constructor creates one static SubscriberSocket,
 * StartRecieving registers it with a NetMQPoller, and each received five-frame message becomes a
 * Message passed to the handler registered for its channel. Handlers live in a static dictionary
 * with one entry per channel ID. Each channel is subscribed under two topics: "0-{channel}" for
 * broadcasts and "{ServerID}-{channel}" for this server. Handlers run on the poller's thread, so a
 * slow handler delays later receives, and the constructor must run before StartRecieving or any
 * subscribe call.
 */
using System;
using NetMQ;
using NetMQ.Sockets;
using NLog;
using System.Collections.Generic;
using Nexus.DataStructures;
using Nexus.Utilities;
using Nexus.Config;

namespace Nexus.PubSub
{
    public sealed class SubscriptionRecieved : IDisposable
    {
        static readonly NLog.Logger Log = LogManager.GetLogger("NexusSubscriber");
        private static Settings Configs => Main.Config;
        private static SubscriberSocket Subscriber;

        private static string SubSyncIP;

        #region New version
        /// <summary>
        /// Locked on itself in dispatch, subscribe, unsubscribe and dispose.
        /// </summary>
        private static Dictionary<int, Action<Message>> ActionHandler = new Dictionary<int, Action<Message>>();

        /// <summary>
        /// Created when the class loads and started by StartRecieving; SubscribeToChannel runs its
        /// socket subscription changes on it through Poller.Run.
        /// </summary>
        private static NetMQPoller Poller = new NetMQPoller();

        #endregion
        public SubscriptionRecieved()
        {
            try
            {
                // If the config cannot be read or the address is rejected, the error is only
                // logged and the socket field is left unset.
                SubSyncIP = Configs.ControllerIP + ":" + Configs.SubscriberPort;
                Subscriber = new SubscriberSocket($">tcp://{SubSyncIP}");
                Subscriber.Options.Linger = TimeSpan.FromSeconds(5);
                Subscriber.Options.ReceiveHighWatermark = 1000;
            }
            catch (Exception E)
            {
                Log.Fatal($"Error binding Nexus Socket Endpoint! Is this an invalidIP: {SubSyncIP} \n {E}");
            }
        }

        public static void StartRecieving()
        {
            Log.Warn("Subscriber socket is Initilizing!");
            Subscriber.ReceiveReady += Subscriber_ReceiveReady;
            Poller.Add(Subscriber);
            Poller.RunAsync();
        }

        private static void Subscriber_ReceiveReady(object sender, NetMQSocketEventArgs e)
        {
            // The 4 is only an initial frame capacity; OnRecieve reads five frames.
            NetMQMessage MultipartMessage = e.Socket.ReceiveMultipartMessage(4);
            Message message = OnRecieve(MultipartMessage);

            if (message != null)
            {
                Action<Message> Handler;
                bool Found;
                // The lock covers only the lookup, so other threads are not blocked while a
                // handler runs, and a handler can change subscriptions itself.
                lock (ActionHandler)
                    Found = ActionHandler.TryGetValue(message.TopicType, out Handler);
                // Messages on channels with no registered handler are dropped without logging.
                if (Found)
                {
                    try
                    {
                        // High-frequency sync channels are left out of debug logging.
                        if (Configs.DebugMode && message.TopicType != (int)SubsriptionType.MessageType.DebugList && message.TopicType != (int)SubsriptionType.MessageType.LobbyOnlinePlayerSync
                            && message.TopicType != (int)SubsriptionType.MessageType.OnlineServerSync && message.TopicType != (int)SubsriptionType.MessageType.SunRotationSync)
                            Log.Info($"Recieved Data from {message.FromServerID} on channel {message.TopicType}. TargetServer: {message.ToServerID}");

                        // Handler exceptions are caught and logged so the poller keeps receiving.
                        Handler(message);
                    }
                    catch (Exception E)
                    {
                        Log.Fatal(E, $"System detected a error on topic: {message.TopicType} FromServer: {message.FromServerID}");
                    }
                }
            }
            
        }

        /// <summary>
        /// The poller is disposed before the socket is closed, so the socket is no longer being
        /// polled when it closes.
        /// </summary>
        public void Dispose()
        {
            lock(Poller)
            Poller.Dispose();

            lock(ActionHandler)
            ActionHandler.Clear();

            lock (Subscriber)
            Subscriber.Close();
        }

        /// <summary>
        /// Frame order matches PublishChannel: topic, channel, sender, target, payload. Dispatch
        /// goes by the channel in frame 1; frame 0 only serves as the subscription filter.
        /// </summary>
        private static Message OnRecieve(NetMQMessage Message)
        {
            string message = Message[0].ConvertToString();
            int channel = Message[1].ConvertToInt32(); //Redundant? Already part of 0
            int FromServer = Message[2].ConvertToInt32();
            int ToServer = Message[3].ConvertToInt32();
            var serializedData = Message[4].ToByteArray();

            return new Message(channel, ToServer, serializedData, FromServer);
        }

        //Just for syntax sugar really.
        public static void SubscribeToTopic(SubsriptionType.MessageType Type, Action<Message> Callback)
        {
            SubscribeToChannel((int)Type, Callback);
        }

        /// <summary>
        /// Each channel keeps its first handler; a second claim is logged and ignored. On success
        /// it subscribes to both the broadcast and this server's topic, e.g. channel 12 on server 3
        /// gives "0-12" and "3-12".
        /// </summary>
        public static void SubscribeToChannel(int Channel, Action<Message> Callback)
        {
            lock (ActionHandler)
            if (ActionHandler.ContainsKey(Channel))
            {
                Log.Fatal($"ChannelID {Channel} has already been claimed! Please use a different channelID!");
            }
            else
            {
                ActionHandler.Add(Channel, Callback);

                var GlobalChannelString = $"0-{Channel}";
                var ServerChannelString = $"{Configs.ServerID}-{Channel}";

                if (Configs.DebugMode)
                {
                    Log.Info("Subscribing to Channel " + GlobalChannelString);
                    Log.Info("Subscribing to Channel " + ServerChannelString);
                }

                // Runs the Subscribe calls on the poller's thread, where the socket is otherwise
                // used.
                Poller.Run(() =>
                {
                    Subscriber.Subscribe(GlobalChannelString);
                    Subscriber.Subscribe(ServerChannelString);
                });
            }
        }

        public static void UnSubscribeTopic(SubsriptionType.MessageType Type)
        {
            UnSubscribeChannel((int)Type);
        }

        /// <summary>
        /// The handler and the socket subscriptions are removed here.
        /// </summary>
        public static void UnSubscribeChannel(int Channel)
        {
            // Removing a channel that has no handler is only logged; otherwise the handler and
            // both topics are dropped.
            lock (ActionHandler)
            if (!ActionHandler.ContainsKey(Channel))
            {
                Log.Fatal($"This channelID {Channel} has already been removed or wasnt initilized!");
            }
            else
            {
                var GlobalChannelString = $"0-{Channel}";
                var ServerChannelString = $"{Configs.ServerID}-{Channel}";

                ActionHandler.Remove(Channel);
                Subscriber.Unsubscribe(GlobalChannelString);
                Subscriber.Unsubscribe(ServerChannelString);
            }
        }

        /// <summary>
        /// Drops only socket topics and keeps every handler, so the skipped channels keep receiving
        /// while all others stop. Because their handlers remain registered, SubscribeToChannel
        /// would refuse those channels as already claimed.
        /// </summary>
        public static void UnSubscribeAllTopics()
        {
            foreach(var item in ActionHandler)
            {
                if (item.Key == (int)SubsriptionType.MessageType.LobbySpawnPad || item.Key == (int)SubsriptionType.MessageType.OnlineServerSync || item.Key == (int)SubsriptionType.MessageType.DebugList || item.Key == (int)SubsriptionType.MessageType.PlanetSync)
                {
                    //dont unsub these.
                }
                else
                {
                    Subscriber.Unsubscribe($"0-{item.Key}");
                    Subscriber.Unsubscribe($"{Configs.ServerID}-{item.Key}");
                }
            }
            Log.Info("Cleared All Channel Subscribers!");
        }
    }

    /// <summary>
    /// Immutable envelope for one received message. Data is the payload bytes as serialized by the
    /// sender, left for each handler to deserialize.
    /// </summary>
    public class Message
    {
        public readonly int TopicType;
        public readonly int FromServerID;
        public readonly byte[] Data;
        public readonly int ToServerID;

        public Message(int type, int ToServer, byte[] SerializedData, int FromServer)
        {
            TopicType = type;
            FromServerID = FromServer;
            Data = SerializedData;
            ToServerID = ToServer;
        }
    }
}
