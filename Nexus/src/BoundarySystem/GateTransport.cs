/*
 * Loads gate definitions once the controller's addon configs arrive. It keeps the gates with an
 * endpoint on this server, checks scanned grid groups against them to start transfers, and sends
 * gate visuals to clients. The constructor subscribes to AddonConfigsRecieved, and the handler
 * unsubscribes before calling ServerStarted. ServerStarted fills the static lists AllGateConfigs,
 * OutboundWarps and ClientVisuals, then subscribes to PlanetSync messages, which are deserialized
 * into GateTransferMessage and spawned. GridScanned tests a grid group against OutboundWarps and
 * calls TeleportGrid on a match. GateVisualData is the protobuf payload sent to clients.
 */
using Nexus.Commands;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using ProtoBuf;
using Sandbox.Game.Entities;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using System;
using System.Collections.Generic;
using VRageMath;

namespace Nexus.BoundarySystem
{
    public class GateSystem
    {
        static Logger Log = LogManager.GetCurrentClassLogger();
        public static Config.Settings Config => Main.Config;
        /// <summary>
        /// OutboundWarps holds gates a grid can leave through from this server; AllGateConfigs
        /// holds every gate. ServerStarted appends to OutboundWarps and ClientVisuals without
        /// clearing them.
        /// </summary>
        public static List<WarpConfig> OutboundWarps = new List<WarpConfig>();
        public static List<WarpConfig> AllGateConfigs = new List<WarpConfig>();

        const ushort GateNetID = 2937;
        public static List<GateVisualData.GateVisual> ClientVisuals = new List<GateVisualData.GateVisual>();

        public GateSystem()
        {
            API.PluginAPISync.AddonConfigsRecieved += PluginAPISync_AddonConfigsRecieved1;
        }

        private void PluginAPISync_AddonConfigsRecieved1(object sender, EventArgs e)
        {
            // Unsubscribing first makes the handler run a single time per GateSystem instance.
            API.PluginAPISync.AddonConfigsRecieved -= PluginAPISync_AddonConfigsRecieved1;
            ServerStarted();
        }

        public void ServerStarted()
        {
            // If the config is missing, nothing is loaded and the PlanetSync subscription below is
            // never made.
            if (!API.PluginAPISync.GetControllerAddonConfig("NexusGates", out byte[] data))
            {
                Log.Error("Unable to retrieve nexus gate configs!");
                return;
            }

            try
            {
                // If deserialization throws, AllGateConfigs keeps its earlier value, which is the
                // empty list on first load, so the count check below returns.
                AllGateConfigs = Utility.Deserialize<List<WarpConfig>>(data);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }

            if (AllGateConfigs.Count == 0) return;

            foreach (WarpConfig Item in AllGateConfigs)
            {
                Server Server = RegionHandler.GetServer(Item.Pos1OnServer);
                Server Server2 = RegionHandler.GetServer(Item.Pos2OnServer);

                // A gate's first endpoint on this server is always a departure point and always
                // gets a visual.
                if(Server is object && Server.ServerID == Config.ServerID)
                {
                    OutboundWarps.Add(Item);
                    ClientVisuals.Add(new GateVisualData.GateVisual(Item.GetVector3D1(), Item.GetDirectional1(), Item.Pos1ParticleEffect));
                }

                // The second endpoint is a departure point only for two-way gates; a one-way gate
                // ends there, so it gets only a visual. Example: for a one-way gate from server A
                // (Pos1) to server B (Pos2), A gets an outbound warp plus a visual and B gets only
                // a visual.
                if (Server2 is object && Server2.ServerID == Config.ServerID)
                {
                    if (Item.GateMode == WarpConfig.GateModeEnum.TwoWay)
                    {
                        OutboundWarps.Add(Item);
                        ClientVisuals.Add(new GateVisualData.GateVisual(Item.GetVector3D2(), Item.GetDirectional2(), Item.Pos2ParticleEffect));
                    }
                    else
                    {
                        ClientVisuals.Add(new GateVisualData.GateVisual(Item.GetVector3D2(), Item.GetDirectional2(), Item.Pos2ParticleEffect));
                    }
                }
            }
                Log.Info($"Loaded {AllGateConfigs.Count} gates!");
            // The subscription is made after the lists are filled, so incoming transfers find the
            // gates already loaded.
            SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.PlanetSync, Sub_MessageRecievedEvent);

        }
        static void Sub_MessageRecievedEvent(Message Message)
        {
            // Messages addressed to other servers are ignored.
            if (Message.ToServerID != Config.ServerID) return;
            try
            {
                GateTransferMessage TransferMessage = Utility.Deserialize<GateTransferMessage>(Message.Data);
                // The sender's ID is taken from the envelope and set before Spawn runs.
                TransferMessage.FromServerID = Message.FromServerID;
                TransferMessage.Spawn();
            }
            catch (Exception ex)
            {
                Log.Fatal(ex);
            }
        }

