using NLog;
using System;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using Torch.Managers.PatchManager;

namespace Nexus.Utilities
{
    /// <summary>
    /// Registers the plug-in's prefixes and suffixes on the host's patch context; the host applies
    /// them when it commits the context. The patch method is looked up by name on the class that
    /// calls PrePatch or SuffixPatch, then on any other class of the plug-in.
    /// </summary>
    public static class Patcher
    {
        private static readonly Logger Log = LogManager.GetLogger("NexusPatcher");
        private const BindingFlags All = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        public static PatchContext ctx { get; private set; }
        public static int totalPatches { get; private set; }
        public static int successfulPatches { get; private set; }

        public static void InitilizePatcherContext(PatchContext Context)
        {
            ctx = Context;
        }

        /// <summary>
        /// Without parameter types the first method of that name is taken. Null when none is found.
        /// </summary>
        public static MethodInfo GetMethod<T>(string MethodName, Type[] Parameters = null) => GetMethod(typeof(T), MethodName, Parameters);

        public static MethodInfo GetMethod(Type Target, string MethodName, Type[] Parameters = null)
        {
            var Method = Parameters == null
                ? Target.GetMethods(All).FirstOrDefault(x => x.Name == MethodName)
                : Target.GetMethod(MethodName, All, null, Parameters, null);

            if (Method == null)
                Log.Error($"Unable to find method {MethodName} in {Target.FullName}!");
            return Method;
        }

        /// <summary>
        /// Returns the patched (original) method, or null when it does not exist.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MethodInfo PrePatch<T>(string MethodName, string PatchMethod) => Patch(typeof(T), MethodName, null, PatchMethod, true, new StackFrame(1).GetMethod()?.DeclaringType);

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MethodInfo PrePatch<T>(string MethodName, Type[] Parameters, string PatchMethod) => Patch(typeof(T), MethodName, Parameters, PatchMethod, true, new StackFrame(1).GetMethod()?.DeclaringType);

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MethodInfo SuffixPatch<T>(string MethodName, string PatchMethod) => Patch(typeof(T), MethodName, null, PatchMethod, false, new StackFrame(1).GetMethod()?.DeclaringType);

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static MethodInfo SuffixPatch<T>(string MethodName, Type[] Parameters, string PatchMethod) => Patch(typeof(T), MethodName, Parameters, PatchMethod, false, new StackFrame(1).GetMethod()?.DeclaringType);

        /// <summary>
        /// Every call counts towards totalPatches; only a call that finds both methods and a context
        /// counts as successful.
        /// </summary>
        private static MethodInfo Patch(Type Target, string MethodName, Type[] Parameters, string PatchMethod, bool Prefix, Type Caller)
        {
            totalPatches++;
            var Original = GetMethod(Target, MethodName, Parameters);
            var PatchInfo = FindPatchMethod(Caller, PatchMethod);

            if (Original == null || PatchInfo == null || ctx == null)
            {
                Log.Error($"Unable to patch {Target.Name}.{MethodName} with {PatchMethod}! (patch method found: {PatchInfo != null}, context set: {ctx != null})");
                return Original;
            }

            var Pattern = ctx.GetPattern(Original);
            if (Prefix)
                Pattern.Prefixes.Add(PatchInfo);
            else
                Pattern.Suffixes.Add(PatchInfo);

            successfulPatches++;
            return Original;
        }

        private static MethodInfo FindPatchMethod(Type Caller, string Name)
        {
            var Method = Caller?.GetMethods(All | BindingFlags.DeclaredOnly).FirstOrDefault(x => x.Name == Name && x.IsStatic);
            if (Method != null)
                return Method;

            // The caller frame may be an inlined constructor's caller, so the plug-in's other
            // classes are searched as well; the first static method of that name wins.
            foreach (var Type in typeof(Patcher).Assembly.GetTypes())
            {
                Method = Type.GetMethods(All | BindingFlags.DeclaredOnly).FirstOrDefault(x => x.Name == Name && x.IsStatic);
                if (Method != null)
                    return Method;
            }
            return null;
        }
    }
}
