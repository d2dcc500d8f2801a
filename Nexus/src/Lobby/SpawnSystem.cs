using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Scripts;
using NLog;
using ProtoBuf;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using VRage.Game;
using VRage.ObjectBuilders.Private;

namespace Nexus.Lobby
{
    /// <summary>
    /// Lobby side of a spawn: sends the spawn request (script, ship and players) to the target
    /// server, which spawns them when it arrives (ServerInitilizer.SpawnRequestEvent), and then
    /// moves the players there.
    /// </summary>
    public class SpawnSystem : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        public override bool NeedsSyncToRun => false;

        public static void SendSpawnRequest(Server Target, NexusScript Script, SpawnShip Ship, List<PlayerItem> Players)
        {
            Log.Info($"Sending {Players.Count} players to spawn on {Target.Name}!");
            new SpawnEventMessage(Script, Ship, Players).Publish(SubsriptionType.MessageType.LobbySpawnPad, Target.ServerID);
            PlayerTransport.SendPlayersTo(Players.Select(x => x.SteamID).ToList(), Target);
        }
    }

    /// <summary>
    /// A ship file sent with a spawn request: the serialized definitions (prefabs or blueprints)
    /// of an .sbc file.
    /// </summary>
    [ProtoContract]
    public class SpawnShip
    {
        [ProtoMember(1)] public string Name;
        [ProtoMember(2)] public byte[] ShipData;

        public SpawnShip() { }

        /// <summary>
        /// Null when the file is missing or is not a definitions file.
        /// </summary>
        public static SpawnShip Load(string FilePath)
        {
            if (!File.Exists(FilePath) || !MyObjectBuilderSerializerKeen.DeserializeXML(FilePath, out MyObjectBuilder_Definitions Definitions))
                return null;
            return new SpawnShip() { Name = Path.GetFileNameWithoutExtension(FilePath), ShipData = Utilities.EntityBase.SerializeOB(Definitions) };
        }
    }
}
