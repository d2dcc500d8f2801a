using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Sync;
using Nexus.Utilities;
using NLog;
using Sandbox;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Character.Components;
using Sandbox.Game.SessionComponents;
using Sandbox.Game.World;
using Sandbox.Game.World.Generator;
using Sandbox.ModAPI;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using VRage.Game;
using VRage.Game.Components;
using VRage.Game.Entity;
using VRage.Groups;
using VRageMath;
using static Nexus.DataStructures.SubsriptionType;

namespace Nexus.BoundarySystem
{
    /// <summary>
    /// Per-tick border scanner: warns players near sector edges, hands grids and characters to the
    /// server owning their sector, or pushes them back when that server cannot take them. Lobby
    /// servers skip all of it.
    /// </summary>
    public class EntityScanner : ComponentBase
    {
		/// <summary>
		/// Number of consecutive ticks a scan may still look unfinished before the ScanReady flag
		/// is forced back to true.
		/// </summary>
		private const Int32 ScanWarningLimit = 10;
		private static readonly Logger Log = LogManager.GetCurrentClassLogger();
		private static Stopwatch UpdateStopwatch = new Stopwatch();
		private static MySessionComponentEconomy EconSession;
        public static readonly int HudTimerInterval = 1000;
		private const string font = "White";
		/// <summary>
		/// Cleared while GridUpdate runs and restored in its finally block, so a scan that throws
		/// cannot leave scanning blocked.
		/// </summary>
		private static bool ScanReady = true;
		static int PreviousGridCount = 0;
		static int PreviousScanCount = 0;
		public static int DeletedGridsNotInCorrectSector = 0;
		public static int DeletedCharactersNotInCorrectSector = 0;

		public ConcurrentDictionary<string, string> value = new ConcurrentDictionary<string, string>();
		public Dictionary<string, string> value2 = new Dictionary<string, string>();

		public Queue<List<MyCubeGrid>> awaitingRemovedGrids = new Queue<List<MyCubeGrid>>();
		public override bool NeedsSyncToRun => false;

        public override void PatchCompenents()
        {
			// Filters procedurally generated stations before they spawn, so a station whose
			// position belongs to another server is not created here too.
			Patcher.PrePatch<MyStationCellGenerator>("GenerateObjects", nameof(GenerateObjects));
		}

        public override void ServerInitilized()
        {
            if (RegionHandler.IsLobby) return;
            EconSession = MySession.Static.GetComponent<MySessionComponentEconomy>();
        }

        private void HudUpdate()
        {
            // HUD warnings are only shown on SyncedSectored servers, and never while the session is
            // paused or not ready.
            if (!Main.ServerRunning || !MySession.Static.Ready || MySandboxGame.IsPaused || Config.ServerType != Server.ServerType.SyncedSectored) return;
            foreach (MyPlayer Player in MySession.Static.Players.GetOnlinePlayers())
            {
                if(Player.Character == null || Player.Character.IsDead || Player.Character.MarkedForClose || Player.IsBot || Player.Id.SteamId == 0 || string.IsNullOrEmpty(Player.DisplayName))
					continue;
                //Show the player a notification about their proximity to the sector boundary.
                HudWarningLoop(Player);
            }
        }
        private void HudWarningLoop(MyPlayer Player)
        {
            Vector3D PlayerPosition = Player.GetPosition();
            Sector PlayerSector = RegionHandler.GetSector(PlayerPosition);
            
            // False means no border is within the warning distance, so nothing is shown this tick.
            if (!GetDistanceToNearestBoundary(PlayerPosition, out double RemainingDistance, out Sector NextSector)) return;

			// The join check and the warning text both use NextSector's server.
			if (OnlineServerSync.CanJoin(NextSector.ServerID, Player.Id.SteamId, out OnlineServerSync.FailedJoinMessage Message))
			{
                string Text = $"You will transfer to {NextSector.Name} sector in {Math.Round(RemainingDistance,2)}m!";
                // Shown 25 ms shorter than the 1000 ms interval so each notice fades before the
                // next tick posts a new one.
                MyVisualScriptLogicProvider.ShowNotification(Text, HudTimerInterval - 25, font, Player.Identity.IdentityId);
            }
			else
			{
                string Text;
				switch (Message)
				{
					case OnlineServerSync.FailedJoinMessage.ServerIsFull:
						Text = $"*WARNING* {NextSector.Server.Name} is currently FULL! You are being pushed back to an online sector!";
						break;
					case OnlineServerSync.FailedJoinMessage.Whitelisted:
						Text = $"*WARNING*  {NextSector.Server.Name} is WHITELISTED! You are being pushed back to an online sector!";
						break;
					case OnlineServerSync.FailedJoinMessage.ServerOffline:
						Text = $"*WARNING*  {NextSector.Server.Name} is Offline/Restarting! You are being pushed back to an online sector!!";
						break;
					default:
						Text = $"*WARNING*  Unable to provide reason for failed to join server!";
						break;
				}
				MyVisualScriptLogicProvider.ShowNotification(Text, HudTimerInterval - 25, font, Player.Identity.IdentityId);
			}
		}

