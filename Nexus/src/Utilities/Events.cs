using Sandbox.Engine.Multiplayer;
using System;
using System.Reflection;
using VRage.Network;
using VRageMath;

namespace Nexus.Utilities
{
    /// <summary>
    /// Raises a game network event given its method, as looked up by name with Patcher.GetMethod.
    /// A default target sends to every client (or to the server when raised on a client); a
    /// position limits the event to clients near it.
    /// </summary>
    public static class Events
    {
        private static TDelegate Bind<TDelegate>(MethodInfo Method) where TDelegate : Delegate
        {
            return (TDelegate)Delegate.CreateDelegate(typeof(TDelegate), Method);
        }

        /// <summary>
        /// An event without arguments, sent to one endpoint.
        /// </summary>
        public static void RaiseStaticEvent(this MethodInfo Method, EndpointId Target)
        {
            var Event = Bind<Action>(Method);
            MyMultiplayer.RaiseStaticEvent(x => Event, Target, null);
        }

        /// <summary>
        /// Lets (method, argument, endpoint) mean a one-argument event sent to that endpoint rather
        /// than a two-argument event.
        /// </summary>
        public static void RaiseStaticEvent<T1>(this MethodInfo Method, T1 Arg1, EndpointId Target) => RaiseStaticEvent(Method, Arg1, Target, null);

        public static void RaiseStaticEvent<T1>(this MethodInfo Method, T1 Arg1, EndpointId Target = default, Vector3D? Position = null)
        {
            var Event = Bind<Action<T1>>(Method);
            MyMultiplayer.RaiseStaticEvent(x => Event, Arg1, Target, Position);
        }

        public static void RaiseStaticEvent<T1, T2>(this MethodInfo Method, T1 Arg1, T2 Arg2, EndpointId Target = default, Vector3D? Position = null)
        {
            var Event = Bind<Action<T1, T2>>(Method);
            MyMultiplayer.RaiseStaticEvent(x => Event, Arg1, Arg2, Target, Position);
        }

        public static void RaiseStaticEvent<T1, T2, T3>(this MethodInfo Method, T1 Arg1, T2 Arg2, T3 Arg3, EndpointId Target = default, Vector3D? Position = null)
        {
            var Event = Bind<Action<T1, T2, T3>>(Method);
            MyMultiplayer.RaiseStaticEvent(x => Event, Arg1, Arg2, Arg3, Target, Position);
        }

        public static void RaiseStaticEvent<T1, T2, T3, T4>(this MethodInfo Method, T1 Arg1, T2 Arg2, T3 Arg3, T4 Arg4, EndpointId Target = default, Vector3D? Position = null)
        {
            var Event = Bind<Action<T1, T2, T3, T4>>(Method);
            MyMultiplayer.RaiseStaticEvent(x => Event, Arg1, Arg2, Arg3, Arg4, Target, Position);
        }

        public static void RaiseStaticEvent<T1, T2, T3, T4, T5>(this MethodInfo Method, T1 Arg1, T2 Arg2, T3 Arg3, T4 Arg4, T5 Arg5, EndpointId Target = default, Vector3D? Position = null)
        {
            var Event = Bind<Action<T1, T2, T3, T4, T5>>(Method);
            MyMultiplayer.RaiseStaticEvent(x => Event, Arg1, Arg2, Arg3, Arg4, Arg5, Target, Position);
        }
    }
}
