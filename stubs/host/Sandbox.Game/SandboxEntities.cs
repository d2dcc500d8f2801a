// Stand-in for the game's entities (grids, blocks, characters, planets, safe zones), the entity list,
// the spatial queries and grid groups (Sandbox.Game.Entities and neighbours, SpaceEngineers.Game
// blocks) as the Nexus plug-in calls them. Entities are plain objects in a list: no simulation.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Sandbox.Common.ObjectBuilders;
using Sandbox.Definitions;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Cube;
using Sandbox.Game.GameSystems;
using Sandbox.Game.World;
using VRage;
using VRage.Game;
using VRage.Game.Components;
using VRage.Game.Entity;
using VRage.Game.ModAPI;
using VRage.Groups;
using VRage.Game.ModAPI.Ingame;
using VRage.ObjectBuilders;
using VRage.Utils;
using VRageMath;

namespace Sandbox.Game.Entities
{
    /// <summary>The session's entity list.</summary>
    public static class MyEntities
    {
        private static readonly ConcurrentDictionary<long, MyEntity> m_entities = new ConcurrentDictionary<long, MyEntity>();

        public static bool IgnoreMemoryLimits { get; set; }
        public static event Action<MyEntity> OnEntityCreate;
        public static event Action<MyEntity> OnEntityAdd;
        public static event Action<MyEntity> OnEntityDelete;
        public static event Action<MyEntity> OnEntityRemove;

        public static HashSet<MyEntity> GetEntities() => new HashSet<MyEntity>(m_entities.Values.Where(e => !e.Closed));
        public static bool EntityExists(long entityId) => m_entities.TryGetValue(entityId, out var e) && !e.Closed;
        public static MyEntity GetEntityById(long entityId, bool allowClosed = false) => m_entities.TryGetValue(entityId, out var e) && (allowClosed || !e.Closed) ? e : null;
        public static bool TryGetEntityById(long entityId, out MyEntity entity, bool allowClosed = false) => (entity = GetEntityById(entityId, allowClosed)) != null;
        public static bool TryGetEntityById<T>(long entityId, out T entity, bool allowClosed = false) where T : MyEntity
        {
            entity = GetEntityById(entityId, allowClosed) as T;
            return entity != null;
        }

        /// <summary>Gives the entity an id (a fresh one when 0 or in use) and adds it to the list.</summary>
        public static void Add(MyEntity entity, bool insertIntoScene = true)
        {
            if (entity.EntityId == 0 || (m_entities.TryGetValue(entity.EntityId, out var old) && old != entity && !old.Closed))
                entity.EntityId = MyEntityIdentifier.AllocateId();
            else MyEntityIdentifier.MarkIdUsed(entity.EntityId);
            OnEntityCreate?.Invoke(entity);
            m_entities[entity.EntityId] = entity;
            entity.InScene = insertIntoScene;
            entity.OnClose += e => { m_entities.TryRemove(e.EntityId, out _); OnEntityRemove?.Invoke(e); OnEntityDelete?.Invoke(e); };
            if (entity is MyCubeGrid grid) MyCubeGridGroups.Static.Physical.AddNode(grid);
            OnEntityAdd?.Invoke(entity);
        }

        public static MyEntity CreateFromObjectBuilder(MyObjectBuilder_EntityBase builder, bool fadeIn = false)
        {
            MyEntity entity;
            switch (builder)
            {
                case MyObjectBuilder_CubeGrid g: entity = new MyCubeGrid(g); break;
                case MyObjectBuilder_Character c: entity = new MyCharacter(c); break;
                default: entity = new MyEntity(); break;
            }
            entity.EntityId = builder.EntityId;
            entity.Name = builder.Name;
            if (builder.PositionAndOrientation.HasValue) entity.WorldMatrix = builder.PositionAndOrientation.Value.GetMatrix();
            return entity;
        }

        public static MyEntity CreateFromObjectBuilderAndAdd(MyObjectBuilder_EntityBase builder, bool fadeIn)
        {
            var entity = CreateFromObjectBuilder(builder, fadeIn);
            Add(entity);
            return entity;
        }

        /// <summary>Creates the entity and calls back with it; the stand-in creates it at once.</summary>
        public static MyEntity CreateFromObjectBuilderParallel(MyObjectBuilder_EntityBase builder, bool addToScene = false, Action<MyEntity> completionCallback = null, MyEntity entity = null, MyEntity relativeSpawner = null, Vector3D? relativeOffset = null, bool checkPosition = false, bool fadeIn = false)
        {
            // The entity, spawner, offset and checkPosition arguments are ignored, and the
            // callback runs before this returns; the game builds the entity on a worker thread and
            // calls back later.
            entity = CreateFromObjectBuilder(builder, fadeIn);
            if (addToScene) Add(entity);
            completionCallback?.Invoke(entity);
            return entity;
        }

