/*
 * Shares medical-room respawn points between the servers of a sectored cluster by patching the
 * game's respawn handling. When a client refreshes its medical screen, RefreshRespawns broadcasts
 * a request. Other servers answer through Sub_MessageRecievedEvent, and their points and grids
 * build up per Steam ID in PlayerRespawnPoints. GetAvaliableRespawn adds those points to the
 * game's list, and RequestReplicable sends their grids to the client. OnRespawnRequest either lets
 * vanilla respawn run or tells the owning server which room was picked and moves the player there;
 * that server keeps the choice in AwaitingSpawn until CheckAutoSpawn spawns the character on the
 * game thread.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using NLog;
using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.Lobby;
using Nexus.PubSub;
using Nexus.Utilities;
using Sandbox;
using Sandbox.Definitions;
using Sandbox.Engine.Networking;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Planet;
using Sandbox.Game.EntityComponents;
using Sandbox.Game.GUI;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using SpaceEngineers.Game.GUI;
using SpaceEngineers.Game.World;
using VRage;
using VRage.Game;
using VRage.Game.Components;
using VRage.Game.Entity;
using VRage.Network;
using VRageMath;
using static SpaceEngineers.Game.World.MySpaceRespawnComponent;

#endregion

namespace Nexus.Sync;

public class RespawnLocationsSync : ComponentBase
{
    private static readonly Logger Log = LogManager.GetCurrentClassLogger();
    /// <summary>
    /// Original method returned by the prefix patch of OnRespawnRequest; CheckAutoSpawn does
    /// nothing while it is null.
    /// </summary>
    private static MethodInfo RespawnRequest;
    private static MethodInfo OnControlChange;
    private static MethodInfo FirstSpawn;
    /// <summary>
    /// Points received from other servers, keyed by Steam ID; an entry is dropped when the player
    /// sends a respawn request or ClearAwaitingSpawns is called.
    /// </summary>
    private static Dictionary<ulong, RespawnCollection> PlayerRespawnPoints = new ();
    /// <summary>
    /// Medical room entity id chosen on another server, keyed by Steam ID and consumed by
    /// AutoSpawnPlayer.
    /// </summary>
    private static Dictionary<ulong, long> AwaitingSpawn = new();
    /// <summary>
    /// Time of each player's last broadcast refresh request, used for the 5 second throttle.
    /// </summary>
    private static Dictionary<ulong, DateTime> RefreshTimer = new();
    private static List<long> FaleEntityTracker = new();
    private static MethodInfo RespawnFailure;

    private static MethodInfo CloseRespawnScreenEvent;
    /// <summary>
    /// While true, GetAvaliableRespawn leaves the game's respawn list unchanged.
    /// </summary>
    public static bool IgnoreGetRespawn = false;
    public override bool NeedsSectorToRun => true;

    /// <summary>
    /// Reflection lookups here supply the methods that RaiseStaticEvent uses later for the failure
    /// and close-screen client events.
    /// </summary>
    public override void PatchCompenents()
    {
        Patcher.SuffixPatch<MySpaceRespawnComponent>(nameof(MySpaceRespawnComponent.GetAvailableRespawnPoints), [typeof(long?), typeof(bool), typeof(bool)], nameof(GetAvaliableRespawn));
        Patcher.SuffixPatch<MyGuiScreenMedicals>(nameof(MyGuiScreenMedicals.RefreshRespawnPointsRequest), nameof(RefreshRespawns));
        CloseRespawnScreenEvent = typeof(MyVisualScriptLogicProvider).GetMethod("CloseRespawnScreen", BindingFlags.Static | BindingFlags.NonPublic);
        RespawnRequest = Patcher.PrePatch<MyPlayerCollection>(nameof(MyPlayerCollection.OnRespawnRequest),[typeof(MyPlayerCollection.RespawnMsg)], nameof(OnRespawnRequest));
        OnControlChange = Patcher.GetMethod<MyPlayerCollection>("OnControlChangedSuccess", [typeof(ulong), typeof(int), typeof(long), typeof(bool)]);
        FirstSpawn = Patcher.GetMethod<MyPlayerCollection>("OnIdentityFirstSpawn", [typeof(long)]);
        RespawnFailure = Patcher.GetMethod<MyPlayerCollection>("OnRespawnRequestFailure", [typeof(int)]);
        Patcher.SuffixPatch<MyRespawnComponent>(nameof(MyRespawnComponent.CanPlayerSpawn), [typeof(long), typeof(bool)], nameof(CanPlayerSpawn));
        Patcher.PrePatch<MyReplicationServer>(nameof(MyReplicationServer.ReplicableRequest), nameof(RequestReplicable));
        base.PatchCompenents();
    }

    public override void ServerInitilized()
    {
        if(RegionHandler.IsLobby) return;
        EnableRespawn = ServerConfig.EnableRespawnSync;
        // Non-sectored server types return before subscribing, so they never answer requests or
        // receive spawn choices.
        if(Config.ServerType == Server.ServerType.NonSyncedNonSectored || Config.ServerType == Server.ServerType.SyncedNonSectored) return;
        SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.RespawnLocationsSync, Sub_MessageRecievedEvent);
        base.ServerInitilized();
    }

    /// <summary>
    /// Skips its own messages and runs only while the server is running and not paused. A message
    /// aimed at this server holds either a spawn choice or a reply with points. A ToServerID of 0
    /// is a broadcast request that gets an answer. Any exception is logged as a warning and the
    /// message is dropped.
    /// </summary>
    private void Sub_MessageRecievedEvent(Message e)
    {
        if(!(e.FromServerID != ServerID && Main.ServerRunning) || MySandboxGame.IsPaused) return;
        try
        {
            var Data = e.Data.Deserialize<RequestRespawnMessage>();
            if (e.ToServerID == ServerID)
            {
                if (Data.Spawning)
                {
                    // Dictionary.Add throws on a duplicate key, so any earlier choice is removed
                    // first and the latest one wins.
                    if (AwaitingSpawn.ContainsKey(Data.SteamID))
                    {
                        AwaitingSpawn.Remove(Data.SteamID);
                    }
                    if(Config.DebugMode) Log.Info($"{Data.SteamID} Requested to spawn at {Data.SpawnPoint} from server {e.FromServerID}!");
                    AwaitingSpawn.Add(Data.SteamID, Data.SpawnPoint);
                }
                else
                {
                    if(Config.DebugMode) Log.Info($"{Data.SteamID} Recieved {Data.RespawnLocations.Count} spawns from server {e.FromServerID}!");
                    AddRecievedSpawnsToDictionary(Data.SteamID, Data.RespawnLocations, Data.GridBuilder);
                }
            }
            else if (e.ToServerID == 0)
            {
                if(Config.DebugMode) Log.Info($"{Data.SteamID} Recieved respawn request from server {e.FromServerID}!");
                CheckForNewSpawnsAndReply(e.FromServerID, Data);
            } 
        }
        catch (Exception ex)
        {
            Log.Warn(ex);
        }
    }

    /// <summary>
    /// Null or empty replies are ignored, so no empty entry is created. For a known player the
    /// points and grids are added to the existing lists and HasNewGrids is set. A new entry keeps
    /// references to the passed lists instead of copying them.
    /// </summary>
    private static void AddRecievedSpawnsToDictionary(ulong SteamID, List<RespawnPointInfo> SpawnPoints, List<GridBuilder> GridBuilders)
    {
        if(SpawnPoints is null || SpawnPoints.Count == 0) return;

        if (PlayerRespawnPoints.ContainsKey(SteamID))
        {
            PlayerRespawnPoints[SteamID].HasNewGrids = true;
            PlayerRespawnPoints[SteamID].SpawnPoints.AddRange(SpawnPoints);
            PlayerRespawnPoints[SteamID].SpawnableGrids.AddRange(GridBuilders);
        }
        else
        {
            RespawnCollection NewRespawnCollection = new();
            NewRespawnCollection.SpawnableGrids = GridBuilders;
            NewRespawnCollection.SpawnPoints = SpawnPoints;
            NewRespawnCollection.HasNewGrids = true;
            PlayerRespawnPoints.Add(SteamID, NewRespawnCollection);
        }
    }

    /// <summary>
    /// Reuses the incoming message as the reply: GetRespanws fills RespawnLocations for this
    /// server, and nothing is sent when that list is empty.
    /// </summary>
    private void CheckForNewSpawnsAndReply(int RequestFromServerID, RequestRespawnMessage Data)
    {
        Data.Requesting = false;
        Data.GetRespanws(Data);
        if(Config.DebugMode) Log.Info($"{Data.SteamID} has {Data.RespawnLocations.Count} avaliable respawns on this server!");
        if(Data.RespawnLocations.Count == 0) return;
        Sockets.Publish(SubsriptionType.MessageType.RespawnLocationsSync, Data, RequestFromServerID);
    }

    /// <summary>
    /// Removes only the PlayerRespawnPoints entry; AwaitingSpawn is left as it is.
    /// </summary>
    public static void ClearAwaitingSpawns(ulong PlayerID)
    {
        if (PlayerRespawnPoints.ContainsKey(PlayerID))
        {
            PlayerRespawnPoints.Remove(PlayerID);
        }
    }

    public static void CheckAutoSpawn(ulong PlayerID)
    {
        // Returns unless a spawn is pending and the OnRespawnRequest prefix was installed.
        if(!AwaitingSpawn.ContainsKey(PlayerID) ||  RespawnRequest is null) return;
        
        MyAPIGateway.Utilities.InvokeOnGameThread(() =>
        {
            // The pending entry is removed only when AutoSpawnPlayer returns true, so a player
            // whose identity is not loaded yet keeps it for a later call.
            if(AutoSpawnPlayer(PlayerID))
            {
                AwaitingSpawn.Remove(PlayerID);
            }
        });
    }
    
    /// <summary>
    /// Returns false only when the identity or player for serial 0 is missing. A missing block, a
    /// missing respawn component or zero oxygen also returns true, which drops the pending spawn
    /// without creating a character.
    /// </summary>
    private static bool AutoSpawnPlayer(ulong PlayerID)
    {
        var playerId = new MyPlayer.PlayerId(PlayerID, 0);

        var Identity = MySession.Static.Players.TryGetPlayerIdentity(playerId);
        var Player = MySession.Static.Players.GetPlayerById(playerId);
        if(Identity is null || Player is null) return false;
       
        string characterName = null;
        Color SuggestedColor = Color.Red;
        // Fills the model name and color from the local cache; red stays as the color if the cache
        // does not set one.
        MyLocalCache.GetCharacterInfoFromInventoryConfig(ref characterName, ref SuggestedColor);
        
        Log.Info("Autospawning " + PlayerID);
        var ___respawnRequest = new MyPlayerCollection.RespawnMsg
        {
            JoinGame = true,
            RespawnEntityId = AwaitingSpawn[PlayerID],
            NewIdentity = false,
            RespawnShipId = null,
            PlayerSerialId = 0,
            ModelName = characterName,
            Color = SuggestedColor
        };

        // The pending id must resolve to a cube block for the spawn to go ahead.
        if(!MyEntities.TryGetEntityById(AwaitingSpawn[PlayerID], out MyCubeBlock RespawnEntity))
        {
            return true;
        }
       
        MyRespawnComponent respawnComponent = (MyRespawnComponent)RespawnEntity.Components.Get<MyEntityRespawnComponentBase>();
        
        // && binds tighter than ||, so the spawn is abandoned when there is no component, or when
        // the room needs oxygen and its level is exactly 0.
        if(respawnComponent is null || !respawnComponent.SpawnWithoutOxygen && respawnComponent.GetOxygenLevel() == 0f) return true;
            
        var topMostParent = ((MyEntity)respawnComponent.Entity).GetTopMostParent();
        var spawnPosition = respawnComponent.GetSpawnPosition();
        // Uses the velocity of the top-most grid at the spawn point so the new character moves
        // with the grid.
        var velocity = topMostParent.Physics.GetVelocityAtPoint(spawnPosition.Translation);
        
        SpawnAt(Identity, PlayerID, spawnPosition, velocity, topMostParent, botDefinition: null, modelName: ___respawnRequest.ModelName, color: SuggestedColor);
        
        // Spawning happens on the server, so the client's medical screen has to be closed
        // explicitly.
        CloseRespawnScreen(PlayerID);
       
        return true;
    
    }
    
    /// <summary>
    /// Creates a character for the identity, can move it out of overlapping geometry, and then
    /// binds it to the identity as alive.
    /// </summary>
    private static void SpawnAt(MyIdentity identity, ulong ID, MatrixD worldMatrix, Vector3 velocity, VRage.Game.Entity.MyEntity spawnedBy, MyBotDefinition botDefinition = null, bool findFreePlace = true, string modelName = null, Color? color = null)
    {
        string displayName = identity.DisplayName;
        string model = modelName ?? identity.Model;
        Vector3? color2 = ((!color.HasValue) ? ((Vector3?)null) : ((Vector3?)color.Value.ToVector3()));
        bool kickTemporary = true;
        long identityId = identity.IdentityId;
        // Saved characters for the identity are cleared before the new character is created.
        CharacterUtilities.ClearSavedCharacters(identity.IdentityId);
        MyCharacter myCharacter = MyCharacter.CreateCharacter(worldMatrix, velocity, displayName, model, color2, botDefinition, false, false, (MyCockpit)null, kickTemporary, identityId, true);
        if (findFreePlace)
        {
            // Radius is 0.9 of half the model's bounding-box diagonal; for example, a diagonal of
            // 2 gives 0.9 and an upward offset of 0.91.
            float radius = myCharacter.Render.GetModel().BoundingBox.Size.Length() / 2f;
            radius *= 0.9f;
            Vector3 vector = worldMatrix.Up;
            vector.Normalize();
            Vector3 value = vector * (radius + 0.01f);
            MatrixD worldMatrixFlatten = worldMatrix;
            worldMatrixFlatten.Translation = worldMatrix.Translation + value;
            // Searches along the matrix's up vector first, then its right vector, each with the
            // same limits (200, 15, 0.2), and finally with the default overload around the raised
            // point.
            Vector3D? vector3DNullable3 = MyEntities.FindFreePlace(ref worldMatrixFlatten, worldMatrixFlatten.GetDirectionVector(Base6Directions.Direction.Up), radius, 200, 15, 0.2f);
            if (!vector3DNullable3.HasValue) {
                vector3DNullable3 = MyEntities.FindFreePlace(ref worldMatrixFlatten, worldMatrixFlatten.GetDirectionVector(Base6Directions.Direction.Right), radius, 200, 15, 0.2f);
                if(!vector3DNullable3.HasValue) {
                    vector3DNullable3 = MyEntities.FindFreePlace(worldMatrix.Translation + value, radius);
                }
            }
                     
            if (vector3DNullable3.HasValue)
            {
                // Removes the upward offset again so the character stands at the free spot; if no
                // spot was found, it keeps the original matrix.
                worldMatrix.Translation = vector3DNullable3.Value - value;
                myCharacter.PositionComp.SetWorldMatrix(ref worldMatrix, null, forceUpdateAllChildren: false, updateChildren: true, forceUpdateAabb: true);
            }
        }
        identity.ChangeCharacter(myCharacter);
        identity.SetDead(dead: false);
        // Sets the logout time 5 minutes in the past and the login time to now.
        identity.LastLogoutTime = DateTime.Now - TimeSpan.FromMinutes(5.0);
        identity.LastLoginTime = DateTime.Now;
    }
    
    public static void CloseRespawnScreen(ulong PlayerID)
    {
        // The event is sent only to the endpoint of the given Steam ID.
        Events.RaiseStaticEvent(CloseRespawnScreenEvent, new EndpointId(PlayerID));
    }

    /// <summary>
    /// Copies each point field by field into the game's struct; FromServerID is not carried over.
    /// </summary>
    private static List<MyRespawnPointInfo> ReorganizeFromSerializable(List<RespawnPointInfo> SpawnPoints)
    {
        List<MyRespawnPointInfo> NewSpawnPointsList = new List<MyRespawnPointInfo>();
        foreach (RespawnPointInfo Point in SpawnPoints)
        {
            MyRespawnPointInfo NewPoint = new MyRespawnPointInfo();
            NewPoint.MedicalRoomGridId = Point.MedicalRoomGridId;
            NewPoint.MedicalRoomId = Point.MedicalRoomId;
            NewPoint.MedicalRoomName = Point.MedicalRoomName;
            NewPoint.MedicalRoomPosition = Point.MedicalRoomPosition;
            NewPoint.MedicalRoomUp = Point.MedicalRoomUp;
            NewPoint.MedicalRoomVelocity = Point.MedicalRoomVelocity;
            NewPoint.OwnerId = Point.OwnerId;
            NewPoint.OxygenLevel = Point.OxygenLevel;
            NewPoint.PrefferedCameraPosition = Point.PrefferedCameraPosition; 
            NewSpawnPointsList.Add(NewPoint);
        }

        return NewSpawnPointsList;
    }

    /// <summary>
    /// Runs after the client's refresh request, and the player is taken from the current event
    /// context. Admins whose remote settings include UseTerminals get no remote points. Points
    /// already received go into the request, and HasNewGrids is cleared before the throttle check,
    /// so it is cleared even when no request is sent.
    /// </summary>
    private static void RefreshRespawns()
    {
        if(!IsSynced || ServerInitilizer.IsLobbyServer || !ServerConfig.EnableRespawnSync) return;
        
        if(Config.DebugMode) Log.Info("Request respawns! Broadcasting request!");
        var SteamID = MyEventContext.Current.Sender.Value;
        if(MySession.Static.IsUserAdmin(SteamID) && MySession.Static.RemoteAdminSettings.ContainsKey(SteamID))
        {
            if(MySession.Static.RemoteAdminSettings[SteamID].HasFlag(AdminSettingsEnum.UseTerminals))
            {
                return;
            }
        }

        RequestRespawnMessage Data = new RequestRespawnMessage();
        Data.IdentityID = MySession.Static.Players.TryGetIdentityId(SteamID);
        Data.includePublicSpawns = true;
        Data.Requesting = true;
        Data.SteamID = SteamID;

        if (PlayerRespawnPoints.ContainsKey(SteamID))
        {
            Data.RecievedSpawns = PlayerRespawnPoints[SteamID].SpawnPoints;
            PlayerRespawnPoints[SteamID].HasNewGrids = false;
        }
        
        if(!IsRefreshTimerPassed(SteamID)) return;
        if(Config.DebugMode) Log.Info($"{SteamID} Request respawns! Broadcasting request!");
        // Server id 0 addresses every server, which answers through CheckForNewSpawnsAndReply.
        Sockets.Publish(SubsriptionType.MessageType.RespawnLocationsSync, Data, 0);
        
    }

    /// <summary>
    /// Returns true on the first call and whenever 5 seconds have passed, and moves the timestamp
    /// only then; for example, calls at t=0, 3 and 6 give true, false, true.
    /// </summary>
    private static bool IsRefreshTimerPassed(ulong steamid)
    {
        if (RefreshTimer.ContainsKey(steamid))
        {
            if(RefreshTimer[steamid].AddSeconds(5) > DateTime.Now) return false;
            RefreshTimer[steamid] = DateTime.Now;
            return true;
        }
        else RefreshTimer.Add(steamid, DateTime.Now);
        return true;
    }

    /// <summary>
    /// Runs after GetAvailableRespawnPoints, and only for a known identity. Stored remote points
    /// are converted and placed ahead of the game's own points, and the combined list replaces the
    /// result.
    /// </summary>
    private static void GetAvaliableRespawn(ref ClearToken<MyRespawnPointInfo> __result, long? identityId, bool includePublicSpawns, bool cleanupCache = false)
    {
        if (!IsSynced || RegionHandler.IsLobby || !ServerConfig.EnableRespawnSync) return;

        if (identityId.HasValue && !IgnoreGetRespawn)
        {
            if (!MySession.Static.Players.TryGetPlayerId(identityId.Value, out MyPlayer.PlayerId playerId)) return;
            
            if(PlayerRespawnPoints.ContainsKey(playerId.SteamId) && PlayerRespawnPoints[playerId.SteamId].SpawnPoints.Count > 0)
            {
                //Reorganize from serializable
                ClearToken<MyRespawnPointInfo> NewList = new ClearToken<MyRespawnPointInfo>();
                NewList.List = ReorganizeFromSerializable(PlayerRespawnPoints[playerId.SteamId].SpawnPoints);
               
                NewList.List.AddList(__result.List);
                __result = NewList;
            }
        }
    }

    /// <summary>
    /// Returning false skips the game's respawn handler; returning true lets vanilla respawn run.
    /// </summary>
    private static bool OnRespawnRequest(MyPlayerCollection.RespawnMsg msg)
    {
        if (!IsSynced || RegionHandler.IsLobby || !ServerConfig.EnableRespawnSync) return true;
        var Sender = MyEventContext.Current.Sender;
        if(Config.DebugMode) Log.Warn($"Player {Sender.Value} Requested respawn at {msg.RespawnEntityId}");
        
        //Handle Respawn Suits
        if(string.IsNullOrEmpty(msg.RespawnShipId) && msg.RespawnEntityId is 0)
        {
            // Admins may spawn as a suit; anyone else is sent to the lobby if its server is
            // online, or else gets the failure event.
            if (MySession.Static.IsUserAdmin(Sender.Value)) return true;
            var LobbySector = RegionHandler.LobbySector;
            if (OnlineServerSync.OnlineServers.Any(x => x.ServerID == LobbySector.ServerID))
            {
                if(Config.DebugMode) Log.Warn($"Player {Sender.Value} is spawning as space suit! Sending back to lobby!");
                PlayerTransport.SendPlayerTo(Sender.Value, LobbySector); 
                return false;
            }
            
            // No lobby available for a space suit spawn
            Events.RaiseStaticEvent(RespawnFailure, 0, Sender);
            return false;
            
        }
        
        //Deny Request from offline servers
        var Planet = MyPlanets.GetPlanets().FirstOrDefault(x => x.EntityId == msg.RespawnEntityId);
        if (Planet is not null)
        {
            var Target = RegionHandler.GetSector(Planet.PositionComp.GetPosition()); 
            if(!OnlineServerSync.OnlineServers.Any(x => x.ServerID == Target.ServerID))
            {
                if(Config.DebugMode) Log.Warn($"Player {Sender.Value} is attempting to spawn on a planet whose sector is offline! Denying!");
                Events.RaiseStaticEvent(RespawnFailure, 0, Sender);
                return false;
            }
        }
        
        if (PlayerRespawnPoints.ContainsKey(Sender.Value))
        {
            var Point = PlayerRespawnPoints[Sender.Value].SpawnPoints.FirstOrDefault(x => x.MedicalRoomId == msg.RespawnEntityId);
            // The stored points are removed on every request, whichever point was picked.
            PlayerRespawnPoints.Remove(Sender.Value);
            if(Point.FromServerID is not 0 && Point.FromServerID != ServerID)
            {
                var Target = RegionHandler.Servers.FirstOrDefault(x => x.ServerID == Point.FromServerID);
                
                if (Target is null)
                {
                    Log.Error($"Player {Sender.Value} not find target sector of ID {Point.FromServerID}!");
                    Events.RaiseStaticEvent(RespawnFailure, 0, Sender);
                    return false;
                }

                // Tells the owning server which medical room was chosen, where it waits in
                // AwaitingSpawn, and then moves the player there instead of spawning locally.
                RequestRespawnMessage Rerequest = new RequestRespawnMessage();
                Rerequest.SteamID = Sender.Value;
                Rerequest.Spawning = true;
                Rerequest.SpawnPoint = Point.MedicalRoomId;
                Sockets.Publish(SubsriptionType.MessageType.RespawnLocationsSync, Rerequest, Point.FromServerID);
                if(Config.DebugMode) Log.Info($"{Sender.Value} selected an out-of-sector grid! Directiing client server {Sender.Value}!");
                PlayerTransport.SendPlayerTo(Sender.Value, Target);
                return false;
            }
            else // RespawnShip is already handled. Just clear rendered grids to force seamless to clear.
            {
                // A point on this server goes through vanilla respawn after the client is told to
                // clear its rendered grids.
                var Message = new ServerMessage(Sender.Value, "Test");
                Message.ClearRenderedGrids = true; //Workaround with rendered grids
                MyAPIGateway.Multiplayer.SendMessageTo(2935, MyAPIGateway.Utilities.SerializeToBinary(Message), Sender.Value, true); 
                return true; //No custom spawn point, allow vanilla respawn behavior with no gridspawn
            }
        }
        
        return true;
    }

    /// <summary>
    /// Reads the leading 64-bit entity id and then restores the read position, so the game's
    /// handler reads the packet unchanged. It always returns true, and grids are only sent in
    /// addition when the player holds received points.
    /// </summary>
    public static bool RequestReplicable(MyPacket packet)
    {
        if (!IsSynced || RegionHandler.IsLobby) return true;

        var currentPos = packet.BitStream.BitPosition;
        var EntityId = packet.BitStream.ReadInt64();
        ulong SteamID = packet.Sender.Id.Value;
        packet.BitStream.SetBitPositionRead(currentPos);
        if(Config.DebugMode) Log.Warn($"{packet.Sender.Id.Value} requested replicable of entity {EntityId}");
        if (PlayerRespawnPoints.ContainsKey(SteamID))
        {
            if(PlayerRespawnPoints[SteamID].SpawnPoints.Count == 0) return true;
            ClientMessageUtilities.SendGridToClient(PlayerRespawnPoints[SteamID].SpawnableGrids, EntityId, SteamID);
        }

        return true;
    }

    private static bool EnableSharedMedBays => ServerConfig.EnableRespawnCustomData;
    private static bool EnableRespawn = false;
    /// <summary>
    /// Runs after CanPlayerSpawn and can only turn the result to true, never to false. It needs a
    /// working, functional and owned block. With shared medbays enabled, each non-empty CustomData
    /// line can grant access: "public" in any case, the player's exact Steam ID, or their faction
    /// tag; for example, a line "ABC" admits members of faction ABC. Errors are logged and the
    /// result stays as it was.
    /// </summary>
    private static void CanPlayerSpawn(ref bool __result, MyRespawnComponent __instance, long playerId, bool acceptPublicRespawn)
    {
        if(!IsSynced) return;
        
        var Medbay = __instance.Entity;
        if(!Medbay.IsWorking || Medbay.OwnerId.Equals(0) || !Medbay.IsFunctional) return;
        
        if (EnableSharedMedBays)
        {
            try
            {
                var Blacklist = Medbay.CustomData.Split(["\r\n", "\r", "\n"], StringSplitOptions.RemoveEmptyEntries);
            
                if (Blacklist.Any(s => s.Equals("public", StringComparison.OrdinalIgnoreCase)))
                {
                    __result = true; return;
                }
                
                //Check for SteamIDs
                var SteamID = MySession.Static.Players.TryGetSteamId(playerId);
                if (SteamID > 0)
                {
                    if (Blacklist.Any(s => s.Equals(SteamID.ToString())))
                    {
                        __result = true; return;
                    }
                }
            
                //Check for Faction Tags
                var Fac = MySession.Static.Factions.GetPlayerFaction(playerId);
                if (Fac is not null)
                {
                    if(Blacklist.Any(s => s.Equals(Fac.Tag.ToString()))) 
                    {
                        __result = true; return;
                    }
                }
            }
            catch(Exception ex){ Log.Error(ex);}
        }
    }
}
