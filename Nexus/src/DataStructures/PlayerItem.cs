/*
 * A protobuf-serializable snapshot of a player: name, Steam ID, identity IDs, character object
 * builder, toolbar and position. The full constructor also captures the player's current toolbar.
 * GetIdentityID resolves or creates this server's identity and writes it into the character
 * builder. UpdatePlayerToolBar installs the captured toolbar. The parameterless constructor gives
 * protobuf-net an instance to fill.
 */
using NLog;
using ProtoBuf;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Cube;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using System.Collections.Immutable;
using VRage.Game.ModAPI;
using VRageMath;
using Nexus.Utilities;

namespace Nexus.DataStructures
{
    [ProtoContract]
    public class PlayerItem
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        [ProtoMember(1)]
        public string PlayerName { get; private set; }

        [ProtoMember(2)]
        public ulong SteamID { get; private set; }

        [ProtoMember(3)]
        public long IdentityID { get; private set; }

        [ProtoMember(4)]
        public long OldIdentityID { get; private set; }

        [ProtoMember(10)]
        public VRage.Game.MyObjectBuilder_Character CharacterBuilder { get; private set; }

        [ProtoMember(20)]
        public VRage.Game.MyObjectBuilder_Toolbar CharacterToolBar { get; private set; }

        [ProtoMember(30)]
        public Vector3D Position { get; private set; }


        /// <summary>
        /// IsRequired makes protobuf-net always write the value, so false survives a round trip
        /// instead of reverting to the initializer's true.
        /// </summary>
        [ProtoMember(12, IsRequired = true)]
        public bool IsInSeat = true;


        public PlayerItem(
            string Name,
            ulong PlayerSteamID,
            long PlayerIdentityID,
            VRage.Game.MyObjectBuilder_Character Character,
            Vector3D CharacterPos)
        {
            PlayerName = Name;
            SteamID = PlayerSteamID;
            IdentityID = PlayerIdentityID;
            CharacterBuilder = Character;
            Position = CharacterPos;
            // OldIdentityID keeps the ID given at construction, since GetIdentityID later
            // overwrites IdentityID with this server's identity.
            OldIdentityID = IdentityID;

            // The builder is cleared of any relative dampening entity.
            if(CharacterBuilder != null)
                CharacterBuilder.RelativeDampeningEntity = 0;

            SetCharacterToolBar();
        }

        /// <summary>
        /// This constructor leaves IdentityID, OldIdentityID, Position and CharacterToolBar at
        /// their defaults.
        /// </summary>
        public PlayerItem(
            string Name,
            ulong PlayerSteamID,
            VRage.Game.MyObjectBuilder_Character Character)
        {
            PlayerName = Name;
            SteamID = PlayerSteamID;
            CharacterBuilder = Character;

            if (CharacterBuilder != null)
                CharacterBuilder.RelativeDampeningEntity = 0;
        }

        public void SetInSeat(bool value)
        {
            IsInSeat = value;
        }
        /// <summary>
        /// Gets the new IdentityId
        /// </summary>
        /// <returns>Returns the new Identity ID of the player for this server</returns>
        public long GetIdentityID()
        {
            // Looks up this server's identity for the Steam ID; a result of 0 means none exists
            // yet.
            IdentityID = MySession.Static.Players.TryGetIdentityId(SteamID);
            if (IdentityID == 0)
            {
                // Identity creation goes through Utility.InvokeAsync and is awaited for at most
                // 3000 ms. A timeout or a null identity makes the method return 0.
                var task = Utility.InvokeAsync(CreateIdentityForPlayer, "GetIdentityID");
                if (!task.Wait(3000))
                {
                    return 0;
                }
                var identity = task.Result;
                if (identity == null)
                    return 0;
                Log.Info($"Player {SteamID} has been created on this server with an ID {identity.IdentityId}");
                IdentityID = identity.IdentityId;
            }

            long? x = new long?(IdentityID);

            if (CharacterBuilder != null)
            {
                // The character builder is pointed at the resolved identity so it belongs to this
                // server's ID.
                CharacterBuilder.OwningPlayerIdentityId = x;
                foreach(var component in CharacterBuilder.ComponentContainer.Components)
                {
                }
            }

            return IdentityID;
        }


        public void SetCharacterToolBar()
        {
            // The toolbar is looked up by a PlayerId built from the Steam ID. If none is found,
            // CharacterToolBar keeps its current value.
            var Toolbar = MySession.Static.Toolbars.TryGetPlayerToolbar(new MyPlayer.PlayerId(SteamID));
            if (Toolbar != null)
            {
                CharacterToolBar = Toolbar.GetObjectBuilder();
            }
        }

        public void UpdatePlayerToolBar()
        {
            var id = new MyPlayer.PlayerId(SteamID);
            // The old toolbar is removed before the new one is added under the same PlayerId.
            MySession.Static.Toolbars.RemovePlayerToolbar(id);
            var toolbar = new Sandbox.Game.Screens.Helpers.MyToolbar(VRage.Game.MyToolbarType.Character);
            // Initialized from CharacterToolBar, which only SetCharacterToolBar fills.
            toolbar.Init(this.CharacterToolBar, null, true);
            MySession.Static.Toolbars.AddPlayerToolbar(id, toolbar);
        }

        private MyIdentity CreateIdentityForPlayer()
        {
            var Identity = MySession.Static.Players.CreateNewIdentity(PlayerName, null, null, false, false);

            bool addedClient = false;
            // If the Steam ID has no client, one is added for the CreateNewPlayer call and removed
            // again afterward. An existing client is left in place.
            if (!Sandbox.Game.Multiplayer.Sync.Clients.TryGetClient(SteamID, out var client))
            {
                client = Sandbox.Game.Multiplayer.Sync.Clients.AddClient(SteamID, PlayerName);
                addedClient = true;
            }

            if (client == null)
            {
                Log.Error($"Couldnt create client for {SteamID}!");
                return null;
            }

            var Player = MySession.Static.Players.CreateNewPlayer(Identity, new MyPlayer.PlayerId(SteamID), PlayerName, true, true, true, false, "", "");
            
            IdentityID = Identity.IdentityId;
            if (addedClient)
                Sandbox.Game.Multiplayer.Sync.Clients.RemoveClient(SteamID); 
            Log.Error("CreatedNewPlayer!");

            return Identity;
        }


        public PlayerItem()
        {

        }
    }
}
