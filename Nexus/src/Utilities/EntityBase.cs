/*
 * Converts game object builders to and from protobuf byte arrays with the game's serializer, using
 * a fresh memory stream for each call. A null input gives null in both directions.
 */
using HarmonyLib;
using Sandbox.Definitions;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character.Components;
using System.Linq;
using VRage.ObjectBuilders;
using VRage.ObjectBuilders.Private;

namespace Nexus.Utilities
{
    public static class EntityBase
    {
        public static byte[] SerializeOB<T>(T instance) where T : MyObjectBuilder_Base
        {
            if (instance == null)
                return null;

            using (System.IO.MemoryStream stream = new System.IO.MemoryStream())
            {
                MyObjectBuilderSerializerKeen.SerializePB(stream, instance);
                return stream.ToArray();
            }
        }

        public static T DeserializeOB<T>(byte[] data) where T : MyObjectBuilder_Base
        {
            if (data == null)
                return null;

            using (System.IO.MemoryStream stream = new System.IO.MemoryStream(data))
            {
                // The type argument decides which builder type the serializer reads the bytes as.
                MyObjectBuilderSerializerKeen.DeserializePB(stream, out T result);
                return result;
            }
        }
    }
}
