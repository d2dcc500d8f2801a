/*
 * Makes the game's replication server resend every replicable to a player who arrives while
 * switching servers, working through its private client state by reflection. AddSwitchingClients
 * queues a Steam ID; SeamlessController calls it when answering a world request. When PlayerSync
 * reports that player joining, NewPlayerJoined removes and re-forces each replicable for the
 * client, and the ID leaves the queue. The constructor hooks the join event and resolves the
 * reflected members, and Close unhooks the event. ClientTimer_Elapsed writes each client's
 * replication state to the log when raised.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using Nexus;
using System.Timers;
using System.Reflection;
using VRage.Network;
using VRage.Serialization;
using Sandbox.Game.World;
using NLog;
using Sandbox.Engine.Multiplayer;
using ProtoBuf;
using VRageMath;
using VRage.Library.Utils;
using Torch.Utils;
using Nexus.BoundarySystem;
using VRage.Game.Entity;
using ServerNetwork.Sync;
using Sandbox.ModAPI;
using VRage.Replication;
using Torch.Managers;

namespace Nexus.SeamlessClients
{
    public class ReplicableEntity
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Each instance subscribes to the join event, so each one needs Close to remove its
        /// handler.
        /// </summary>
        public ReplicableEntity()
        {
        var timer = new Timer(2000);
        timer.Elapsed += ClientTimer_Elapsed;
        
        PlayerSync.PlayerJoined += PlayerSync_PlayerJoined;
        GetPatches();
        }

        /// <summary>
        /// Resolves the per-client state type by assembly-qualified name. Type.GetType returns null
        /// if the name cannot be resolved.
        /// </summary>
        private readonly static Type MyClientType = Type.GetType("VRage.Network.MyClient, VRage");
        private static FieldInfo ClientStates;
        private static FieldInfo ClientReplicables;
        private static MethodInfo RemoveForClient;
        private static MethodInfo ForceReplicateForClient;
        [ReflectedSetter(Name = "m_serverTimeStamp")]
        public static Action<MyReplicationServer, MyTimeSpan> m_serverTimeStamp;

        [ReflectedGetter(Name = "m_callback")]
        public static Func<MyReplicationServer, IReplicationServerCallback> m_callback;

        /// <summary>
        /// Stores private members of MyReplicationServer and of the client state type in static
        /// fields, so they are shared by all instances. NewPlayerJoined depends on these being set.
        /// </summary>
        private void GetPatches()
        {
            ClientStates = typeof(MyReplicationServer).GetField("m_clientStates", BindingFlags.Instance | BindingFlags.NonPublic);
            ClientReplicables = MyClientType.GetField("Replicables", BindingFlags.Public | BindingFlags.Instance);
            RemoveForClient = typeof(MyReplicationServer).GetMethod("RemoveForClient", BindingFlags.Instance | BindingFlags.NonPublic);
            // The parameter type array selects the ForceReplicable overload that takes a
            // replicable and an endpoint.
            ForceReplicateForClient = typeof(MyReplicationServer).GetMethod("ForceReplicable", BindingFlags.Instance | BindingFlags.NonPublic, null, new Type[] { typeof(IMyReplicable), typeof(Endpoint)}, null);
        }

        public void Close()
        {
            PlayerSync.PlayerJoined -= PlayerSync_PlayerJoined;
        }

        /// <summary>
        /// Only queued players are handled; everyone else joins normally. Removing the ID after
        /// forcing means a later join by the same player is not forced again.
        /// </summary>
        private void PlayerSync_PlayerJoined(object sender, MyPlayer e)
        {
            if (SwitchingClients.Contains(e.Id.SteamId))
            {
                Log.Info("Forcing Replication!");
                NewPlayerJoined(e.Id.SteamId);
                SwitchingClients.Remove(e.Id.SteamId);
            }
        }

        /// <summary>
        /// Steam IDs of players expected to arrive from another server. AddSwitchingClients fills
        /// it and PlayerSync_PlayerJoined empties it one player at a time.
        /// </summary>
        static readonly List<ulong> SwitchingClients = new List<ulong>();

        /// <summary>
        /// For each client endpoint, logs the ready flag, the permanent, crucial and current
        /// replicables with their streaming flags, the pending count and the batch-confirmation
        /// flag. Any reflection or cast failure is caught and logged, so the handler does not
        /// throw.
        /// </summary>
        private void ClientTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                Log.Warn("Running Replication Update!");
                        
                    FieldInfo IsReadyField = MyClientType.GetField("IsReady", BindingFlags.Public | BindingFlags.Instance);
                    FieldInfo PermanentReplicables = MyClientType.GetField("PermanentReplicables", BindingFlags.Public | BindingFlags.Instance);
                    FieldInfo CrucialReplicables = MyClientType.GetField("CrucialReplicables", BindingFlags.Public | BindingFlags.Instance);
                    FieldInfo Replicables = MyClientType.GetField("Replicables",BindingFlags.Public | BindingFlags.Instance);
                    FieldInfo PendingReplicables = MyClientType.GetField("PendingReplicables", BindingFlags.Public | BindingFlags.Instance);
                    FieldInfo WantsBatchCompleteConfirmation = MyClientType.GetField("WantsBatchCompleteConfirmation", BindingFlags.Public | BindingFlags.Instance);
                    FieldInfo BlockedReplicables = MyClientType.GetField("BlockedReplicables", BindingFlags.Public | BindingFlags.Instance);
                
                    FieldInfo clientStates = typeof(MyReplicationServer).GetField("m_clientStates", BindingFlags.Instance | BindingFlags.NonPublic);

                    // The dictionary is keyed by Endpoint, and its values are the client state
                    // objects read through the FieldInfos above.
                    var clients = (System.Collections.IDictionary)clientStates.GetValue(MyMultiplayer.Static.ReplicationLayer);

                    foreach (System.Collections.DictionaryEntry c in  clients)
                    {
                        var endpoint = (Endpoint)c.Key;
                        StringBuilder sb = new StringBuilder();
                        sb.AppendLine($"Client: {endpoint.Id.Value}");
                        sb.AppendLine($"IsReady: {(bool)IsReadyField.GetValue(c.Value)}");
                        sb.AppendLine("PermRep: ");
                        foreach (KeyValuePair<IMyReplicable, byte> perm in (Dictionary<IMyReplicable, byte>)PermanentReplicables.GetValue(c.Value))
                        {
                            sb.Append(perm.Key.InstanceName + ", ");
                        }
                        sb.AppendLine("CrucialRep: ");
                        foreach (IMyReplicable rep in (HashSet<IMyReplicable>)CrucialReplicables.GetValue(c.Value))
                        {
                            sb.Append(rep.InstanceName + ", ");
                        }
                        sb.AppendLine("Reps: ");
                        foreach (var rep in (VRage.Collections.MyConcurrentDictionary<IMyReplicable, MyReplicableClientData>)Replicables.GetValue(c.Value))
                        {
                            sb.Append($"{rep.Key.InstanceName} : {rep.Value.IsStreaming}, ");
                        }
                        sb.AppendLine($"CurrentPendingReps: {(int)PendingReplicables.GetValue(c.Value)}");
                        sb.AppendLine($"WantsBatch: {(bool)WantsBatchCompleteConfirmation.GetValue(c.Value)}");

                        Log.Info(sb.ToString());
                    }
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        public static void AddSwitchingClients(ulong ClientID)
        {
            lock (SwitchingClients)
            {
                // Each client ID is queued at most once.
                if (!SwitchingClients.Contains(ClientID))
                {
                    SwitchingClients.Add(ClientID);
                }
            }
        }

        /// <summary>
        /// For every replicable the client currently holds, removes it for that client and then
        /// forces it again. Example: a client holding 3 replicables gets 3 remove-and-force pairs,
        /// and the log reads "Forced Replicated 3 entities".
        /// </summary>
        public void NewPlayerJoined(ulong ClientID)
        {
            // The endpoint is built from the Steam ID with index byte.MinValue (0), which is how
            // the lookup key below is formed.
            Endpoint endpoint = new Endpoint(ClientID, byte.MinValue);
            MyReplicationServer instance = (MyReplicationServer)MyMultiplayer.ReplicationLayer;
            IDictionary dictionary = (IDictionary)ClientStates.GetValue(instance);
            object clientState;
            try
            {
                // A client with no replication state yet has no entry, and the method
                // then does nothing.
                clientState = dictionary[endpoint];
                if (clientState == null)
                    return;
            }
            catch
            {
                return;
            }
            var Reps = (VRage.Collections.MyConcurrentDictionary<IMyReplicable, MyReplicableClientData>)ClientReplicables.GetValue(clientState);

            // The keys are copied into a list so the loop below runs over a fixed snapshot while
            // RemoveForClient and ForceReplicable are invoked.
            var list = new List<IMyReplicable>(Reps.Count);
            foreach (var rep in Reps)
                list.Add(rep.Key);

            foreach (var rep in list)
            {
                RemoveForClient.Invoke(instance, new[] { rep, clientState, true });
                ForceReplicateForClient.Invoke(instance, new object[] { rep, endpoint });
            }
                
            Log.Info($"Forced Replicated {list.Count} entities");
        }

    }
}