        /// <summary>Gives the builder (and its blocks) new entity ids.</summary>
        public static void RemapObjectBuilder(MyObjectBuilder_EntityBase builder)
        {
            builder.EntityId = MyEntityIdentifier.AllocateId();
            if (builder is MyObjectBuilder_CubeGrid grid)
                foreach (var block in grid.CubeBlocks) if (block.EntityId != 0) block.EntityId = MyEntityIdentifier.AllocateId();
        }

        /// <summary>The nearest point to basePos (searched outward on a spiral of spheres) whose sphere of radius touches no entity.</summary>
        public static Vector3D? FindFreePlace(Vector3D basePos, float radius, int maxTestCount = 20, int testsPerDistance = 5, float stepSize = 1f)
        {
            var mat = MatrixD.CreateTranslation(basePos);
            return FindFreePlace(ref mat, Vector3D.Up, radius, maxTestCount, testsPerDistance, stepSize);
        }

        public static Vector3D? FindFreePlace(ref MatrixD matrix, Vector3D axis, float radius, int maxTestCount = 20, int testsPerDistance = 5, float stepSize = 1f)
        {
            var basePos = matrix.Translation;
            var perpendicular = Vector3D.CalculatePerpendicularVector(Vector3D.IsZero(axis) ? Vector3D.Up : axis);
            for (int i = 0; i < maxTestCount; i++)
            {
                // Here a candidate counts as free when no entity's world box lies within radius of
                // it; the game also tests voxels and physics shapes.
                double distance = i == 0 ? 0 : radius * stepSize * (1 + i / Math.Max(1, testsPerDistance));
                double angle = i * 2 * Math.PI / Math.Max(1, testsPerDistance);
                var offset = perpendicular * Math.Cos(angle) + Vector3D.Normalize(Vector3D.Cross(axis, perpendicular)) * Math.Sin(angle);
                var candidate = basePos + offset * distance;
                var sphere = new BoundingSphereD(candidate, radius);
                var hits = new List<MyEntity>();
                MyGamePruningStructure.GetAllEntitiesInSphere(ref sphere, hits);
                if (hits.Count == 0) return candidate;
            }
            return null;
        }
    }

    /// <summary>Spatial queries over the entity list by world box.</summary>
    public static class MyGamePruningStructure
    {
        /// <summary>
        /// The query type is ignored here, so every entity is tested, whereas the game uses it to
        /// choose dynamic, static or both kinds.
        /// </summary>
        public static void GetAllEntitiesInSphere(ref BoundingSphereD sphere, List<MyEntity> result, MyEntityQueryType qtype = MyEntityQueryType.Both)
        {
            foreach (var e in MyEntities.GetEntities())
            {
                var box = e.PositionComp.WorldAABB;
                var closest = Vector3D.Min(Vector3D.Max(sphere.Center, box.Min), box.Max);
                if (Vector3D.Distance(closest, sphere.Center) <= sphere.Radius) result.Add(e);
            }
        }

        public static void GetAllEntitiesInOBB(ref MyOrientedBoundingBoxD obb, List<MyEntity> result, MyEntityQueryType qtype = MyEntityQueryType.Both)
        {
            foreach (var e in MyEntities.GetEntities())
            {
                var p = e.PositionComp.GetPosition();
                // Only the entity's position is tested here, so an entity whose bounds overlap the
                // box but whose origin lies outside it is left out; the game's query tests the
                // bounds.
                if (obb.Contains(ref p) == ContainmentType.Contains) result.Add(e);
            }
        }
    }

    public class MyGridPhysicalGroupData { }

    public class MyCubeGridGroups
    {
        public static MyCubeGridGroups Static { get; set; } = new MyCubeGridGroups();
        public readonly MyGroups<MyCubeGrid, MyGridPhysicalGroupData> Physical = new MyGroups<MyCubeGrid, MyGridPhysicalGroupData>();
    }

    /// <summary>A grid of blocks.</summary>
    public class MyCubeGrid : MyEntity
    {
        private readonly List<MySlimBlock> m_blocks = new List<MySlimBlock>();
        public List<long> BigOwners { get; } = new List<long>();
        public bool IsStatic { get; set; }
        public MyCubeSize GridSizeEnum { get; set; }
        public int BlocksCount => m_blocks.Count;
        public MyGridJumpDriveSystem JumpSystem { get; }

