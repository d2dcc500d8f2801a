/*
 * Extension helpers that read an object's replication network ID, and that read, write or create
 * NetworkId values through reflection. The delegates in NetworkIdWrapper are assigned by Torch's
 * reflection attributes rather than by code here.
 */
using System;
using Sandbox.Game.Replication;
using VRage.Game.Entity;
using VRage.Network;
using VRage.Replication;
using IMyNetObject = VRage.Network.IMyNetObject;
using Sandbox.Engine.Multiplayer;
using System.Reflection;
using Torch.Utils;

namespace Nexus.SeamlessClients
{
    public static class Extensions
    {

        /// <summary>
        /// Resolves the entity's external replicable first and returns that replicable's network
        /// ID.
        /// </summary>
        public static NetworkId GetNetworkId(this MyEntity entity)
        {
            var rep = MyExternalReplicable.FindByObject(entity);
            return rep.GetNetworkId();
        }

        /// <summary>
        /// A null object, or one the replication layer does not track, gives NetworkId.Invalid
        /// instead of throwing.
        /// </summary>
        public static NetworkId GetNetworkId(this IMyNetObject netObject)
        {
            if (netObject != null)
            {
                if (MyMultiplayer.Static.ReplicationLayer.TryGetNetworkIdByObject(netObject, out NetworkId id))
                    return id;
            }

            return NetworkId.Invalid;
        }
    }

    public static class NetworkIdWrapper
    {
        [ReflectedGetter(Name = "Value")]
        private static Func<NetworkId, uint> _getValue;
        [ReflectedSetter(Name = "Value")]
        private static Action<NetworkId, uint> _setValue;

        /// <summary>
        /// Construct calls this non-public instance constructor that takes a single uint.
        /// GetConstructor returns null when no such constructor exists.
        /// </summary>
        private static ConstructorInfo NetIdConstructor = typeof(NetworkId).GetConstructor(
            BindingFlags.NonPublic | BindingFlags.Instance, null, new Type[] { typeof(uint) }, null);

        public static uint GetValue(this NetworkId instance)
        {
            return _getValue(instance);
        }

        public static void SetValue(this NetworkId instance, uint value)
        {
            _setValue(instance, value);
        }

        public static NetworkId Construct(uint id)
        {
            return (NetworkId)NetIdConstructor.Invoke(new object[] { id });
        }
    }
}
