// Stand-in for the game's respawn system and admin/medical screens (SpaceEngineers.Game.World,
// SpaceEngineers.Game.GUI, Sandbox.Game.Gui, Sandbox.Game.Entities respawn components) as the Nexus
// plug-in calls them. Methods the plug-in patches or finds by name keep the game's parameter lists.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Cube;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using VRage.Game.Components;
using VRage.Game.Entity;
using VRage.Game.ModAPI;
using VRageMath;

namespace VRage.Game
{
    /// <summary>
    /// Imitates respawn lookup in memory: GetAvailableRespawnPoints scans every fat block of every
    /// grid and lists those whose MyRespawnComponent lets the identity spawn, in a ClearToken whose
    /// Dispose empties the list. The screen handlers are empty; AdminSettingsChanged only records
    /// the sender's settings in MySession.Static.RemoteAdminSettings.
    /// </summary>
    public static class MyFontEnum
    {
        public const string White = "White";
        public const string Red = "Red";
        public const string Blue = "Blue";
        public const string Green = "Green";
    }
}

namespace Sandbox.Game.Entities
{
    /// <summary>Respawn point of a block (medical room, cryo, survival kit).</summary>
    public class MyEntityRespawnComponentBase : MyEntityComponentBase
    {
    }

    public class MyRespawnComponent : MyEntityRespawnComponentBase
    {
        public new MyTerminalBlock Entity => base.Entity as MyTerminalBlock;
        public bool SpawnWithoutOxygen { get; set; } = true;
        public float OxygenLevel { get; set; } = 1f;
        public float GetOxygenLevel() => OxygenLevel;

        public MatrixD GetSpawnPosition()
        {
            var m = Entity.WorldMatrix;
            m.Translation += m.Up * 1.0;
            return m;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool CanPlayerSpawn(long playerId, bool acceptPublicRespawn)
        {
            // acceptPublicRespawn is ignored: only the owner of a working block or a member of the
            // owner's faction may spawn, so sharing settings never open a point here.
            var block = Entity as MyCubeBlock;
            if (block == null || !block.IsWorking) return false;
            if (block.OwnerId == playerId) return true;
            var faction = MySession.Static.Factions.GetPlayerFaction(playerId);
            return faction != null && faction.IsMember(block.OwnerId);
        }
    }
}

namespace VRage.Game.Entity
{
    public static class MyEntityExtensions
    {
        public static MyEntity GetTopMostParent(this MyEntity entity)
        {
            while (entity.Parent != null) entity = entity.Parent;
            return entity;
        }
    }
}

namespace SpaceEngineers.Game.World
{
    /// <summary>A list that is cleared when its token is disposed.</summary>
    public struct ClearToken<T> : IDisposable
    {
        private List<T> m_list;
        public List<T> List { get => m_list ?? (m_list = new List<T>()); set => m_list = value; }
        public void Dispose() => m_list?.Clear();
    }

    /// <summary>Respawn logic: identities for new players, the respawn points a player may use.</summary>
    public class MySpaceRespawnComponent
    {
        public static MySpaceRespawnComponent Static { get; set; } = new MySpaceRespawnComponent();

        public class MyRespawnPointInfo
        {
            public long MedicalRoomId;
            public long MedicalRoomGridId;
            public string MedicalRoomName;
            public Vector3D MedicalRoomPosition;
            public Vector3D MedicalRoomUp;
            public Vector3 MedicalRoomVelocity;
            public long OwnerId;
            public float OxygenLevel;
            public Vector3D PrefferedCameraPosition;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public MyIdentity CreateNewIdentity(string identityName, MyPlayer.PlayerId playerId, string modelName, bool initialPlayer = false)
            => MySession.Static.Players.CreateNewIdentity(identityName, modelName, null, initialPlayer);

        /// <summary>Respawn blocks in the world the identity may spawn at.</summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ClearToken<MyRespawnPointInfo> GetAvailableRespawnPoints(long? identityId, bool includePublicSpawns, bool cleanupCache = false)
        {
            // cleanupCache is ignored and nothing is cached; each call scans all entities anew.
            var token = new ClearToken<MyRespawnPointInfo>();
            foreach (var block in MyEntities.GetEntities().OfType<MyCubeGrid>().SelectMany(g => g.GetFatBlocks()))
            {
                var respawn = block.Components.Get<MyEntityRespawnComponentBase>() as MyRespawnComponent;
                if (respawn == null || !identityId.HasValue || !respawn.CanPlayerSpawn(identityId.Value, includePublicSpawns)) continue;
                token.List.Add(new MyRespawnPointInfo
                {
                    MedicalRoomId = block.EntityId, MedicalRoomGridId = block.CubeGrid.EntityId, MedicalRoomName = (block as MyTerminalBlock)?.CustomName,
                    MedicalRoomPosition = block.PositionComp.GetPosition(), MedicalRoomUp = block.WorldMatrix.Up, OwnerId = block.OwnerId, OxygenLevel = respawn.GetOxygenLevel()
                });
            }
            return token;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SpawnInCockpit(long identityId, MyCockpit cockpit) { }
    }
}

namespace SpaceEngineers.Game.GUI
{
    public class MyGuiScreenMedicals
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void RefreshRespawnPointsRequest() { }
    }
}

namespace Sandbox.Game.Gui
{
    public class MyGuiScreenAdminMenu
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void AdminSettingsChanged(AdminSettingsEnum settings)
        {
            var sender = VRage.Network.MyEventContext.Current.Sender.Value;
            MySession.Static.RemoteAdminSettings[sender] = settings;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void AdminSettingsChangedClient(AdminSettingsEnum settings, ulong steamId) { }
    }
}
