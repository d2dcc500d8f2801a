/*
 * Moves a player's character to another server and rebuilds it there. On the sending server, the
 * main constructor snapshots the character into a PlayerItem and closes it locally. It then
 * publishes this object as a Character transport message to the sector's server and reports the
 * player's new location through PlayerTransport. On the receiving server, Spawn resolves the
 * identity from the Steam ID, clears its saved characters and spawns the snapshot on the game
 * thread. The static SpawnCharacter is used by grid transfers to place a carried character and
 * match it to the grid's motion.
 */
using Nexus.Commands;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using ProtoBuf;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Character.Components;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using System;
using Nexus.Transport;
using System.Collections.Generic;
using VRage.Game;
using VRage.Game.Entity;
using VRage.ObjectBuilders;
using VRageMath;
using NLog;

namespace Nexus.BoundarySystem
{
    /// <summary>
    /// Only the ProtoMember fields (DisplayName and Player) are serialized; Identity and ID are
    /// rebuilt on the receiving side by Spawn.
    /// </summary>
    [ProtoContract()]
    public class CharacterTransport
    {
        static Logger Log = LogManager.GetCurrentClassLogger();
        [ProtoMember(2)]
        public string DisplayName;

        MyIdentity Identity;
        [ProtoMember(4)]
        public PlayerItem Player;
        MyPlayer.PlayerId ID;
 
        public CharacterTransport( MyCharacter ExistingCharacter, Sector sector, Vector3D? Force = null)
        {
            // With no override position, the character's current world position becomes the
            // position stored in the PlayerItem.
            if(Force == null)
            {
                Force = ExistingCharacter.PositionComp.GetPosition(); 
            }

            var steamId = ExistingCharacter.GetClientIdentity();
            var identity = ExistingCharacter.GetIdentity();
            // Without an identity the constructor stops here: Player stays null, nothing is
            // published and the character is not closed.
            if (identity == null) return;
            DisplayName = identity.DisplayName;

            // The object builder must be taken before Close below, while the character entity
            // still exists.
            Player = new PlayerItem(identity.DisplayName, steamId.SteamId, identity.IdentityId, (ExistingCharacter.GetObjectBuilder() as MyObjectBuilder_Character), Force.Value);
            
            ExistingCharacter.Close(); // remove the character and identity now!

            // The message is addressed to the sector's server and is serialized only after Player
            // has been filled in.
            TransportMessage message = new TransportMessage(sector.ServerID, TransportSystem.TransportType.Character);
            message.SerializeMessage<CharacterTransport>(this);
            Sockets.Publish<TransportMessage>(SubsriptionType.MessageType.TransportSync, message, sector.ServerID);

            PlayerSector PlayerLocation = new PlayerSector(identity.DisplayName, steamId.SteamId, identity.IdentityId);
            List<PlayerSector> PlayerList = new List<PlayerSector>() { PlayerLocation };
            // The sector is cast to ServerNet because SendPlayersTo takes that type.
            PlayerTransport.SendPlayersTo(PlayerList, (ServerNet)sector);
        }



        /// <summary>
        /// Parameterless constructor for the protobuf deserializer; it does no work.
        /// </summary>
        public CharacterTransport()
        {


        }


        // called when server recieves the character
        public void Spawn()
        {
            // The player is looked up by Steam ID alone, so Identity is null if the receiving
            // session has no identity for that Steam ID.
            ID = new MyPlayer.PlayerId(Player.SteamID);
            Identity = MySession.Static.Players.TryGetPlayerIdentity(ID);
            Deserialize();
        }



        private void Deserialize()
        {


            try
            {
                MyObjectBuilder_Character MyCharacter = Player.CharacterBuilder;
                // Zeroing EntityId lets the spawn assign a new entity ID instead of reusing the
                // one from the sending server.
                MyCharacter.EntityId = 0;

                MyAPIGateway.Utilities.InvokeOnGameThread(() =>
                {
                    // Saved characters are cleared before spawning, inside the same game-thread
                    // call, so the spawn follows the clear.
                    CharacterUtilities.ClearSavedCharacters(Identity);
                    CharacterUtilities.SpawnCharacter(MyCharacter, Identity, ID);
                });
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        public static void SpawnCharacter(PlayerItem Player, MyCubeGrid Grid)
        {
            try
            {
                MyObjectBuilder_Character CharacterBuilder = Player.CharacterBuilder;
                // A missing builder returns quietly, while a missing identity is logged as fatal
                // before returning.
                if (CharacterBuilder is null) return;
                MyPlayer.PlayerId ID = new MyPlayer.PlayerId(Player.SteamID);
                MyIdentity Identity = MySession.Static.Players.TryGetPlayerIdentity(ID);
                if (Identity is null)
                {
                    Log.Fatal("Unable to get player identity for user: " + Player.SteamID.ToString() + ". Could be desync?");
                    return;
                }
                
                try
                {
                    MyCharacter character = CharacterUtilities.SpawnCharacter(CharacterBuilder, Identity, ID);

                    if (character is null) throw new Exception("Null character!");
                    // Copying the grid's velocities and making the grid the dampening reference
                    // keeps the character moving with the ship instead of being left behind.
                    character.Physics.LinearVelocity = Grid.Physics.LinearVelocity;
                    character.Physics.AngularVelocity = Grid.Physics.AngularVelocity;
                    character.RelativeDampeningEntity = Grid;

                    // The jetpack is switched on so the character does not fall when placed
                    // outside the grid.
                    character.Components.Get<MyCharacterJetpackComponent>()?.TurnOnJetpack(true, false, false);
                }
                catch (Exception e)
                {
                    Log.Error(e);
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }

        }
    }
}