        public MyCubeGrid()
        {
            Physics = new MyPhysicsComponentBase();
            JumpSystem = new MyGridJumpDriveSystem(this);
        }

        public MyCubeGrid(MyObjectBuilder_CubeGrid builder) : this()
        {
            DisplayName = builder.DisplayName;
            IsStatic = builder.IsStatic;
            GridSizeEnum = builder.GridSizeEnum;
            Physics.LinearVelocity = builder.LinearVelocity;
            Physics.AngularVelocity = builder.AngularVelocity;
            foreach (var block in builder.CubeBlocks) AddBlock(block);
        }

        /// <summary>Adds a block from its builder; terminal blocks become fat blocks.</summary>
        public MySlimBlock AddBlock(MyObjectBuilder_CubeBlock builder)
        {
            MyCubeBlock fat = null;
            switch (builder)
            {
                case MyObjectBuilder_Cockpit c: fat = new MyCockpit(c); break;
                case MyObjectBuilder_TerminalBlock t: fat = new MyTerminalBlock(t); break;
            }
            var slim = new MySlimBlock(this, builder, fat);
            if (fat != null) { fat.CubeGrid = this; fat.SlimBlock = slim; fat.Parent = this; fat.OwnerId = builder.Owner; }
            m_blocks.Add(slim);
            // Here every block owner is added in the order first met; in the game BigOwners holds
            // only the identities owning the most blocks.
            if (builder.Owner != 0 && !BigOwners.Contains(builder.Owner)) BigOwners.Add(builder.Owner);
            return slim;
        }

        public HashSet<MySlimBlock> GetBlocks() => new HashSet<MySlimBlock>(m_blocks);
        public IEnumerable<MyCubeBlock> GetFatBlocks() => m_blocks.Where(b => b.FatBlock != null).Select(b => b.FatBlock).ToList();

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Teleport(MatrixD worldMatrix, object source = null, bool ignoreAssert = false)
        {
            base.Teleport(worldMatrix, source, ignoreAssert);
        }

        public override void Close()
        {
            MyCubeGridGroups.Static.Physical.RemoveNode(this);
            base.Close();
        }

        public override MyObjectBuilder_EntityBase GetObjectBuilder(bool copy = false)
        {
            var builder = new MyObjectBuilder_CubeGrid
            {
                EntityId = EntityId, Name = Name, DisplayName = DisplayName, IsStatic = IsStatic, GridSizeEnum = GridSizeEnum,
                PositionAndOrientation = new MyPositionAndOrientation(WorldMatrix),
                LinearVelocity = Physics?.LinearVelocity ?? Vector3.Zero, AngularVelocity = Physics?.AngularVelocity ?? Vector3.Zero
            };
            foreach (var block in m_blocks) builder.CubeBlocks.Add(block.GetObjectBuilder());
            return builder;
        }
    }

    /// <summary>Grid parts that update with the grid.</summary>
    public abstract class MyUpdateableGridSystem
    {
        protected MyUpdateableGridSystem(MyCubeGrid grid) { Grid = grid; }
        protected MyCubeGrid Grid { get; }
    }
}

namespace Sandbox.Game.GameSystems
{
    using Sandbox.Game.Entities;

    /// <summary>Jump drives of a grid: a jump request from a client, then the jump itself.</summary>
    public class MyGridJumpDriveSystem : MyUpdateableGridSystem
    {
        public MyGridJumpDriveSystem(MyCubeGrid grid) : base(grid) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OnRequestJumpFromClient(Vector3D jumpTarget, long userId, float jumpDriveDelay, long? driveEntityId = null)
        {
            // The jump happens at once here, with the delay, user and drive ignored; in the game a
            // jump first counts down and checks the drives.
            PerformJump(jumpTarget);
        }

        public void RequestJump(Vector3D jumpTarget, long userId, float jumpDriveDelay = 0) => OnRequestJumpFromClient(jumpTarget, userId, jumpDriveDelay);

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void PerformJump(Vector3D jumpTarget)
        {
            var matrix = Grid.WorldMatrix;
            matrix.Translation = jumpTarget;
            Grid.Teleport(matrix);
        }
    }
}

namespace Sandbox.Game.Entities.Cube
{
    using Sandbox.Game.Entities;

    public class MySlimBlock
    {
        private readonly MyObjectBuilder_CubeBlock m_builder;
        public MyCubeGrid CubeGrid { get; }
        public MyCubeBlock FatBlock { get; }
        public long OwnerId => m_builder.Owner;
        public long BuiltBy => m_builder.BuiltBy;
        public MySlimBlock(MyCubeGrid grid, MyObjectBuilder_CubeBlock builder, MyCubeBlock fatBlock) { CubeGrid = grid; m_builder = builder; FatBlock = fatBlock; }
        public MyObjectBuilder_CubeBlock GetObjectBuilder() => FatBlock?.GetObjectBuilderCubeBlock() ?? m_builder;
    }

