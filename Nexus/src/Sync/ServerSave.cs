/*
 * Hooks the game's checkpoint loading and saving so that a controller's copy of the world
 * checkpoint merges with the local one. On load, GetServerCheckpoint subscribes to
 * CheckpointUpdate and resends a request every two seconds until CheckpointRecieved sets
 * AllowRequest. It then applies the reply and merges any received sandbox into the locally loaded
 * checkpoint. The static fields AllowRequest, PassedMinVersionCheck, recieved and
 * RecievedCheckpointData are the state shared between the message callback and the waiting loader.
 * After each successful save on a synced server, AfterSave strips some fields and sends the
 * checkpoint to the controller.
 */
using System;
using System.IO;
using Nexus.DataStructures;
using NLog;
using Nexus.PubSub;
using Nexus.BoundarySystem;
using Nexus.Utilities;
using VRage.Game;
using VRage.ObjectBuilders.Private;
using System.Threading.Tasks;
using System.Threading;
using VRage.GameServices;
using Nexus.SectorSystem;
using System.IO.Compression;
using System.Collections.Generic;
using System.Linq;
using ParallelTasks;
using System.Diagnostics;
using VRage.Library.Utils;
using VRage.Game.ObjectBuilders.Components.BankingAndCurrency;
using VRage.Game.Definitions;
using VRage.Game.GlobalDefinitions;
using VRage.ObjectBuilders.Definitions;
using VRage.Game.ObjectBuilders.Definitions.SessionComponents;

namespace Nexus.Sync
{
    public class ServerSave : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Set by CheckpointRecieved when a usable reply or a failed version check arrives. The
        /// loader polls it, then resets it to false once loading ends.
        /// </summary>
        private static bool AllowRequest = false;
        private static bool PassedMinVersionCheck = false;

        /// <summary>
        /// Decompressed checkpoint XML from the controller. Null means no sandbox was received, so
        /// the local checkpoint is kept unchanged.
        /// </summary>
        public static byte[] RecievedCheckpointData { get; set; }
        public static EventHandler<byte[]> Sub_MessageRecievedEvent { get; private set; }
        public enum ServerSaveType
        {
            SendAllData,
            RequestAllData
        }

        /// <summary>
        /// Both hooks are suffixes: on load, the locally read checkpoint exists before the merge;
        /// on save, the upload follows the game's own save. The SaveCheckpoint overload is selected
        /// by its exact parameter list, including the by-ref ulong.
        /// </summary>
        public override void PatchCompenents()
        {
            Utilities.Patcher.SuffixPatch<Sandbox.Engine.Networking.MyLocalCache>("LoadCheckpoint", nameof(GetServerCheckpoint));
            Utilities.Patcher.SuffixPatch<Sandbox.Engine.Networking.MyLocalCache>("SaveCheckpoint", new Type[] { typeof(MyObjectBuilder_Checkpoint), typeof(string), typeof(ulong).MakeByRefType(), typeof(List<MyCloudFile>) }, nameof(AfterSave));

        }

        private static ServerStartMessage recieved;