		//This provides the distance and next sector. Children have priority over its parent.
		private bool GetDistanceToNearestBoundary(Vector3D Position, out double RemainingDistance, out Sector Sector)
		{
			//Distance to boundary at which we start trigger notifications. (in meters)
			double WarningDistance = 1500;

			// Sector radii are in kilometres, so every comparison below multiplies them by 1000 to
			// get metres.
			Sector CurrentSector = RegionHandler.GetSector(Position);
			Sector Parent = RegionHandler.GetParentSector(CurrentSector);


			//This sector is not the parent so we check if we are near our parent sector first
			if (CurrentSector.SectorType != SectorTypes.GeneralSpaceSector)
			{
				double Distance = Vector3D.Distance(Position, CurrentSector.GetCenter());

				// Inside a child sector, warn when within 1500 m of its outer edge. Example:
				// radius 5 km gives 5000 m; at 4200 m from the centre, 800 m remain and the next
				// sector is the parent.
				if(((CurrentSector.Radius * 1000) - Distance >= 0) && ((CurrentSector.Radius * 1000) - Distance < WarningDistance))
                {
					RemainingDistance = (CurrentSector.Radius * 1000) - Distance;
					Sector = Parent;
					return true;
                }
			}

			//Checking children
			List<Sector> ChildSectors = RegionHandler.GetChildSectors(CurrentSector);
			// Outside a child, warn when 0 to 1500 m from its edge. The first matching child wins,
			// so list order decides between overlapping children.
			foreach (Sector sector in ChildSectors)
			{
				//Distance to center of our sectors
				double Distance = Vector3D.Distance(Position, sector.GetCenter());

				//Near child sector
				if((Distance - (sector.Radius*1000) >= 0) && (Distance - (sector.Radius * 1000) < WarningDistance))
                {
					RemainingDistance = (Distance - (sector.Radius * 1000));
					Sector = sector;
					return true;
                }
			}

			//possibly not near any sectors
			RemainingDistance = 0;
			Sector = null;
			return false;
        }

