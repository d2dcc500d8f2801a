/*
 * Outbound half of the controller link. PublishChannel frames a message and enqueues it on a
 * shared static queue, and a background task started by the constructor drains that queue into a
 * NetMQ publisher socket connected to the controller. Producers on any thread only touch the
 * concurrent queue; the socket is only used inside the background loop. Dispose sets a static stop
 * flag that ends the loop, after which the socket is disposed with a five-second linger.
 */
using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using NLog;
using NetMQ;
using NetMQ.Sockets;
using Nexus.DataStructures;
using Nexus.Utilities;
using Timer = System.Timers.Timer;
using Nexus.Config;
using System.Security;
using ProtoBuf;

namespace Nexus.PubSub
{
    public sealed class Sockets : IDisposable
    {
        private static readonly Logger Log = LogManager.GetLogger("NexusSockets");
        private static Settings Config => Main.Config;
        /// <summary>
        /// Shared by all publishers and the send loop; no size limit is applied here.
        /// </summary>
        public static ConcurrentQueue<NetMQMessage> MessageQueue = new ConcurrentQueue<NetMQMessage>();

        public static long FromServerID;
        private static int _ThisServerID;
        /// <summary>
        /// Static, so a stop signalled by Dispose reaches whichever loop is running, and the
        /// constructor clears it again for a new instance.
        /// </summary>
        private static bool StopTask = false;
        private static string PubSyncIP;

        public  Sockets(string PubIP, int ThisServerID)
        {
            PubSyncIP= PubIP;
            _ThisServerID = ThisServerID;
            StopTask = false;
            var RunTask = new Task(() => InitilizePublisher());
            // Only runs if the loop faults; the loop has no catch of its own, so one exception
            // ends publishing.
            RunTask.ContinueWith(t => Log.Fatal(t.Exception, "Publisher task failed! Queued messages will not be sent!"), TaskContinuationOptions.OnlyOnFaulted);
            RunTask.Start();
        }

        private void InitilizePublisher()
        {
            // The ">" prefix makes NetMQ connect to the controller address instead of binding it.
            using (var Publisher = new PublisherSocket($">tcp://{PubSyncIP}"))
            {
                Publisher.Options.Linger = TimeSpan.FromSeconds(5);
                // A publisher socket holds at most 1000 pending messages per subscriber and drops
                // anything beyond that.
                Publisher.Options.SendHighWatermark = 1000;
                                    
                while (!StopTask)
                {
                    // Sends one message per pass and only sleeps 10 ms when the queue is empty, so
                    // a backlog is drained back to back.
                    if (!MessageQueue.IsEmpty)
                    {
                        if (MessageQueue.TryDequeue(out var Message))
                        {
                            Publisher.SendMultipartMessage(Message);
                        }
                        else
                        {
                            Log.Fatal("Unable to Dequeue MessageQueue! This will cause sync issues!");
                        }
                    } else
                    {
                        System.Threading.Thread.Sleep(10);
                    }
                }
            }   
        }

        public static void Publish<T>(SubsriptionType.MessageType type, T Data, int ToServer = 0)
        {
            PublishChannel((int)type, Data, ToServer);
        }

        public static void Publish<T>(SubsriptionType.MessageType type, T Data, PacketPriority Priority, int ToServer = 0) => PublishChannel((int)type, Data, ToServer);

        /// <summary>
        /// Builds five frames: a topic string that subscribers filter on, then channel, sender ID,
        /// target ID and the serialized payload. For example, channel 12 sent to server 3 gets
        /// topic "3-12", and ToServer 0 gets "0-12", the broadcast topic every subscribing server
        /// listens to.
        /// </summary>
        public static void PublishChannel<T>(int Channel, T Data, int ToServer = 0)
        {
            try
            {   
                var NetMessage = new NetMQMessage(4);
                var ChannelString = $"{ToServer}-{Channel}";
                NetMessage.Append(ChannelString);
                NetMessage.Append(Channel);
                NetMessage.Append(_ThisServerID);
                NetMessage.Append(ToServer);
                var SerializedData = Utility.Serialize(Data); 
                NetMessage.Append(SerializedData);


                if (Config.DebugMode && Channel != (int)SubsriptionType.MessageType.DebugList) //Remove spam.
                {
                    Log.Warn($"Pushing message on channel {Channel} to serverID: {ToServer}");
                }
                
                // Serialization or config errors are logged and the message is dropped, so a
                // publish call never throws to its caller.
                MessageQueue.Enqueue(NetMessage);
            } catch (Exception e)
            {
                Log.Warn(e);
            }
        }

        /// <summary>
        /// Only signals the loop; the socket is disposed when the loop leaves its using block.
        /// </summary>
        public void Dispose()
        {
            StopTask = true;
        }
    }
}