        public static void GridScanned(MyCubeGrid BiggestGrid, List<MyCubeGrid> AllGrids)
        {
            Vector3D Center = BiggestGrid.PositionComp.WorldAABB.Center;

            // Each warp is tested in turn, with no stop after a match; within a two-way warp the
            // else-if lets at most one end fire.
            foreach (WarpConfig Warp in OutboundWarps)
            {
                if(Warp.GateMode == WarpConfig.GateModeEnum.TwoWay)
                {
                    // The trigger point sits 200 times the direction vector behind the endpoint,
                    // and the grid's center must be within TransferRadius of it. Example: an
                    // endpoint at (0,0,0) with direction (0,0,1) gives a trigger point at
                    // (0,0,-200). The destination is the other endpoint plus SpawnDistance along
                    // that endpoint's direction.
                    if (Vector3D.Distance(Center, Warp.GetVector3D1() + (Warp.GetDirectional1() * -200)) < WarpConfig.TransferRadius)
                    {
                        TeleportGrid(BiggestGrid, AllGrids,Warp.Pos2OnServer, Warp, Warp.GetVector3D2() + (Warp.GetDirectional2() * WarpConfig.SpawnDistance), Warp.GetDirectional2());
                    }
                    else if (Vector3D.Distance(Center, Warp.GetVector3D2() + (Warp.GetDirectional2() * -200)) < WarpConfig.TransferRadius)
                    {
                        TeleportGrid(BiggestGrid, AllGrids, Warp.Pos1OnServer, Warp, Warp.GetVector3D1() + (Warp.GetDirectional1() * WarpConfig.SpawnDistance), Warp.GetDirectional1());
                    }
                }
                else
                {
                    // A one-way gate can only be entered at its first endpoint.
                    if (Vector3D.Distance(Center, Warp.GetVector3D1() + (Warp.GetDirectional1() * -200)) < WarpConfig.TransferRadius)
                    {
                        TeleportGrid(BiggestGrid, AllGrids, Warp.Pos2OnServer, Warp, Warp.GetVector3D2() + (Warp.GetDirectional2() * WarpConfig.SpawnDistance), Warp.GetDirectional2());
                    }
                }
                


  
            }
        }
        /// <summary>
        /// Begins the gate teleport sequence
        /// </summary>
        /// <param name="BiggestGrid">Biggest grid in the group</param>
        /// <param name="Grids">All grids attached to the biggest grid group</param>
        /// <param name="TargetServerID">Server we're going to</param>
        /// <param name="TargetWarp">Gate config</param>
        /// <param name="Target">Position on target gate</param>
        /// <param name="Forward">Destination gate forward</param>
        private static void TeleportGrid(MyCubeGrid BiggestGrid, List<MyCubeGrid> Grids, int TargetServerID, WarpConfig TargetWarp, Vector3D Target, Vector3D Forward)
        {
            // The NPC check uses only the first big owner and is skipped when the grid has no
            // owners.
            if (BiggestGrid.BigOwners.Count != 0)
                if (MySession.Static.Players.IdentityIsNpc(BiggestGrid.BigOwners[0]) && Config.ServerConfig.AllowOutboundNPCTransfers == false) return;

            GateTransferMessage TransferMessage = new GateTransferMessage(BiggestGrid, Grids, TargetWarp.ScriptName, TargetServerID, Target, Forward);
            // BeginTransfer runs only when CanTransfer approves, and its exceptions are logged as
            // fatal.
            if (TransferMessage.CanTransfer())
            {
                try
                {
                    TransferMessage.BeginTransfer();
                }
                catch (Exception e)
                {
                    Log.Fatal(e);
                }
            }
        }

        public static void SendGatesToPlayer(ulong SteamID)
        {
            // Nothing is sent when no gates were loaded; otherwise the whole ClientVisuals list
            // goes to the one Steam ID on GateNetID.
            if (AllGateConfigs.Count == 0) return;
            Log.Error($"Sending {ClientVisuals.Count} gates to " + SteamID);
            MyAPIGateway.Multiplayer.SendMessageTo(GateNetID, MyAPIGateway.Utilities.SerializeToBinary<GateVisualData>(new GateVisualData(ClientVisuals)), SteamID);
        }

    }

    /// <summary>
    /// Protobuf payload of gate visuals for clients; the tag numbers of GateVisual and AllGates
    /// must match on both ends.
    /// </summary>
    [ProtoContract()]
    public class GateVisualData
    {
        [ProtoContract()]
        public class GateVisual
        {
            [ProtoMember(10)]
            public Vector3D Center;

            [ProtoMember(20)]
            public Vector3D Direction;

            /// <summary>
            /// The 800 default also applies when the parameterless constructor is used during
            /// deserialization.
            /// </summary>
            [ProtoMember(40)]
            public float Size = 800;

            [ProtoMember(50)]
            public string ParticleEffect;

            public GateVisual(Vector3D Center, Vector3D Direction, string ParticleEffect, float Size = 800)
            {
                this.Center = Center;
                this.Direction = Direction;
                this.Size = Size;
                this.ParticleEffect = ParticleEffect;
            }
            /// <summary>
            /// Parameterless constructor for the protobuf deserializer.
            /// </summary>
            public GateVisual()
            {

            }
        }

        public GateVisualData(List<GateVisual> Gates)
        {
            // The list is stored as given; SendGatesToPlayer passes the shared ClientVisuals list.
            AllGates = Gates;
        }

        public GateVisualData()
        {

        }
        [ProtoMember(10)]
        public List<GateVisual> AllGates = new List<GateVisual>();
    }
}