        /// <summary>
        /// Runs every 60 ticks. The stopwatch covers HUD and scan work together, and slow updates
        /// are only logged in debug mode.
        /// </summary>
        public override void Update60()
        {
			if (RegionHandler.IsLobby) return;

			UpdateStopwatch.Restart();
            HudUpdate();
			GridUpdate();
			UpdateStopwatch.Stop();
			if (Config.DebugMode && UpdateStopwatch.Elapsed > TimeSpan.FromSeconds(1))
				Log.Warn($"Nexus Elapsed update time: {UpdateStopwatch.Elapsed}");
		}
        #region GridAndCharacterScan
        public void GridUpdate()
        {
            if (!Main.ServerRunning || !MySession.Static.Ready || MySandboxGame.IsPaused) return;

            // A scan still flagged as running makes this tick skip it, until more than
            // ScanWarningLimit ticks pass and the flag is forced clear.
            if (!ScanReady)
            {
                if (PreviousScanCount > ScanWarningLimit)
                {
                    Log.Warn("Aborted Boundary Scans! The previous scan has yet to finish and the game isnt paused! Is this a SS issue? Previous Grid-Scan-Count: ");
                    PreviousScanCount = 0;
                    ScanReady = true;
                }
                else
                {
                    PreviousScanCount++;
                    return;
                }
            }

			try
			{
				ScanReady = false;

				ScanGrids();
				ScanCharacters();

				// The counts are logged after every scan while the wipe option is on. Only the
				// grid counter is reset here; the character counter keeps growing.
				if (Config.WipeGridsInIncorrectSectorsOnStartup)
				{
					Log.Error($"Deleted {DeletedGridsNotInCorrectSector.ToString()} grids that werent in the right sector!");
					Log.Error($"Deleted {DeletedCharactersNotInCorrectSector.ToString()} characters that werent in the right sector!");
					Log.Error($"GridCloseMarking complete! Please wait a few minuetes then stop the server and disable the config!");
					DeletedGridsNotInCorrectSector = 0;
				}
			}
			catch (Exception e)
			{
				Log.Warn(e, $"Boundary Thread Crashed!");
			}
			finally { ScanReady = true; }
		}
		private void ScanGrids()
        {
            // Only the biggest grid in each physical group is checked; the result applies to every
            // grid in the group.
            PreviousGridCount = MyCubeGridGroups.Static.Physical.Groups.Count;
            foreach (MyGroups<MyCubeGrid, MyGridPhysicalGroupData>.Group group in MyCubeGridGroups.Static.Physical.Groups)
            {
                if (group.Nodes.Count == 0) continue;

                GridUtilities.OraganizeGridCollection(group, out List<MyCubeGrid> AllGrids, out MyCubeGrid BiggestGrid);

                if (BiggestGrid == null || !BiggestGrid.InScene || BiggestGrid.MarkedForClose || BiggestGrid.Closed)
                    continue;

                // Economy trade stations are never moved or pushed.
                if (IsGridStation(BiggestGrid)) continue;
                //Group of grids is ready to be scanned here.
                if(Config.ServerType == Server.ServerType.SyncedSectored) GridScanned(BiggestGrid,AllGrids);
                //If gate does exist
                GateSystem.GridScanned(BiggestGrid, AllGrids);
                    
            }
        }

