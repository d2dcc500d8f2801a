/*
 * Declares WarpCommands, a class whose only member is an empty parameterless constructor.
 */
using Sandbox.Definitions;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities;
using Sandbox.Game.World;
using Sandbox.ModAPI;
using VRage.Game.Entity;
using Nexus.DataStructures;
using Sandbox.Game.SessionComponents;
using VRage.Game.ObjectBuilders.ComponentSystem;
using VRage.Game;
using VRageMath;
using VRage.ObjectBuilders;

namespace Nexus.Commands
{
    public class WarpCommands
    {
        public WarpCommands()
        {
            
        }
    }
}
