/*
 * Checks a faction ID against the current session's factions. If the session has no faction with
 * that ID, its link is removed through a FactionChatMessage. Otherwise the faction is
 * authenticated with its founder ID, tag and ID.
 */
using Sandbox.Game.Entities.Character;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using Nexus.DataStructures;
using NLog;
using ProtoBuf;

namespace Nexus.Commands
{
    public class DiscordFactionChatSystem
    { 
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public DiscordFactionChatSystem()
        {

        }


        public static void AuthenticationCheck(long FactionID)
        {
            var faction = (MyFaction)MySession.Static.Factions.TryGetFactionById(FactionID);
            var message = new FactionChatMessage();
            if(faction == null)
            {
                message.RemoveFactionLink(FactionID);
            }
            else
            {
                message.AuthenticateFaction(faction.FounderId, faction.Tag, FactionID);
            }    
        }
    }
}
