using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using ProtoBuf;
using Sandbox.Game.World;
using VRageMath;

namespace Nexus.Sync
{
    /// <summary>
    /// Keeps the sun in the same place on every server: the lobby publishes its sun direction once
    /// a second on the SunRotationSync topic and the other servers take it over. Only runs when the
    /// controller enables sun rotation sync.
    /// </summary>
    public class SunRotationSync : ComponentBase
    {
        private static bool Enabled => ServerConfig?.EnableSunRotationSync ?? false;

        public override void ServerInitilized()
        {
            if (!Enabled || RegionHandler.IsLobby)
                return;
            SubscribeToTopic(SubsriptionType.MessageType.SunRotationSync, SunRotationRecieved);
        }

        public override void Update60()
        {
            if (!Enabled || !RegionHandler.IsLobby || !Main.ServerRunning)
                return;
            Sockets.Publish(SubsriptionType.MessageType.SunRotationSync, new SunRotationMessage(MySector.SunProperties.SunDirectionNormalized));
        }

        private void SunRotationRecieved(Message e)
        {
            if (e.FromServerID == ServerID || RegionHandler.LobbySector == null || e.FromServerID != RegionHandler.LobbySector.ServerID)
                return;
            var m = Utility.Deserialize<SunRotationMessage>(e.Data);
            Utility.InvokeAsync(() => { MySector.SunProperties.SunDirectionNormalized = m.GetDirection(); }, "SunRotationSync");
        }
    }

    [ProtoContract]
    public class SunRotationMessage
    {
        [ProtoMember(1)] public float X;
        [ProtoMember(2)] public float Y;
        [ProtoMember(3)] public float Z;

        public SunRotationMessage(Vector3 Direction)
        {
            X = Direction.X;
            Y = Direction.Y;
            Z = Direction.Z;
        }

        public SunRotationMessage() { }

        public Vector3 GetDirection() => Vector3.Normalize(new Vector3(X, Y, Z));
    }
}
