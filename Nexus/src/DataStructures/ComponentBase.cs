/*
 * Base class and registry for the plugin's components. Each constructor call adds the instance to
 * a static list, so StartNexusComponents only constructs components. The static methods then pass
 * patching, initialization, Update60 and Close to every listed component in registration order.
 * InitilizeAllComponents filters on NeedsSyncToRun, NeedsSectorToRun and the configured
 * ServerType. It sees whatever ProcessServerStart has set, or the default type.
 */
using NLog;
using Nexus.Utilities;
using Nexus.PubSub;
using Nexus.Config;
using static Nexus.Lobby.ServerInitilizer;
using static Nexus.DataStructures.SubsriptionType;
using static Nexus.BoundarySystem.Server;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.Concurrent;

namespace Nexus.DataStructures
{
    public abstract class ComponentBase
    {
        private static readonly Logger Log = LogManager.GetLogger("NexusComponents");
        /// <summary>
        /// Entries are added by the constructor and never removed here, so constructing the same
        /// component type twice registers two instances.
        /// </summary>
        private static List<ComponentBase> Components  = new List<ComponentBase>();
        public static Settings Config => Main.Config;
        public static int ServerID => Config.ServerID;
        public static Sync.ServerConfigs ServerConfig => Config.ServerConfig;
        public static bool IsSynced => Config.IsSynced;
        /// <summary>
        /// By default a component needs a synced server and does not need a sector; subclasses
        /// override these to change where they start.
        /// </summary>
        public virtual bool NeedsSyncToRun { get; } = true;
        public virtual bool NeedsSectorToRun { get; } = false;

        public ComponentBase() 
        { 
            // Registration runs in the base constructor, before the derived constructor body.
            Components.Add(this);
        }

        public virtual void PatchCompenents() { }

        public virtual void ServerInitilized() { }

        public virtual void Close() { }

        public virtual void Update60() { }


        /// <summary>
        /// Subscribes to specified SubsceriptionType via <see cref="SubscriptionRecieved.SubscribeToTopic"/>
        /// </summary>
        /// <param name="SubType"></param>
        /// <param name="Reply">Action that returns <see cref="Message"/> as param1</param>
        public void SubscribeToTopic(MessageType SubType, Action<Message> Reply)
        {
            SubscriptionRecieved.SubscribeToTopic(SubType, Reply);
        }

        /// <summary>
        /// Removes the subscription via <see cref="SubscriptionRecieved.UnSubscribeTopic(MessageType)"/>
        /// </summary>
        /// <param name="SubType"></param>
        public void RemoveTopic(MessageType SubType)
        {
            SubscriptionRecieved.UnSubscribeTopic(SubType);
        }

        public static void InitilizeAllPatches()
        {
            try
            {
                Log.Info($"Calling {Components.Count()} classes components to patch! ");
                // An exception from one component ends the ForEach there. It is logged, and later
                // components are not patched.
                Components.ForEach(x => x.PatchCompenents());
                Log.Info($"Successfully patched {Utilities.Patcher.successfulPatches}/{Utilities.Patcher.totalPatches} methods!");
            }
            catch (System.Exception ex)
            {
                Log.Error(ex);
            }
        }

        public static void InitilizeAllComponents()
        {
            var Type = Config.ServerType;
            var count = 0;
            foreach (var item in Components)
            {
                // Example: on NonSyncedNonSectored IsSynced is false, so every component keeping
                // NeedsSyncToRun true is skipped. RecievedDiscordCommands overrides it to false
                // and still starts.
                if (!IsSynced && item.NeedsSyncToRun)
                    continue;

                // Components that need a sector are skipped on SyncedNonSectored and
                // StartSyncedNonSectored servers.
                if ((Type == ServerType.SyncedNonSectored || Type == ServerType.StartSyncedNonSectored) && item.NeedsSectorToRun)
                    continue;

                count++;
                if (Config.DebugMode)
                    Log.Info($"Loading {item.GetType()}");
                item.ServerInitilized();
            }
            Log.Info($"{count} Nexus components started! ");
        }

        public static void CloseAllComponents()
        {
            Components.ForEach(x => x.Close());
        }

        public static void UpdateAll60()
        {
            Components.ForEach(x => x.Update60());
        }

        /// <summary>
        /// Sets the desired ServerType and Sync Configs in the config and sets up the regions
        /// </summary>
        /// <param name="recieved"></param>
        public static void ProcessServerStart(Sync.ServerStartMessage recieved)
        {
            // ServerType is copied first, so IsSynced and the component filter read the received
            // type from here on.
            Config.ServerType = recieved.Config.ServerType;
            Config.ServerConfig = recieved.Config;

            BoundarySystem.RegionHandler.SetupRegions(recieved.AllSectors, recieved.AllServers);
            // Addon configs are announced only after regions are set up from the received sectors
            // and servers.
            API.PluginAPISync.CallRecievedAddonConfigs();
        }

        /// <summary>
        /// Starts every single nexus component designated for sync/nonsynccc
        /// </summary>
        public static void StartNexusComponents()
        {
            //Make sure this one is always first!
            new Sync.ServerSave();

            //Make sure this one is always second!
            new Lobby.ServerInitilizer();

            // Construction order becomes list order, which is the order every static method above
            // visits components in.
            new ServerNetwork.Sync.EconSync();
            new ServerNetwork.Sync.FactionSync();
            new ServerNetwork.Sync.ProgressionSync();
            new ServerNetwork.Sync.PlayerSync();
            new Sync.RoleSync();
            new BoundarySystem.PlayerTransport();
            new Sync.ReputationSync();
            new Sync.PlayerDataSync();
            new BoundarySystem.TransportSystem();
            new Utilities.PlayerJoinedController();
            new ServerNetwork.Sync.ChatSync();
            new BoundarySystem.EntityScanner();
            new Lobby.CustomButtons();
            new Sync.RespawnLocationsSync();
            new Sync.SunRotationSync();
            new SeamlessClients.SeamlessController();
            new Sync.OnlineServerSync();
            new BoundarySystem.GridJumpIntercept();
            new Utilities.RespawnFix();
            new BoundarySystem.GateSystem();
            new Commands.RecievedDiscordCommands();
            new Lobby.SpawnSystem();
            new Commands.LogCommands();
        }


    }
}
