/*
 * Fetches a queue of stored sync commands from the controller when the server starts and replays
 * them into the local game. InitilizeCommandQueue returns at once on a non-synced instance.
 * Otherwise it registers ProcessRecievedCommands on the RequestCommandQueue topic and then keeps
 * publishing an empty request while it waits. The first queue that arrives from server 0 clears
 * the shared AllowRequest flag, which ends the request loop. Each entry is then passed, in list
 * order, to the sync class chosen by its message type.
 */
using System.Collections.Generic;
using ServerNetwork.Sync;
using Nexus.Config;
using System.Threading;
using Nexus.Utilities;
using Nexus.PubSub;
using Nexus.DataStructures;
using System;
using NLog;
using ProtoBuf;
using static Nexus.DataStructures.SubsriptionType;

namespace Nexus.Sync
{
    /// <summary>
    /// Protobuf envelope for a command queue, with the list on field 2. A request is sent with a
    /// null list, so it carries no entries.
    /// </summary>
    [ProtoBuf.ProtoContract]
    public class ServerDataQueue
    {
        [ProtoMember(2)]
        public List<ServerDataQueueList> CommandQueue;
        public ServerDataQueue(List<ServerDataQueueList> Queue)
        {
            CommandQueue = Queue;
        }
        /// <summary>
        /// Parameterless constructor that protobuf-net can use when deserializing.
        /// </summary>
        public ServerDataQueue()
        {
        }
    }
    /// <summary>
    /// One queued command: an integer channel, cast to MessageType when replayed, plus an opaque
    /// payload that only the matching sync class reads.
    /// </summary>
    [ProtoBuf.ProtoContract]
    public class ServerDataQueueList
    {
        [ProtoMember(2)]
        public readonly int MessageType = 0;
        [ProtoMember(1)]
        public readonly byte[] Data;
        public ServerDataQueueList(int Channel, byte[] CommandData)
        {
            MessageType = Channel;
            Data = CommandData;
        }
        public ServerDataQueueList() { }
    }
    public static class CommandSync
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        private static Settings Config => Main.Config;

        /// <summary>
        /// Shared between the request loop and the handler. It stays true until a queue has been
        /// accepted, then stops both the loop and any further handling.
        /// </summary>
        private static bool AllowRequest = true;
        private static int MaxRequestLimit = 60;

        public static void InitilizeCommandQueue()
        {
            if (Config.IsSynced == false)
            {
                Log.Warn("This is a non-Synced instance and therefore we are skipping the command queue!");
                return;
            }

            // Subscribing before the first publish means the handler is already in place when the
            // first request goes out.
            SubscriptionRecieved.SubscribeToTopic(MessageType.RequestCommandQueue,
                (e) => ProcessRecievedCommands(e));
            
 

            var Request = new ServerDataQueue(null);
            Int32 ProccessCount = 0;
            while (AllowRequest == true)
            {
                // The check is strictly greater than, so the server is killed after 61 requests.
                // With a 2-second sleep each, that is roughly two minutes without a reply.
                if (ProccessCount > MaxRequestLimit)
                {
                    Main.KillServer();
                    return;
                }

                Log.Warn("Waiting for CommandQueue from Controller!");
                PubSub.Sockets.Publish(MessageType.RequestCommandQueue, Request, 0);
                ProccessCount++;
                // This loop blocks the calling thread until the handler clears AllowRequest or the
                // limit is reached.
                Thread.Sleep(2000);
            }
        }

        private static async void ProcessRecievedCommands(PubSub.Message e)
        {
            try
            {
                // Only a reply from server 0 that arrives while still waiting is used. Later or
                // duplicate replies find AllowRequest false and are dropped.
                if (e.FromServerID == 0 && AllowRequest == true)
                {
                    SubscriptionRecieved.UnSubscribeTopic(MessageType.RequestCommandQueue);
                    var Queue = e.Data.Deserialize<ServerDataQueue>();

                    AllowRequest = false;
                    if (Queue.CommandQueue != null)
                    {
                        watch.Restart();
                        // Entries are walked in list order without dequeuing. Awaiting the player
                        // step keeps each later command from starting before it completes.
                        var Commands = new Queue<ServerDataQueueList>(Queue.CommandQueue);
                        if (Config.DebugMode) Log.Warn("CommandQueue Recieved! Total commands to be applied: " + Commands.Count);
                        foreach (var Command in Commands)
                        {
                            SubsriptionType.MessageType Type = (MessageType)Command.MessageType;
                            if(Config.DebugMode) Log.Info($"CommandQueue: {Type}");
                            switch (Type)
                            {
                                case MessageType.Econ:
                                    EconSync.ApplyMessage(Command.Data);
                                    break;
                                case MessageType.Faction:
                                    FactionSync.ApplyMessage(Command.Data);
                                    break;
                                case MessageType.PlayerID:
                                    await PlayerSync.ApplyMessageAsync(Command.Data);
                                    break;
                                case MessageType.PlayerRole:
                                    RoleSync.ApplyMessage(Command.Data);
                                    break;
                                case MessageType.Progression:
                                    ProgressionSync.ApplyMessage(Command.Data);
                                    break;
                                case MessageType.ReputationSync:
                                    ReputationSync.ApplyMessage(Command.Data);
                                    break;
                                // Message types without a case here are skipped silently.
                                default:
                                    break;
                            }
                        }
                        watch.Stop();
                        if (Config.DebugMode) Log.Warn($"Command queue took {watch.Elapsed} seconds!");
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure while deserializing or applying is logged, and the remaining
                // commands are not applied.
                Log.Warn(ex, $"Failed to proccess command queue!");
                watch.Stop();
            }
        }

        static System.Diagnostics.Stopwatch watch = new System.Diagnostics.Stopwatch();
    }
}