		public void GridScanned(MyCubeGrid BiggestGrid, List<MyCubeGrid> AllGrids)
		{
			//This is the center position of the entire grid group.
			Vector3D EntityPosition = BiggestGrid.PositionComp.WorldAABB.Center;
			//This is the sector that EntityPosition is on
			Sector PositionSector = RegionHandler.GetSector(EntityPosition);


			//Close all grids at positions that should not be here. Its usefulfor things like radium drops at server start, or old grids that just need distroyed.
			if (Config.WipeGridsInIncorrectSectorsOnStartup)
			{	
				// The startup wipe closes every group outside this server's sectors before any
				// transfer logic runs.
				if (PositionSector.ServerID != Config.ServerID)
				{	
					DeletedGridsNotInCorrectSector++;
					GridUtilities.CloseAllGrids(AllGrids);
					return;
				}
			}
			//This is the closest sector that EntityPosition is closest to on this server.
			Sector ClosestSector = RegionHandler.GetNearestSectorOnThisServer(EntityPosition);

			//Grid does not belong on this server
			if (PositionSector.ServerID != Config.ServerID && !BiggestGrid.MarkedForClose )
			{	//Server does not allow outbound npc grids.
				// NPC-owned groups are closed, not transferred, when outbound NPC transfers are
				// disabled.
				if (!ServerConfig.AllowOutboundNPCTransfers && GridUtilities.IsOwnerNPC(BiggestGrid))
				{
					GridUtilities.CloseAllGrids(AllGrids,"Not allowed OutBound NPC Grids!");
					return;
				}

                List<ulong> PlayerIDs = GridUtilities.GetSteamIdsInGrids(AllGrids);
				// The whole group is transferred only if the target server accepts every Steam id
				// aboard.
				if (OnlineServerSync.CanJoin(PositionSector.ServerID, PlayerIDs, out OnlineServerSync.FailedJoinMessage Message))
				{
					//Send the grid to its sector
					TransportSystem.RequestGridTransfer(AllGrids, PositionSector, EntityPosition);
				}
                else
				{
					//Push grid into correct direction.
					Vector3D DirectionalVector;

					//Current sector is child and parent equals parent sector
					Sector Parent = RegionHandler.GetParentSector(PositionSector);
					// When the fallback sector is the parent of the target child sector, push
					// straight away from the child's centre. Otherwise push toward the nearest
					// sector on this server.
					if (Parent != null && ClosestSector.Equals(Parent))
					{
						DirectionalVector = -Vector3D.Normalize(PositionSector.GetCenter() - EntityPosition);
					}
                    else
						DirectionalVector = Vector3D.Normalize(ClosestSector.GetCenter() - EntityPosition);

					//Figure out force to target velocity basedon mass
					Vector3D Velocity = BiggestGrid.Physics.LinearVelocity;
					// Without this, a stationary grid would have zero speed and so zero force.
					if (Vector3D.IsZero(Velocity))
						Velocity += DirectionalVector;

					// The force scales with speed and mass, so heavier or faster grids get a
					// proportionally larger push against their motion.
					Vector3 Force = DirectionalVector * Velocity.Length() * BiggestGrid.Physics.Mass * 90;
					Force += BiggestGrid.Physics.LinearAcceleration.Length() * BiggestGrid.Physics.Mass * 60; // X2 is goal of push speed || 60 that should be 1 second in Space Engineers

					try
					{
						// The physics call is wrapped in try/catch so that one grid failing does
						// not end the scan of the other groups.
						BiggestGrid.Physics?.AddForce(MyPhysicsForceType.APPLY_WORLD_FORCE, Force, BiggestGrid.Physics.CenterOfMassWorld, Vector3.Zero);
					}
					catch (Exception e)
					{
						Log.Error(BiggestGrid.DisplayName + " : " + e.ToString());
					}
				}

			}
			else
			{
				// Both sectors belong to this server but differ. The player loop here only skips
				// offline players and does nothing else.
				if (PositionSector.ServerID == ClosestSector.ServerID && !PositionSector.Equals(ClosestSector))
				{
					List<PlayerItem> players = GridUtilities.GetPlayersInGrids(AllGrids);	
					foreach (PlayerItem item in players)
					{
						if (!MySession.Static.Players.IsPlayerOnline(item.IdentityID)) continue;
					}
				}
			}
		}

		private void ScanCharacters()
		{
            // Characters are only handed off on SyncedSectored servers.
            if (Config.ServerType != Server.ServerType.SyncedSectored) return;
			foreach (MyCharacter character in MyEntities.GetEntities().OfType<MyCharacter>())
			{
				if (!character.InScene || character.MarkedForClose || character.IsDead || character.IsBot || string.IsNullOrEmpty(character.DisplayName) || !character.GetPlayerId(out var Identity) || Identity.SteamId == 0) continue;


				//Scan the character
				CharacterScanned(character);
			}

		}

