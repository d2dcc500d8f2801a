using ProtoBuf;
using Sandbox.ModAPI;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using VRage.ObjectBuilders;

namespace Nexus.Utilities
{
    /// <summary>
    /// protobuf-net (de)serialization of the plug-in's messages, object builder helpers and
    /// invocation on the game thread.
    /// </summary>
    public static class Utility
    {
        public static byte[] Serialize<T>(T Data)
        {
            using (var Stream = new MemoryStream())
            {
                Serializer.Serialize(Stream, Data);
                return Stream.ToArray();
            }
        }

        /// <summary>
        /// Empty data gives a default instance (protobuf-net reads no fields).
        /// </summary>
        public static T Deserialize<T>(this byte[] Data)
        {
            using (var Stream = new MemoryStream(Data ?? new byte[0]))
                return Serializer.Deserialize<T>(Stream);
        }

        public static byte[] SerializeOB<T>(this T Instance) where T : MyObjectBuilder_Base => EntityBase.SerializeOB(Instance);

        public static T DeserializeOB<T>(this byte[] Data) where T : MyObjectBuilder_Base => EntityBase.DeserializeOB<T>(Data);

        /// <summary>
        /// Queues the action on the game thread. The task completes after it ran, and faults with
        /// its exception if it threw.
        /// </summary>
        public static Task InvokeAsync(Action Action, [CallerMemberName] string Caller = "")
        {
            return InvokeAsync(() => { Action(); return true; }, Caller);
        }

        public static Task<T> InvokeAsync<T>(Func<T> Function, [CallerMemberName] string Caller = "")
        {
            var Completion = new TaskCompletionSource<T>();
            MyAPIGateway.Utilities.InvokeOnGameThread(() =>
            {
                try
                {
                    Completion.SetResult(Function());
                }
                catch (Exception e)
                {
                    Completion.SetException(e);
                }
            }, Caller);
            return Completion.Task;
        }

        public static Task<TResult> InvokeAsync<T1, TResult>(Func<T1, TResult> Function, T1 Arg, [CallerMemberName] string Caller = "")
        {
            return InvokeAsync(() => Function(Arg), Caller);
        }
    }
}
