/*
 * Base for sync payload classes. Publish sends the instance itself through Sockets.Publish under
 * the given message type, with ToServerID defaulting to 0. LogDebug writes to this class's logger
 * at Info level.
 */
using Nexus.PubSub;
using NLog;
using Nexus.API;
using ProtoBuf;
using Sandbox.Game;
using Sandbox.ModAPI;
using VRage.Game;
using VRage.ObjectBuilders;
using static Nexus.DataStructures.SubsriptionType;
using static ProtoBuf.Serializer;

namespace Nexus.DataStructures
{
    public abstract class SyncBase
    {
        [ProtoIgnore]
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Sends their data to <see cref="Sockets.Publish"/>
        /// </summary>
        public void Publish(MessageType MessageType, int ToServerID = 0)
        {
            Sockets.Publish(MessageType, this, ToServerID);
        }

        public void LogDebug(string log)
        {
            Log.Info(log);
        }
    }
}
