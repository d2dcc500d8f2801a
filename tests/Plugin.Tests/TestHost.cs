using System;
using System.Collections.Generic;
using System.IO;
using Nexus;
using Nexus.BoundarySystem;
using Nexus.Config;
using NLog.Config;
using NLog.Targets;
using NLog.Targets.Wrappers;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using NetMQ;
using NetMQ.Sockets;
using Nexus.PubSub;
using Nexus.Utilities;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace Plugin.Tests
{
    /// <summary>Plays the host's part the plug-in's statics need: a config, a session and multiplayer.</summary>
    static class TestHost
    {
        public static readonly string Dir = Path.Combine(Path.GetTempPath(), "nexus-plugin-tests-" + Guid.NewGuid().ToString("N"));

        public static Settings Init()
        {
            if (Main._config == null)
            {
                Directory.CreateDirectory(Dir);
                // Torch's log targets, which LogCommands looks up by name.
                var logs = new LoggingConfiguration();
                logs.AddTarget(new AsyncTargetWrapper("main", new FileTarget("torch") { FileName = Path.Combine(Dir, "Logs", "Torch.log") }));
                logs.AddTarget(new AsyncTargetWrapper("keen", new FileTarget("keen") { FileName = Path.Combine(Dir, "Logs", "Keen.log") }));
                NLog.LogManager.Configuration = logs;
                Main._config = SharedPersistent<Settings>.Load(Path.Combine(Dir, "NexusSync.cfg"), true);
                MySession.Static = new MySession();
                MyMultiplayer.Static = new MyDedicatedServer();
                MyAPIGateway.Multiplayer = new MyMultiplayerApi();
            }
            return Main.Config;
        }

        static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        /// <summary>The controller's end: it binds, the plug-in's subscriber and publisher connect (started once).</summary>
        public static PublisherSocket ControllerPub;
        public static SubscriberSocket ControllerSub;

        public static void Network()
        {
            var config = Init();
            if (ControllerPub != null) return;
            config.ControllerIP = "127.0.0.1";
            config.SubscriberPort = FreePort().ToString();
            config.PublisherPort = FreePort().ToString();
            ControllerPub = new PublisherSocket("@tcp://127.0.0.1:" + config.SubscriberPort);
            ControllerSub = new SubscriberSocket("@tcp://127.0.0.1:" + config.PublisherPort);
            ControllerSub.SubscribeToAnyTopic();
            new SubscriptionRecieved();
            new Sockets($"{config.ControllerIP}:{config.PublisherPort}", config.ServerID);
            SubscriptionRecieved.StartRecieving();
            // A publisher drops what it sends before its connection is up: wait for a first message to arrive.
            for (int i = 0; i < 50; i++)
            {
                Sockets.PublishChannel(10330, "ping", 0);
                if (Receive("0-10330", 0) != null || Receive("0-10330", 1) != null) break;
            }
        }

        /// <summary>Sends the controller frames until done() holds (a NetMQ subscriber drops what arrives before it has joined).</summary>
        public static bool SendUntil(int to, int channel, int from, byte[] payload, Func<bool> done)
        {
            for (int i = 0; i < 50 && !done(); i++)
            {
                var frames = new NetMQMessage();
                frames.Append($"{to}-{channel}"); frames.Append(channel); frames.Append(from); frames.Append(to); frames.Append(payload);
                ControllerPub.SendMultipartMessage(frames);
                Thread.Sleep(100);
            }
            return done();
        }

        /// <summary>The next message the controller receives whose topic frame is topic, within the given seconds.</summary>
        public static NetMQMessage Receive(string topic, int seconds = 5)
        {
            var end = DateTime.UtcNow.AddSeconds(seconds);
            NetMQMessage m = null;
            while (DateTime.UtcNow < end)
                if (ControllerSub.TryReceiveMultipartMessage(TimeSpan.FromMilliseconds(100), ref m) && m[0].ConvertToString() == topic)
                    return m;
            return null;
        }

        public static Sector Sector(string name, int server, SectorTypes type, double x, double radius) =>
            new Sector { Name = name, ServerID = server, SectorType = type, X = x, Radius = radius, IPAddress = "127.0.0.1", Port = 27000 + server };

        /// <summary>Servers 10 (this one), 2 and 3 (lobby); General on 2, A (100 km at origin) on 2, B (5 km inside A) on 10.</summary>
        public static void SetupRegions()
        {
            Init();
            var servers = new List<Server> { new Server { ServerID = 10, Name = "Ten" }, new Server { ServerID = 2, Name = "Two" }, new Server { ServerID = 3, Name = "Lobby" } };
            var sectors = new List<Sector>
            {
                Sector("General", 2, SectorTypes.GeneralSpaceSector, 0, 10000),
                Sector("Lobby", 3, SectorTypes.LobbyServer, 0, 1),
                Sector("B", 10, SectorTypes.NormalSector, 10000, 5),
                Sector("A", 2, SectorTypes.NormalSector, 0, 100),
            };
            RegionHandler.SetupRegions(sectors, servers);
        }
    }
}