    public class MyTerminalBlock : MyCubeBlock
    {
        public string CustomName { get; set; }
        public string CustomData { get; set; } = "";
        public MyTerminalBlock() { }
        public MyTerminalBlock(MyObjectBuilder_TerminalBlock builder) : base(builder) { CustomName = builder.CustomName; CustomData = builder.CustomData ?? ""; }
    }
}

namespace Sandbox.Game.Entities
{
    using Sandbox.Game.Entities.Cube;

    /// <summary>A functional block: an entity on a grid.</summary>
    public class MyCubeBlock : MyEntity
    {
        /// <summary>
        /// This is the builder passed in, not a copy, so GetObjectBuilderCubeBlock returns the same
        /// object each time, and MyCockpit writes its pilot into it.
        /// </summary>
        protected readonly MyObjectBuilder_CubeBlock Builder;
        public MyCubeGrid CubeGrid { get; internal set; }
        public MySlimBlock SlimBlock { get; internal set; }
        public long OwnerId { get; set; }
        public bool IsWorking { get; set; } = true;
        public bool IsFunctional { get; set; } = true;
        public MyCubeBlockDefinition BlockDefinition { get; set; }
        public MyCubeBlock() { }
        public MyCubeBlock(MyObjectBuilder_CubeBlock builder)
        {
            Builder = builder;
            EntityId = builder.EntityId;
            BlockDefinition = new MyCubeBlockDefinition { Id = new MyDefinitionId(builder.GetType().Name, builder.SubtypeName) };
        }
        public virtual MyObjectBuilder_CubeBlock GetObjectBuilderCubeBlock(bool copy = false) => Builder;
    }

    public class MyCockpit : MyTerminalBlock
    {
        public MyCharacter Pilot { get; set; }
        public MyCockpit() { }
        public MyCockpit(MyObjectBuilder_Cockpit builder) : base(builder)
        {
            if (builder.Pilot != null) { Pilot = new MyCharacter(builder.Pilot) { Parent = this }; }
        }
        public override MyObjectBuilder_CubeBlock GetObjectBuilderCubeBlock(bool copy = false)
        {
            var ob = (MyObjectBuilder_Cockpit)base.GetObjectBuilderCubeBlock(copy);
            ob.Pilot = Pilot?.GetObjectBuilder() as MyObjectBuilder_Character;
            return ob;
        }
    }

    public class MySafeZone : MyEntity
    {
        public readonly List<long> Entities = new List<long>();
    }

    public class MyStation
    {
        public Vector3D Position;
        public string PrefabName;
    }

    public class MyPlanet : MyEntity { }
}

namespace Sandbox.Game.Entities.Planet
{
    using Sandbox.Game.Entities;

    public static class MyPlanets
    {
        private static readonly List<MyPlanet> m_planets = new List<MyPlanet>();
        /// <summary>
        /// Nothing here adds planets, so this stays empty unless a caller adds to the returned
        /// list.
        /// </summary>
        public static List<MyPlanet> GetPlanets() => m_planets;
    }
}

namespace Sandbox.Game
{
    using Sandbox.Game.Entities;

    public static class MySessionComponentSafeZones
    {
        public static readonly List<MySafeZone> SafeZones = new List<MySafeZone>();
    }
}

namespace Sandbox.Game.Entities.Character
{
    using Sandbox.Game.Entities;

    public class MyCharacter : MyEntity, IMyCharacter
    {
        public MyCharacter()
        {
            Physics = new MyPhysicsComponentBase { Mass = 100 };
            Components.Add(new Components.MyCharacterJetpackComponent());
        }

        public MyCharacter(MyObjectBuilder_Character builder) : this()
        {
            EntityId = builder.EntityId;
            Name = builder.Name;
            m_owningIdentity = builder.OwningPlayerIdentityId ?? 0;
            Physics.LinearVelocity = builder.LinearVelocity;
            if (builder.PositionAndOrientation.HasValue) WorldMatrix = builder.PositionAndOrientation.Value.GetMatrix();
            DisplayName = Sandbox.Game.World.MySession.Static?.Players.TryGetIdentity(m_owningIdentity)?.DisplayName;
        }

