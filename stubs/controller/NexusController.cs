// Stand-in for the Nexus controller: binds the two NetMQ endpoints the plug-in connects to,
// re-publishes every server's messages, answers server start (10090) and command-queue (10100)
// requests from its config, keeps the latest world save, queues synced changes for servers that
// are not ready, and sends commands (10280) and log requests (10310) to servers.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using NetMQ;
using NetMQ.Sockets;

namespace Nexus.Controller
{
    public sealed class NexusController : IDisposable
    {
        public const int CheckpointUpdate = 10090, RequestCommandQueue = 10100, OnlineServerSync = 10210, DiscordMessage = 10280, LogRequest = 10310;
        /// <summary>PlayerID, Faction, Econ, Progression, PlayerRole, ReputationSync: the types a command queue carries.</summary>
        public static readonly int[] SyncedChannels = { 10010, 10020, 10050, 10060, 10070, 10270 };
        public static readonly TimeSpan OfflineAfter = TimeSpan.FromSeconds(10);

        public ControllerConfig Config { get; }
        public Action<string> Output = Console.WriteLine;
        /// <summary>Every message a server sends: channel, sender, target, payload (raised on the poller thread).</summary>
        public event Action<int, int, int, byte[]> Received;
        /// <summary>The latest world save a server sent, Deflate-compressed as it came.</summary>
        public byte[] MasterSave { get; private set; }

        private PublisherSocket Publisher;
        private SubscriberSocket Subscriber;
        private NetMQQueue<NetMQMessage> Outgoing;
        private NetMQTimer Timer;
        private NetMQPoller Poller;
        private readonly Dictionary<int, DateTime> LastHeard = new Dictionary<int, DateTime>();
        private readonly HashSet<int> Ready = new HashSet<int>();
        private readonly Dictionary<int, List<ServerDataQueueList>> Pending = new Dictionary<int, List<ServerDataQueueList>>();

        public NexusController(ControllerConfig Config)
        {
            this.Config = Config;
        }

        public void Start()
        {
            Publisher = new PublisherSocket();
            Publisher.Bind($"tcp://*:{Config.SubscriberPort}");
            Subscriber = new SubscriberSocket();
            Subscriber.Bind($"tcp://*:{Config.PublisherPort}");
            Subscriber.Subscribe(string.Empty);
            Subscriber.ReceiveReady += (s, e) => Receive(e.Socket.ReceiveMultipartMessage());
            Outgoing = new NetMQQueue<NetMQMessage>();
            Outgoing.ReceiveReady += (s, e) =>
            {
                while (e.Queue.TryDequeue(out var Message, TimeSpan.Zero))
                    Publisher.SendMultipartMessage(Message);
            };
            Timer = new NetMQTimer(1000);
            Timer.Elapsed += (s, e) => EverySecond();
            Poller = new NetMQPoller { Subscriber, Outgoing, Timer };
            Poller.RunAsync();
        }

        /// <summary>Frames as the plug-in's Sockets.PublishChannel writes them: topic, channel, sender, target, payload.</summary>
        public void Send<T>(int Channel, T Data, int ToServer, int FromServer = 0)
        {
            var Message = new NetMQMessage(5);
            Message.Append($"{ToServer}-{Channel}");
            Message.Append(Channel);
            Message.Append(FromServer);
            Message.Append(ToServer);
            using (var Stream = new MemoryStream())
            {
                ProtoBuf.Serializer.Serialize(Stream, Data);
                Message.Append(Stream.ToArray());
            }
            Outgoing.Enqueue(Message);
        }

        /// <summary>Runs a chat command on a server; the server's command identifier ("!") may lead.</summary>
        public void SendCommand(int ToServer, string Command)
        {
            var Server = Config.Servers.FirstOrDefault(x => x.ServerID == ToServer);
            var Identifier = Server?.DiscordCommandIdentitfier;
            if (!string.IsNullOrEmpty(Identifier) && Command.StartsWith(Identifier))
                Command = Command.Substring(Identifier.Length);
            Send(DiscordMessage, new DiscordAPIMessage { Message = Command, ChannelID = Server?.DiscordAdminChannel ?? 0 }, ToServer);
        }

        public void RequestLog(int ToServer, string TargetLog, string Date)
        {
            Send(LogRequest, new LogBuilder { ServerID = ToServer, TargetLog = TargetLog, LogDate = Date, RequestingLog = true }, ToServer);
        }

        private static T Read<T>(byte[] Data)
        {
            using (var Stream = new MemoryStream(Data))
                return ProtoBuf.Serializer.Deserialize<T>(Stream);
        }

