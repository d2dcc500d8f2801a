/*
 * Provides an admin-only lobby chat command that takes the grids GridUtilities.FindGridList
 * returns for the calling player's character and reports the EntityId of the one with the most
 * blocks. The result is written to the log at warning level and also sent back as the chat reply.
 */
using System.Collections.Generic;
using Nexus.BoundarySystem;
using Nexus.Config;
using Nexus.Utilities;
using NLog;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using Torch.Commands;
using Torch.Commands.Permissions;
using VRage.Game.ModAPI;


namespace Nexus.ChatCommands
{
    [Category("Lobby")]
    public class ChatLobbyCommands : CommandModule
    {
        private static readonly Logger Log = LogManager.GetLogger("NexusLobbyChat");
        private Main Plugin => (Main)Context.Plugin;

        [Command("GetID", "Gets the IdentityID of the grid you are looking at")]
        [Permission(MyPromoteLevel.Admin)]
        public void GetGridID()
        {
            // Needs a player and at least one grid found; otherwise it replies and returns.
            if (Context.Player == null)
            {
                Context.Respond("This command must be run by a player.");
                return;
            }

            List<MyCubeGrid> myGridList = GridUtilities.FindGridList(null, Context.Player.Character as MyCharacter, true);
            if (myGridList.Count == 0)
            {
                Context.Respond("No grid found.");
                return;
            }

            // Seeds the running maximum with the first grid, which the count check above
            // guarantees exists.
            MyCubeGrid myCubeGrid = myGridList[0];

            // Keeps the grid with most blocks; on a tie the earlier one wins.
            for(int i = 0; i < myGridList.Count; i++)
            {
                // For block counts 12, 80 and 35, the loop picks the 80-block grid.
                if(myGridList[i].BlocksCount > myCubeGrid.BlocksCount)
                {
                    myCubeGrid = myGridList[i];
                }
            }

            // The value reported is the grid's EntityId.
            string status = $"Biggest GridID: {myCubeGrid.EntityId}";
            Log.Warn(status);
            Context.Respond(status);
           
            
        }  
   }
}