        /// <summary>
        /// Blocks the loading thread until the controller replies. If the version check fails, or
        /// the controller sandbox cannot be deserialized, it never returns, because
        /// CreateBlockingChatSpam loops forever. An exception thrown before the merge is logged as
        /// fatal and leaves __result as the locally loaded checkpoint.
        /// </summary>
        private static void GetServerCheckpoint(ref MyObjectBuilder_Checkpoint __result, string sessionDirectory, ulong sizeInBytes, MyGameModeEnum? forceGameMode = null, MyOnlineModeEnum? forceOnlineMode = null)
        {
            Log.Info($"ServerLoading started on ID: {ServerID}! Requesting Data from controller and watching for reply!");
            try
            {
                //While we are attempting to fetch the save subscribe to events.
                SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.CheckpointUpdate, CheckpointRecieved);
                recieved = new ServerStartMessage();
                // Only CheckpointRecieved sets AllowRequest, so it must run outside this loop.
                // Until it does, a new request goes out every 2000 ms, which also covers a lost
                // request or a lost reply.
                while (!AllowRequest)
                {
                    //Nothing Recieved yet
                    recieved.RequestServerCheckpoint();
                    Log.Warn("Waiting for Sandbox data from Controller! Make sure your ports are open! ");
                    System.Threading.Thread.Sleep(2000);
                }

                if (!PassedMinVersionCheck)
                {
                    string Message = $"Controller version does not meet minimum required version {Main.MinControllerVer}. Please update the controller and restart this instance!";
                    CreateBlockingChatSpam(Message, 20000);
                }

                // recieved now holds the reply stored by CheckpointRecieved, replacing the empty
                // request object created above.
                ProcessServerStart(recieved);
                recieved = null;

                // NonSyncedNonSectored servers keep the local checkpoint even when a sandbox was
                // received.
                if (Config.ServerType == BoundarySystem.Server.ServerType.NonSyncedNonSectored)
                {
                    return;
                }

                if (RecievedCheckpointData != null)
                {
                    if (Config.DebugMode) Log.Warn("Controller has sent a Save! Syncing Server!");

                    var sandboxPath = sessionDirectory;

                    // On failure CreateBlockingChatSpam never returns, so the merge below only
                    // runs with a deserialized controllerCheckpoint.
                    if (!MyObjectBuilderSerializerKeen.DeserializeXML(RecievedCheckpointData, out MyObjectBuilder_Checkpoint controllerCheckpoint, out ulong size))
                    {
                        string Message = "Unable to DeserializeXML Sandbox Data from Controller!";
                        CreateBlockingChatSpam(Message);
                    }
                    else
                    {
                        Log.Info("Deserialized controller sandbox to XMLCheckpoint and clearing internally!");
                        RecievedCheckpointData = null;
                    }

                    // The controller checkpoint is the base; session, player and per-server fields
                    // from the local checkpoint are written over it.
                    __result = MergeSandboxes(controllerCheckpoint, __result);
                }

                Log.Info($"Server starting as: {Config.ServerType}!");
                // Reset so that a later load waits for a fresh reply instead of passing the loop
                // at once.
                AllowRequest = false;
            }
            catch (Exception e)
            {
                Log.Fatal(e);
            }
        }


        /// <summary>
        /// Mutates and returns Master. Identities, player data and factions are matched by ID;
        /// entries found only in Master keep the controller's values, and entries found only in
        /// Local are not added.
        /// </summary>
        private static MyObjectBuilder_Checkpoint MergeSandboxes(MyObjectBuilder_Checkpoint Master, MyObjectBuilder_Checkpoint Local)
        {
            Stopwatch s = new Stopwatch();
            s.Start();

            #region Session
            Master.CurrentSector = Local.CurrentSector;
            Master.ElapsedGameTime = Local.ElapsedGameTime;
            Master.SessionName = Local.SessionName;
            Master.SpectatorPosition = Local.SpectatorPosition;
            Master.SpectatorSpeed = Local.SpectatorSpeed;
            Master.SpectatorIsLightOn = Local.SpectatorIsLightOn;
            Master.CameraEntity = Local.CameraEntity;
            Master.Password = Local.Password;
            Master.Description = Local.Description;
            Master.LastSaveTime = Local.LastSaveTime;
            Master.SpectatorDistance = Local.SpectatorDistance;
            Master.WorkshopId = Local.WorkshopId;
            Master.WorkshopId1 = Local.WorkshopId1;
            Master.Settings = Local.Settings;
            // A fixed value is written here instead of either checkpoint's version.
            Master.AppVersion = 1201014;
            Master.Scenario = Local.Scenario;
            Master.RespawnCooldowns = Local.RespawnCooldowns;
            Master.PreviousEnvironmentHostility = Local.PreviousEnvironmentHostility;
            Master.GameDefinition = Local.GameDefinition;
            Master.InGameTime = Local.InGameTime;
            Master.CustomSkybox = Local.CustomSkybox;
            //Strict Mod Sync
            Master.Mods = ModInjectorClass.AddRequiredMods(Local.Mods);
            Master.ChatHistory = Local.ChatHistory; //Chat
            Master.ConnectedPlayers = Local.ConnectedPlayers; //Server
            Master.DisconnectedPlayers = Local.DisconnectedPlayers; //Server
            Master.ControlledEntities = Local.ControlledEntities; //Server
            Master.Clients = Local.Clients; //Server
            Master.ScriptManagerData = Local.ScriptManagerData; //Server
            Master.Gps = Local.Gps;

            // A default empty banking system is used if the controller checkpoint has none; the loop keeps
            // the last one found.
            var bankingSystem = new VRage.Game.ObjectBuilders.Components.BankingAndCurrency.MyObjectBuilder_BankingSystem();
            for (int i = 0; i < Master.SessionComponents.Count(); i++)
            {
                if (Config.DebugMode) Log.Info($"Merging: {Master.SessionComponents[i].GetType().ToString()}");

                if (Master.SessionComponents[i] is VRage.Game.ObjectBuilders.Components.BankingAndCurrency.MyObjectBuilder_BankingSystem local)
                {
                    bankingSystem = local;
                }
            }

            #endregion
            // Clear the existing session components
            Master.SessionComponents.Clear();
            // From here on, every session component except the banking system comes from Local;
            // the controller's other components are discarded.
            Master.SessionComponents.AddRange(Local.SessionComponents);

            // Replace the banking system component
            for (int i = 0; i < Master.SessionComponents.Count(); i++)
            {
                // If Local has no banking component, nothing is swapped and the merged checkpoint
                // has none.
                if (Master.SessionComponents[i] is VRage.Game.ObjectBuilders.Components.BankingAndCurrency.MyObjectBuilder_BankingSystem)
                {
                    Master.SessionComponents[i] = bankingSystem;
                    break; //There is only one
                }
            }

            // Synchronise Identities
            for (int i = 0; i < Master.Identities.Count; i++)
            {
                // Only the six listed per-player fields come from Local; every other identity
                // field stays as the controller sent it. FirstOrDefault scans Local for each
                // identity, so the cost grows with the product of the two counts.
                var IdentityID = Master.Identities[i].IdentityId;
                try
                {
                    var foundID = Local.Identities.FirstOrDefault(x => x.IdentityId == IdentityID);

                    if (foundID == null) { continue; }

                    Master.Identities[i].SavedCharacters = foundID.SavedCharacters;
                    Master.Identities[i].TransferedPCUDelta = foundID.TransferedPCUDelta;
                    Master.Identities[i].BlockLimitModifier = foundID.BlockLimitModifier;
                    Master.Identities[i].RespawnShips = foundID.RespawnShips;
                    Master.Identities[i].LastDeathPosition = foundID.LastDeathPosition;
                    Master.Identities[i].ActiveContracts = foundID.ActiveContracts;
                }
                catch { }
            }



            //PARALLEL IS ONLY TO BE USED IN SYNCED SERVERS

            if (Config.ServerType == BoundarySystem.Server.ServerType.SyncedNonSectored)
            {
                // Each iteration writes only to its own Master player entry and only reads Local.
                // Just the toolbar, camera, colour, creative-tools and wildlife fields are taken
                // from Local.
                ParallelTasks.Parallel.ForEach(Master.AllPlayersData.Dictionary, (item) =>
                {
                    try
                    {
                        if (Local.AllPlayersData.Dictionary.TryGetValue(item.Key, out var local))
                        {
                            item.Value.Toolbar = local.Toolbar;
                            item.Value.EntityCameraData = local.EntityCameraData;
                            item.Value.BuildColorSlots = local.BuildColorSlots;
                            item.Value.CreativeToolsEnabled = local.CreativeToolsEnabled;
                            item.Value.BuildColorSlot = local.BuildColorSlot;
                            item.Value.IsWildlifeAgent = local.IsWildlifeAgent;
                        }
                    }
                    catch { }
                });
            }

            // This runs for every server type. MasterFaction holds the Local faction with the same
            // FactionId. PCU delta and score are always copied, but Stations only for factions
            // that are not PlayerMade, so player-made factions keep the controller's stations.
            ParallelTasks.Parallel.For(0, Master.Factions.Factions.Count, i =>
            {
                var MasterFaction = Local.Factions.Factions.FirstOrDefault(x => x.FactionId == Master.Factions.Factions[i].FactionId);

                if (MasterFaction == null) return;
                Master.Factions.Factions[i].TransferedPCUDelta = MasterFaction.TransferedPCUDelta;
                Master.Factions.Factions[i].Score = MasterFaction.Score;
                if (Master.Factions.Factions[i].FactionType != MyFactionTypes.PlayerMade)
                {
                    Master.Factions.Factions[i].Stations = MasterFaction.Stations;
                }
            });



            s.Stop();

            if (Config.DebugMode) Log.Info($"Sandbox merging took: {s.ElapsedMilliseconds}ms!");
            var __result = Master;
            return __result;
        }

        /// <summary>
        /// Runs after the game's SaveCheckpoint; __result is that method's success flag. Only
        /// synced servers upload. The checkpoint passed in is modified in place, so the cleared
        /// fields are gone from that instance for any later reader.
        /// </summary>
        private static void AfterSave(bool __result, MyObjectBuilder_Checkpoint checkpoint, string sessionPath, ulong sizeInBytes, List<MyCloudFile> fileList)
        {
            if (!IsSynced) return;
            if (__result)
            {
                using (MemoryStream output = new MemoryStream())
                {
                    //Experimental remove save data!
                    checkpoint.Settings = null;
                    // Each field cleared here except CharacterToolbar is refilled from the local
                    // checkpoint by MergeSandboxes on the next load, and GPS is taken from Local
                    // there too. Gps must be non-null because its Dictionary is cleared.
                    checkpoint.ScriptManagerData = null;
                    checkpoint.Mods = null;
                    checkpoint.CharacterToolbar = null;
                    checkpoint.ChatHistory = null;
                    checkpoint.ControlledEntities = null;
                    checkpoint.Gps.Dictionary.Clear();

                    // The XML is serialized uncompressed; SendSaveToController compresses it
                    // before publishing.
                    MyObjectBuilderSerializerKeen.SerializeXML(output, checkpoint);

                    var message = new ServerStartMessage();

                    message.SendSaveToController(output.ToArray());
                }

                if (!Main.ServerRunning)
                {
                    Log.Error($"Server Saved and is stopping!");
                }

            }
        }

        /// <summary>
        /// Only messages with sender ID 0 that are addressed to this server are handled. A failed
        /// version check still sets AllowRequest, so the loader stops waiting and reports the
        /// version error; that path returns before unsubscribing.
        /// </summary>
        private static void CheckpointRecieved(Message e)
        {
            if (e.FromServerID != 0 || e.ToServerID != ComponentBase.ServerID)
            {
                return;
            }
            try
            {
                // Stored in the shared field, where the loader applies it with ProcessServerStart
                // once AllowRequest is true. A ControllerVersion that Version cannot parse throws;
                // the catch below logs it and leaves AllowRequest false, so the request is sent
                // again.
                recieved = Utilities.Utility.Deserialize<ServerStartMessage>(e.Data);

                PassedMinVersionCheck = recieved.CheckMinimumControllerVersion();
                if (!PassedMinVersionCheck)
                {
                    AllowRequest = true;
                    return;
                }

                // When SendingData is false, or Data is null, RecievedCheckpointData is not set to
                // any bytes and the loader keeps the local checkpoint.
                if (recieved.SendingData)
                {
                    if (!recieved.TryGetCompressedData(out byte[] uncompressed))
                    {
                        Log.Fatal($"An error occured while de-compressing recieved sandbox file from controller!");
                        // A decompression failure keeps the loader waiting, so the request is sent
                        // again.
                        AllowRequest = false;
                        return;
                    }
                    RecievedCheckpointData = uncompressed;
                    Log.Info("Data Successfully Recieved and Deserialized! ");
                }
                else
                {
                    Log.Warn("Controller sent empty data! Most likely this is a new system!");
                }
                AllowRequest = true;
                // After a successful reply, later CheckpointUpdate messages no longer reach this
                // handler and cannot replace recieved.
                SubscriptionRecieved.UnSubscribeTopic(SubsriptionType.MessageType.CheckpointUpdate);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Unknown Error!");
            }

        }

        /// <summary>
        /// Never returns: it logs Message, sleeps Timeout milliseconds, and repeats for as long as
        /// the process runs. The default is 2000 ms; the version failure passes 20000.
        /// </summary>
        private static void CreateBlockingChatSpam(string Message, int Timeout = 2000)
        {
            while (true) { Log.Error(Message); Thread.Sleep(Timeout); }
        }
    }
}