        private long m_owningIdentity;
        public bool IsDead { get; set; }
        public bool IsBot { get; set; }
        public bool IsSitting => Parent is MyCockpit;
        public MyEntity RelativeDampeningEntity { get; set; }
        public ulong ControlSteamId => Sandbox.Game.World.MySession.Static?.Players.TryGetSteamId(m_owningIdentity) ?? 0;
        public MyRenderComponent Render { get; } = new MyRenderComponent();

        public long GetPlayerIdentityId() => m_owningIdentity;
        public MyIdentity GetIdentity() => Sandbox.Game.World.MySession.Static?.Players.TryGetIdentity(m_owningIdentity);
        public Sandbox.Game.World.MyPlayer.PlayerId GetClientIdentity() => new Sandbox.Game.World.MyPlayer.PlayerId(ControlSteamId);

        public bool GetPlayerId(out Sandbox.Game.World.MyPlayer.PlayerId playerId)
        {
            playerId = default;
            return Sandbox.Game.World.MySession.Static != null && Sandbox.Game.World.MySession.Static.Players.TryGetPlayerId(m_owningIdentity, out playerId);
        }

        public MatrixD GetHeadMatrix(bool includeY, bool includeX = true, bool forceHeadAnim = false, bool forceHeadBone = false)
        {
            var m = WorldMatrix;
            // A fixed 1.6 above the entity's origin along its up vector, with every argument
            // ignored; the game takes the head from the character's skeleton and animation.
            m.Translation += m.Up * 1.6;
            return m;
        }

        public static MyCharacter CreateCharacter(MatrixD worldMatrix, Vector3 velocity, string characterName, string model, Vector3? colorMask, Sandbox.Definitions.MyBotDefinition botDefinition, bool findNearPos = true, bool AIMode = false, MyCockpit cockpit = null, bool useInventory = true, long identityId = 0, bool addDefaultItems = true)
        {
            var character = new MyCharacter { DisplayName = characterName, m_owningIdentity = identityId };
            character.WorldMatrix = worldMatrix;
            character.Physics.LinearVelocity = velocity;
            character.Parent = cockpit;
            MyEntities.Add(character);
            return character;
        }

        public override MyObjectBuilder_EntityBase GetObjectBuilder(bool copy = false) => new MyObjectBuilder_Character
        {
            EntityId = EntityId, Name = Name, OwningPlayerIdentityId = m_owningIdentity, PositionAndOrientation = new MyPositionAndOrientation(WorldMatrix),
            LinearVelocity = Physics?.LinearVelocity ?? Vector3.Zero, RelativeDampeningEntity = RelativeDampeningEntity?.EntityId ?? 0
        };
    }

    public class MyRenderComponent
    {
        /// <summary>
        /// A fixed box for every character, unlike the game, where the bounds come from the
        /// character's model.
        /// </summary>
        public class MyModel { public BoundingBox BoundingBox = new BoundingBox(new Vector3(-0.5f, 0, -0.5f), new Vector3(0.5f, 1.8f, 0.5f)); }
        private readonly MyModel m_model = new MyModel();
        public MyModel GetModel() => m_model;
    }
}

namespace Sandbox.Game.Entities.Character.Components
{
    public class MyCharacterJetpackComponent : MyEntityComponentBase
    {
        public bool TurnedOn { get; private set; }
        public bool DampenersTurnedOn { get; private set; }
        public void TurnOnJetpack(bool newState, bool fromInit = false, bool fromLoad = false) => TurnedOn = newState;
        public void EnableDampeners(bool enable) => DampenersTurnedOn = enable;
    }
}

namespace Sandbox.Definitions
{
    public struct MyDefinitionId
    {
        /// <summary>
        /// A plain string naming the builder class here, where the game uses an object builder
        /// type.
        /// </summary>
        public string TypeId;
        public MyStringHash SubtypeId;
        public MyDefinitionId(string typeId, string subtype) { TypeId = typeId; SubtypeId = MyStringHash.GetOrCompute(subtype); }
        public string SubtypeName => SubtypeId.String;
    }

    public class MyDefinitionBase { public MyDefinitionId Id; }
    public class MyCubeBlockDefinition : MyDefinitionBase { }
    public class MyBotDefinition : MyDefinitionBase { }
}

namespace SpaceEngineers.Game.Entities.Blocks
{
    using Sandbox.Game.Entities.Cube;

    /// <summary>A panel of buttons; each button has a name.</summary>
    public class MyButtonPanel : MyTerminalBlock
    {
        private readonly Dictionary<int, string> m_buttonNames = new Dictionary<int, string>();

        public string GetButtonName(int index) => m_buttonNames.TryGetValue(index, out var n) ? n : null;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ActivateButton(int index, long userIdentityId) { }
    }
}