        private void Receive(NetMQMessage Message)
        {
            if (Message.FrameCount < 5)
                return;
            int Channel = Message[1].ConvertToInt32();
            int From = Message[2].ConvertToInt32();
            int To = Message[3].ConvertToInt32();
            byte[] Data = Message[4].ToByteArray();
            if (From != 0)
                LastHeard[From] = DateTime.UtcNow;

            // Every server hears every server; each plug-in filters by topic and sender.
            Publisher.SendMultipartMessage(Message);
            try
            {
                Handle(Channel, From, To, Data);
            }
            catch (Exception e)
            {
                Output($"Could not handle channel {Channel} from server {From}: {e.Message}");
            }
            Received?.Invoke(Channel, From, To, Data);
        }

        private void Handle(int Channel, int From, int To, byte[] Data)
        {
            if (SyncedChannels.Contains(Channel))
            {
                // Servers that are not ready (starting or offline) get the change in their queue.
                foreach (var Server in Config.Servers.Where(x => x.ServerID != From && !Ready.Contains(x.ServerID)))
                {
                    if (!Pending.TryGetValue(Server.ServerID, out var Queue))
                        Pending[Server.ServerID] = Queue = new List<ServerDataQueueList>();
                    Queue.Add(new ServerDataQueueList { MessageType = Channel, Data = Data });
                }
                return;
            }
            if (To != 0 && To != -1)
                return;

            switch (Channel)
            {
                case CheckpointUpdate:
                    var Start = Read<ServerStartMessage>(Data);
                    if (Start.SendingData)
                    {
                        MasterSave = Start.Data;
                        Output($"Server {From} sent its world save ({Start.Data?.Length ?? 0} bytes compressed).");
                    }
                    else
                        AnswerStart(From);
                    break;
                case RequestCommandQueue:
                    if (!Pending.TryGetValue(From, out var Commands))
                        Commands = new List<ServerDataQueueList>();
                    Pending.Remove(From);
                    Ready.Add(From);
                    Send(RequestCommandQueue, new ServerDataQueue { CommandQueue = Commands }, From);
                    Output($"Server {From} is ready; sent {Commands.Count} queued commands.");
                    break;
                case DiscordMessage:
                    var Reply = Read<DiscordAPIMessage>(Data);
                    Output($"[{From}] {Reply.Author}: {Reply.Message}");
                    break;
                case LogRequest:
                    var Log = Read<LogBuilder>(Data);
                    if (!Log.RequestingLog)
                        Output($"[{From}] log {Log.FileName}: {(Log.LogFile == null ? Log.Reply : $"{Log.LogFile.Length} bytes")}");
                    break;
            }
        }

        private void AnswerStart(int From)
        {
            Ready.Remove(From);
            var Server = Config.Servers.FirstOrDefault(x => x.ServerID == From);
            if (Server == null)
            {
                Output($"Server {From} asked to start but is not in the controller's config.");
                return;
            }
            bool SendSave = MasterSave != null && Server.SelectedServerType != ServerType.NonSyncedNonSectored;
            Send(CheckpointUpdate, new ServerStartMessage
            {
                SendingData = SendSave,
                Data = SendSave ? MasterSave : null,
                Config = Config.ConfigsFor(Server),
                AllSectors = Config.Sectors,
                AllServers = Config.Servers,
                ControllerVersion = Config.ControllerVersion
            }, From);
            Output($"Server {From} ({Server.Name}) is starting as {Server.SelectedServerType}; sent {Config.Sectors.Count} sectors, {Config.Servers.Count} servers{(SendSave ? " and the world save" : "")}.");
        }

        /// <summary>
        /// Drops servers gone silent from the ready set, and reports the online players the config
        /// lists for servers that are not connected themselves.
        /// </summary>
        private void EverySecond()
        {
            foreach (var Silent in LastHeard.Where(x => DateTime.UtcNow - x.Value > OfflineAfter).Select(x => x.Key).ToList())
            {
                LastHeard.Remove(Silent);
                Ready.Remove(Silent);
            }
            foreach (var Server in Config.Servers.Where(x => x.OnlinePlayers.Count > 0 && !LastHeard.ContainsKey(x.ServerID)))
            {
                var Players = Server.OnlinePlayers.Select(x => new OnlinePlayer { SteamID = x.SteamID, PlayerName = x.PlayerName, IdentityID = x.IdentityID, OnServer = Server.ServerID }).ToList();
                Send(OnlineServerSync, new OnlineServer { ServerID = Server.ServerID, ServerName = Server.Name, Players = Players }, 0);
            }
        }

        public void Dispose()
        {
            Poller?.Dispose();
            Publisher?.Dispose();
            Subscriber?.Dispose();
            Outgoing?.Dispose();
        }
    }
}
