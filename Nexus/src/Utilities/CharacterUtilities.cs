using NLog;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using System.Linq;
using VRage.Game;
using VRage.Game.Entity;

namespace Nexus.Utilities
{
    /// <summary>
    /// Creates, removes and hands over player characters. Every method must run on the game
    /// thread except ForceApplyCharacter, which queues itself there.
    /// </summary>
    public static class CharacterUtilities
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public static void ClearSavedCharacters(long IdentityID)
        {
            ClearSavedCharacters(MySession.Static.Players.TryGetIdentity(IdentityID));
        }

        /// <summary>
        /// Closes every character the identity still has in the world and forgets them, so a
        /// character arriving from another server is the only one. A null identity is ignored.
        /// </summary>
        public static void ClearSavedCharacters(MyIdentity Identity)
        {
            if (Identity == null)
                return;

            foreach (long CharacterID in Identity.SavedCharacters.ToList())
            {
                if (MyEntities.GetEntityById(CharacterID) is MyCharacter Character && !Character.MarkedForClose)
                    Character.Close();
                Identity.SavedCharacters.Remove(CharacterID);
            }
        }

        /// <summary>
        /// Spawns the character for the identity and gives the player control of it. Null when the
        /// identity is missing or the builder cannot be created.
        /// </summary>
        public static MyCharacter SpawnCharacter(MyObjectBuilder_Character Builder, MyIdentity Identity, MyPlayer.PlayerId ID)
        {
            if (Builder == null || Identity == null)
                return null;

            Builder.OwningPlayerIdentityId = Identity.IdentityId;
            // An id already used on this server is replaced by a new one.
            if (Builder.EntityId != 0 && MyEntities.EntityExists(Builder.EntityId))
                Builder.EntityId = 0;

            if (!(MyEntities.CreateFromObjectBuilderAndAdd(Builder, false) is MyCharacter Character))
            {
                Log.Error($"Unable to create character for {Identity.DisplayName}!");
                return null;
            }

            SpawnIntoCharacter(ID, Character);
            return Character;
        }

        /// <summary>
        /// Binds the player's identity to the character and, when the player is known, gives them
        /// control of it (or of the cockpit the character sits in).
        /// </summary>
        public static void SpawnIntoCharacter(MyPlayer.PlayerId ID, MyCharacter Character)
        {
            var Identity = MySession.Static.Players.TryGetPlayerIdentity(ID);
            if (Identity == null || Character == null)
                return;

            Identity.ChangeCharacter(Character);
            Identity.SetDead(false);

            if (!MySession.Static.Players.TryGetPlayerById(ID, out MyPlayer Player))
                return;

            MyEntity Controlled = Character.Parent is MyCockpit Cockpit ? (MyEntity)Cockpit : Character;
            MySession.Static.Players.SetControlledEntity(ID, Controlled);
        }

        /// <summary>
        /// On a player's first connection: if their identity already has a living character (spawned
        /// before they arrived) that they do not control, they are given control of it.
        /// </summary>
        public static void ForceApplyCharacter(MyPlayer Player)
        {
            MyAPIGateway.Utilities.InvokeOnGameThread(() =>
            {
                var Character = Player.Identity?.Character;
                if (Character == null || Character.IsDead || Character.MarkedForClose || Player.Character == Character)
                    return;

                Log.Info($"Giving {Player.DisplayName} control of their character!");
                SpawnIntoCharacter(Player.Id, Character);
            }, "ForceApplyCharacter");
        }
    }
}