        public void CharacterScanned(MyCharacter Character)
        {
			Vector3D CharacterPosition = Character.PositionComp.GetPosition();
			Sector EntitySector = RegionHandler.GetSector(CharacterPosition);
			Sector ClosestSector = RegionHandler.GetNearestSectorOnThisServer(CharacterPosition);


			//On this server
			if (EntitySector.ServerID == Config.ServerID || Character.MarkedForClose) return;
			if(Config.WipeGridsInIncorrectSectorsOnStartup)
            {
				DeletedCharactersNotInCorrectSector++;
				Character.Close();
				return;
			}
			//Check if Physical grids are near character within 50m
			BoundingSphereD sphere = new BoundingSphereD(CharacterPosition, 50);
			var ents = new List<MyEntity>();
			MyGamePruningStructure.GetAllEntitiesInSphere(ref sphere, ents, MyEntityQueryType.Both);

			// A character within 50 m of any grid is left alone; the grid scan is expected to move
			// that character with the grid.
			if(ents.OfType<MyCubeGrid>().Count() > 0) return;

			//Send the character to its sector
			if (Character.GetPlayerId(out var Identity) && OnlineServerSync.CanJoin(EntitySector.ServerID, Identity.SteamId, out OnlineServerSync.FailedJoinMessage Message))
			{
				
				// The local character is closed right after the transfer request, so it never
				// exists on both servers at once.
				TransportSystem.RequestCharacterTransfer(Character,EntitySector);

				Character.Close();
			}
			else
			{
				//Push character into correct direction.
				Vector3D DirectionalVector;

				//Current sector is child and parent equals parent sector
				Sector Parent = RegionHandler.GetParentSector(EntitySector);
				if (Parent != null && ClosestSector.Equals(Parent))
				{
					DirectionalVector = -Vector3D.Normalize(EntitySector.GetCenter() - CharacterPosition);
				}
				else
					DirectionalVector = Vector3D.Normalize(ClosestSector.GetCenter() - CharacterPosition);


				// Force is applied on the game thread. The +10 keeps the push nonzero for a still
				// character, and the jetpack is switched off so thrust cannot cancel the push.
				MyAPIGateway.Utilities.InvokeOnGameThread(delegate
				{
					//Figure out force to target velocity basedon mass
					Vector3D Velocity = DirectionalVector * (Character.Physics.LinearVelocity.Length() + 10) * Character.Physics.Mass * 60 * 1.5;
					Velocity += Character.Physics.LinearAcceleration.Length() *  Character.Physics.Mass *  60; // X2 is goal of push speed || 60 that should be 1 second in Space Engineers

					Character.Components.Get<MyCharacterJetpackComponent>()?.TurnOnJetpack(false, false, false);
					Character.Physics?.AddForce(MyPhysicsForceType.APPLY_WORLD_FORCE, Velocity, Character.PositionComp.WorldAABB.Center, Vector3.Zero);
				});
			}
		}

		#endregion GridAndCharacterScan

		public static bool IsGridStation(MyCubeGrid BiggestGrid)
		{
			// Non-static grids return false here before the economy lookup, so only static grids
			// can be treated as stations.
			if (!BiggestGrid.IsStatic) return false;
			// Economy session is fetched lazily in case this runs before ServerInitilized has set
			// it.
			if (EconSession == null)
			{
				EconSession = MySession.Static.GetComponent<MySessionComponentEconomy>();
			}
			if (EconSession.IsGridStation(BiggestGrid.EntityId)) return true;
			return false;
		}
		private static void GenerateObjects(MyProceduralWorldGenerator __instance, ref List<MyObjectSeed> list, HashSet<MyObjectSeedParams> existingObjectsSeeds)
		{
			if (RegionHandler.ThisServer.SelectedServerType != Server.ServerType.SyncedSectored) return;

			// Iterates backward so RemoveAt does not shift entries that are still to be checked.
			for (int i = list.Count - 1; i >= 0; i--)
			{
				MyStation station = list[i].UserData as MyStation;
				if (!RegionHandler.IsOnThisServer(station.Position))
				{
					Log.Info($"Prevented Spawning & duping of {station.PrefabName} @ {station.Position} because it was in another server! ");
					list.RemoveAt(i);
				}
			}
        }

        private static void ShouldGenerate(Boolean __result, MyEntityTracker __instance, bool trackStatic)
        {
            __result = true;
        }
    }
}
