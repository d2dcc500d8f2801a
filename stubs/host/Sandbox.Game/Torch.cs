// Stand-in for the Torch dedicated-server host (Torch, Torch.API, Torch.Server, Torch.Session,
// Torch.Managers, Torch.Commands, Torch.Mod, Torch.Utils, Torch.Views) as the Nexus plug-in calls it:
// plug-in base class, managers, session state, chat, the chat-command tree and the patch manager
// (patches are applied with Harmony when a context is committed).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using HarmonyLib;
using Sandbox;
using Sandbox.Game.Gui;
using Sandbox.Game.World;
using Torch.API;
using Torch.API.Managers;
using Torch.API.Plugins;
using Torch.API.Session;
using Torch.Commands;
using Torch.Commands.Permissions;
using VRage.Game.ModAPI;

namespace Torch.API
{
    public enum UGCServiceType { Steam, EOS }

    public interface ITorchConfig
    {
        UGCServiceType UgcServiceType { get; set; }
        bool EnableWhitelist { get; set; }
        List<ulong> Whitelist { get; set; }
    }

    public interface ITorchBase
    {
        ITorchConfig Config { get; }
        IDependencyManager Managers { get; }
        ITorchSession CurrentSession { get; }
        void InvokeBlocking(Action action, int timeoutMs = -1, [System.Runtime.CompilerServices.CallerMemberName] string caller = "");
    }
}

namespace Torch.API.Managers
{
    public interface IManager
    {
        void Attach();
        void Detach();
    }

    public interface IDependencyManager
    {
        T GetManager<T>() where T : class;
        bool AddManager(object manager);
    }

    /// <summary>Managers by type; GetManager also finds a manager by a base type.</summary>
    public class DependencyManager : IDependencyManager
    {
        private readonly List<object> m_managers = new List<object>();
        private readonly IDependencyManager m_parent;
        public DependencyManager(IDependencyManager parent = null) { m_parent = parent; }
        public T GetManager<T>() where T : class { lock (m_managers) return m_managers.OfType<T>().FirstOrDefault() ?? m_parent?.GetManager<T>(); }
        public bool AddManager(object manager) { lock (m_managers) { if (m_managers.Contains(manager)) return false; m_managers.Add(manager); return true; } }
    }
}

namespace Torch.API.Plugins
{
    public interface ITorchPlugin : IDisposable
    {
        Guid Id { get; }
        string Version { get; }
        string Name { get; }
        void Init(ITorchBase torch);
        void Update();
    }

    public interface IWpfPlugin : ITorchPlugin
    {
        System.Windows.Controls.UserControl GetControl();
    }
}

namespace Torch.API.Session
{
    public enum TorchSessionState { Loading, Loaded, Unloading, Unloaded }

    public delegate void TorchSessionStateChangedDel(ITorchSession session, TorchSessionState newState);

    public interface ITorchSession
    {
        ITorchBase Torch { get; }
        MySession KeenSession { get; }
        IDependencyManager Managers { get; }
        TorchSessionState State { get; }
    }
}

namespace Torch.API.Plugins
{
    /// <summary>Base of every plug-in; the plug-in manager fills name, version and storage path.</summary>
    public abstract class TorchPluginBase : ITorchPlugin
    {
        /// <summary>
        /// In this stub each plug-in instance gets a new random Guid. Torch takes a plug-in's Id
        /// from its manifest, so the Id is the same every time the plug-in loads.
        /// </summary>
        public Guid Id { get; internal set; } = Guid.NewGuid();
        public string Version { get; internal set; } = "0.0.0";
        public string Name { get; internal set; }
        public string StoragePath { get; internal set; }
        public ITorchBase Torch { get; internal set; }

        public virtual void Init(ITorchBase torch) { Torch = torch; }
        public virtual void Update() { }
        public virtual void Dispose() { }
    }
}

namespace Torch
{

    public class TorchSession : ITorchSession
    {
        public TorchSession(ITorchBase torch, MySession keenSession)
        {
            Torch = torch;
            KeenSession = keenSession;
            Managers = new DependencyManager(torch.Managers);
        }
        public ITorchBase Torch { get; }
        public MySession KeenSession { get; }
        public IDependencyManager Managers { get; }
        public TorchSessionState State { get; internal set; }
    }
}

namespace Torch.Session
{
    /// <summary>Tracks the game session and tells listeners when its state changes.</summary>
    public class TorchSessionManager
    {
        public event TorchSessionStateChangedDel SessionStateChanged;
        public ITorchSession CurrentSession { get; private set; }

        public void SetState(ITorchSession session, TorchSessionState state)
        {
            CurrentSession = session;
            if (session is TorchSession s) s.State = state;
            SessionStateChanged?.Invoke(session, state);
        }
    }
}

namespace Torch.Server
{
    public class TorchConfig : ITorchConfig
    {
        public UGCServiceType UgcServiceType { get; set; } = UGCServiceType.Steam;
        public bool EnableWhitelist { get; set; }
        public List<ulong> Whitelist { get; set; } = new List<ulong>();
        public string WaitForPID { get; set; }
        public bool TempAutostart { get; set; }
        public string InstancePath { get; set; } = "Instance";

        /// <summary>The command line that starts the server with this config.</summary>
        public override string ToString()
        {
            var args = new List<string> { "-instancepath", "\"" + InstancePath + "\"" };
            if (!string.IsNullOrEmpty(WaitForPID)) { args.Add("-waitforpid"); args.Add(WaitForPID); }
            if (TempAutostart) args.Add("-tempautostart");
            return string.Join(" ", args);
        }
    }

    /// <summary>The dedicated server: managers, the current session and the game thread.</summary>
    public class TorchServer : ITorchBase
    {
        public TorchServer(TorchConfig config = null)
        {
            Config = config ?? new TorchConfig();
            Managers = new DependencyManager();
            GameThread = Thread.CurrentThread;
        }

        public ITorchConfig Config { get; }
        public IDependencyManager Managers { get; }
        public ITorchSession CurrentSession => Managers.GetManager<Torch.Session.TorchSessionManager>()?.CurrentSession;
        public Thread GameThread { get; set; }

        /// <summary>Runs the action on the game thread and waits for it; throws TimeoutException after timeoutMs.</summary>
        public void InvokeBlocking(Action action, int timeoutMs = -1, string caller = "")
        {
            if (Thread.CurrentThread == GameThread) { action(); return; }
            Exception error = null;
            using (var done = new ManualResetEventSlim())
            {
                MySandboxGame.Static.Invoke(() => { try { action(); } catch (Exception e) { error = e; } finally { done.Set(); } }, caller);
                if (!done.Wait(timeoutMs)) throw new TimeoutException($"Invoke from {caller} timed out after {timeoutMs} ms");
            }
            if (error != null) throw new TargetInvocationException(error);
        }
    }
}

namespace Torch.Managers
{
    /// <summary>Loaded plug-ins and the folder they come from.</summary>
    public class PluginManager
    {
        private readonly Dictionary<Guid, ITorchPlugin> m_plugins = new Dictionary<Guid, ITorchPlugin>();
        public IReadOnlyDictionary<Guid, ITorchPlugin> Plugins => m_plugins;
        public string PluginDir { get; set; } = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins");

        /// <summary>Registers a plug-in, fills its name, version and storage path, and resolves its reflected members.</summary>
        public void AddPlugin(TorchPluginBase plugin, string name, string version, string storagePath)
        {
            plugin.Name = name;
            plugin.Version = version;
            plugin.StoragePath = storagePath;
            m_plugins[plugin.Id] = plugin;
            Torch.Utils.ReflectedManager.Process(plugin.GetType().Assembly);
        }
    }
}

namespace Torch.Managers.ChatManager
{
    public struct TorchChatMessage
    {
        public string Author;
        public ulong? AuthorSteamId;
        public ChatChannel Channel;
        public long Target;
        public string Message;
        public string Font;
    }

    public delegate void MessageProcessingDel(TorchChatMessage msg, ref bool consumed);

    /// <summary>Chat seen by the server; listeners may consume a message.</summary>
    public class ChatManagerServer
    {
        public event MessageProcessingDel MessageRecieved;

        /// <summary>Passes a chat message to the listeners; returns whether one consumed it.</summary>
        public bool RaiseMessageRecieved(TorchChatMessage msg)
        {
            bool consumed = false;
            MessageRecieved?.Invoke(msg, ref consumed);
            return consumed;
        }
    }
}

namespace Torch.Managers.PatchManager
{
    public class MethodRewriteSet : List<MethodInfo> { }

    public class MethodRewritePattern
    {
        public MethodBase Target { get; }
        public MethodRewriteSet Prefixes { get; } = new MethodRewriteSet();
        public MethodRewriteSet Suffixes { get; } = new MethodRewriteSet();
        public MethodRewritePattern(MethodBase target) { Target = target; }
    }

    /// <summary>Patches a plug-in wants, collected per target method.</summary>
    public class PatchContext
    {
        internal readonly Dictionary<MethodBase, MethodRewritePattern> Patterns = new Dictionary<MethodBase, MethodRewritePattern>();

        public MethodRewritePattern GetPattern(MethodBase method)
        {
            if (method == null) throw new ArgumentNullException(nameof(method));
            if (!Patterns.TryGetValue(method, out var pattern)) Patterns[method] = pattern = new MethodRewritePattern(method);
            return pattern;
        }
    }

    /// <summary>Hands out patch contexts and applies them (with Harmony) on Commit.</summary>
    public class PatchManager
    {
        private readonly List<PatchContext> m_contexts = new List<PatchContext>();
        private readonly Harmony m_harmony = new Harmony("torch.patchmanager");
        private readonly HashSet<MethodInfo> m_applied = new HashSet<MethodInfo>();

        public PatchContext AcquireContext()
        {
            var context = new PatchContext();
            m_contexts.Add(context);
            return context;
        }

        /// <summary>Applies every prefix and suffix not yet applied.</summary>
        public void Commit()
        {
            foreach (var pattern in m_contexts.SelectMany(c => c.Patterns.Values))
            {
                foreach (var prefix in pattern.Prefixes.Where(m_applied.Add))
                    m_harmony.Patch(pattern.Target, prefix: new HarmonyMethod(prefix));
                foreach (var suffix in pattern.Suffixes.Where(m_applied.Add))
                    m_harmony.Patch(pattern.Target, postfix: new HarmonyMethod(suffix));
            }
        }
    }
}

namespace Torch.Commands
{
    [AttributeUsage(AttributeTargets.Class)]
    public class CategoryAttribute : Attribute
    {
        public readonly List<string> Path;
        public CategoryAttribute(params string[] path) { Path = path.ToList(); }
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class CommandAttribute : Attribute
    {
        public string Name { get; }
        public string Description { get; }
        public string HelpText { get; }
        public CommandAttribute(string name, string description = "", string helpText = null) { Name = name; Description = description; HelpText = helpText; }
    }

    public class CommandModule
    {
        public CommandContext Context { get; set; }
    }

    /// <summary>Who ran a command and with which arguments; replies are collected.</summary>
    public class CommandContext
    {
        public ITorchBase Torch { get; }
        public ITorchPlugin Plugin { get; }
        public IMyPlayer Player { get; }
        public string RawArgs { get; }
        public List<string> Args { get; }
        public readonly List<string> Responses = new List<string>();

        public CommandContext(ITorchBase torch, ITorchPlugin plugin, ulong steamIdSender, string rawArgs = null, List<string> args = null)
        {
            Torch = torch;
            Plugin = plugin;
            RawArgs = rawArgs ?? "";
            Args = args ?? new List<string>();
            var players = MySession.Static?.Players;
            if (steamIdSender != 0 && players != null) Player = players.GetPlayerById(new MyPlayer.PlayerId(steamIdSender));
        }

        /// <summary>
        /// In this stub a reply is only added to Responses, and the sender and font arguments are
        /// ignored. Torch sends it to the player as a chat message instead.
        /// </summary>
        public virtual void Respond(string message, string sender = "Server", string font = "Blue") => Responses.Add(message);
    }

    /// <summary>A chat command: a method of a command module, found by its path.</summary>
    public class Command
    {
        private readonly MethodInfo m_method;
        private readonly Type m_module;
        public string Name { get; }
        public IReadOnlyList<string> Path { get; }
        public ITorchPlugin Plugin { get; }
        public MyPromoteLevel MinimumPromoteLevel { get; }

        public Command(ITorchPlugin plugin, MethodInfo method)
        {
            Plugin = plugin;
            m_method = method;
            m_module = method.DeclaringType;
            var category = m_module.GetCustomAttribute<CategoryAttribute>()?.Path ?? new List<string>();
            var attr = method.GetCustomAttribute<CommandAttribute>();
            Name = attr.Name;
            Path = category.Concat(attr.Name.Split(' ')).ToList();
            MinimumPromoteLevel = method.GetCustomAttribute<PermissionAttribute>()?.PromoteLevel ?? MyPromoteLevel.Admin;
        }

        /// <summary>Converts the context's arguments to the method's parameters and runs it; false if they do not fit or it throws.</summary>
        public bool TryInvoke(CommandContext context)
        {
            var parameters = m_method.GetParameters();
            if (context.Args.Count > parameters.Length) return false;
            var values = new object[parameters.Length];
            try
            {
                for (int i = 0; i < parameters.Length; i++)
                {
                    if (i < context.Args.Count)
                    {
                        var type = Nullable.GetUnderlyingType(parameters[i].ParameterType) ?? parameters[i].ParameterType;
                        values[i] = type.IsEnum ? Enum.Parse(type, context.Args[i], true) : TypeDescriptor.GetConverter(type).ConvertFromInvariantString(context.Args[i]);
                    }
                    else if (parameters[i].HasDefaultValue) values[i] = parameters[i].DefaultValue;
                    else return false;
                }
                var module = (CommandModule)Activator.CreateInstance(m_module);
                module.Context = context;
                m_method.Invoke(module, values);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }

    /// <summary>Commands by path; lookup takes the longest path that starts the text.</summary>
    public class CommandTree
    {
        private readonly List<Command> m_commands = new List<Command>();

        public void AddCommand(Command command) => m_commands.Add(command);

        public Command GetCommand(string commandText, out string argText)
        {
            var words = (commandText ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            Command best = null;
            foreach (var command in m_commands)
            {
                if (command.Path.Count > words.Length) continue;
                if (!command.Path.Select((p, i) => string.Equals(p, words[i], StringComparison.OrdinalIgnoreCase)).All(x => x)) continue;
                if (best == null || command.Path.Count > best.Path.Count) best = command;
            }
            argText = best == null ? "" : string.Join(" ", words.Skip(best.Path.Count));
            return best;
        }
    }

    public class CommandManager
    {
        public CommandTree Commands { get; } = new CommandTree();

        /// <summary>Adds every [Command] method of every command module in the plug-in's assembly.</summary>
        public void RegisterPluginCommands(ITorchPlugin plugin)
        {
            foreach (var type in plugin.GetType().Assembly.GetTypes().Where(t => typeof(CommandModule).IsAssignableFrom(t) && !t.IsAbstract))
                foreach (var method in type.GetMethods().Where(m => m.GetCustomAttribute<CommandAttribute>() != null))
                    Commands.AddCommand(new Command(plugin, method));
        }
    }
}

namespace Torch.Commands.Permissions
{
    [AttributeUsage(AttributeTargets.Method)]
    public class PermissionAttribute : Attribute
    {
        public MyPromoteLevel PromoteLevel { get; }
        public PermissionAttribute(MyPromoteLevel promoteLevel) { PromoteLevel = promoteLevel; }
    }
}

namespace Torch.Mod
{
    public static class TorchModCore
    {
        public const ulong MOD_ID = 2915950488;
    }

    /// <summary>Messages to clients through the Torch client mod; recorded (target 0 means every client).</summary>
    public static class ModCommunication
    {
        public static readonly List<(Torch.Mod.Messages.MessageBase Message, ulong Target)> Sent = new List<(Torch.Mod.Messages.MessageBase, ulong)>();
        /// <summary>
        /// Here a message is only recorded in Sent and never goes over the network. The Torch
        /// client mod would deliver it to the target client, or to every client for
        /// SendMessageToClients.
        /// </summary>
        public static void SendMessageTo(Torch.Mod.Messages.MessageBase message, ulong target) { lock (Sent) Sent.Add((message, target)); }
        public static void SendMessageToClients(Torch.Mod.Messages.MessageBase message) { lock (Sent) Sent.Add((message, 0)); }
    }
}

namespace Torch.Mod.Messages
{
    public abstract class MessageBase { }

    public class JoinServerMessage : MessageBase
    {
        public string Address { get; }
        public JoinServerMessage(string address) { Address = address; }
    }

    public class DialogMessage : MessageBase
    {
        public string Title { get; }
        public string Subtitle { get; }
        public string Content { get; }
        public DialogMessage(string title, string subtitle, string content) { Title = title; Subtitle = subtitle; Content = content; }
    }
}

namespace Torch.Utils
{
    [AttributeUsage(AttributeTargets.Field)]
    public class ReflectedGetterAttribute : Attribute
    {
        public string Name { get; set; }
        public Type Type { get; set; }
    }

    [AttributeUsage(AttributeTargets.Field)]
    public class ReflectedSetterAttribute : Attribute
    {
        public string Name { get; set; }
        public Type Type { get; set; }
    }

    /// <summary>Fills static delegate fields marked [ReflectedGetter]/[ReflectedSetter] with accessors of the named member.</summary>
    public static class ReflectedManager
    {
        private const BindingFlags All = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        public static void Process(Assembly assembly)
        {
            Type[] types;
            try { types = assembly.GetTypes(); } catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
            foreach (var type in types) Process(type);
        }

        public static void Process(Type type)
        {
            foreach (var field in type.GetFields(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic))
            {
                var getter = field.GetCustomAttribute<ReflectedGetterAttribute>();
                var setter = field.GetCustomAttribute<ReflectedSetterAttribute>();
                if (getter == null && setter == null) continue;
                var args = field.FieldType.GetGenericArguments();
                var owner = getter?.Type ?? setter?.Type ?? args[0];
                var name = getter?.Name ?? setter?.Name ?? field.Name;
                var prop = owner.GetProperty(name, All);
                var member = owner.GetField(name, All);
                Delegate d;
                if (getter != null)
                {
                    Func<object, object> read = prop != null ? (Func<object, object>)(o => prop.GetValue(o)) : o => member.GetValue(o);
                    d = MakeGetter(field.FieldType, args, read);
                }
                else
                {
                    Action<object, object> write = prop != null ? (Action<object, object>)((o, v) => prop.SetValue(o, v)) : (o, v) => member.SetValue(o, v);
                    d = MakeSetter(field.FieldType, args, write);
                }
                field.SetValue(null, d);
            }
        }

        private static Delegate MakeGetter(Type delegateType, Type[] args, Func<object, object> read)
        {
            var m = typeof(ReflectedManager).GetMethod(nameof(Getter), BindingFlags.NonPublic | BindingFlags.Static).MakeGenericMethod(args[0], args[1]);
            return (Delegate)m.Invoke(null, new object[] { read });
        }

        private static Delegate MakeSetter(Type delegateType, Type[] args, Action<object, object> write)
        {
            var m = typeof(ReflectedManager).GetMethod(nameof(Setter), BindingFlags.NonPublic | BindingFlags.Static).MakeGenericMethod(args[0], args[1]);
            return (Delegate)m.Invoke(null, new object[] { write });
        }

        private static Func<T, TValue> Getter<T, TValue>(Func<object, object> read) => o => (TValue)read(o);
        private static Action<T, TValue> Setter<T, TValue>(Action<object, object> write) => (o, v) => write(o, v);
    }

    public static class StreamExtensions
    {
        /// <summary>Reads the rest of the stream (or exactly length bytes when given).</summary>
        public static byte[] ReadToEnd(this Stream stream, int length = -1)
        {
            if (length >= 0)
            {
                var buffer = new byte[length];
                int read = 0;
                while (read < length)
                {
                    int n = stream.Read(buffer, read, length - read);
                    if (n == 0) break;
                    read += n;
                }
                return buffer;
            }
            using (var ms = new MemoryStream())
            {
                stream.CopyTo(ms);
                return ms.ToArray();
            }
        }
    }
}

namespace Torch.Views
{
    /// <summary>A window that edits a collection as text, one item per line.</summary>
    public class CollectionEditor : System.Windows.Window
    {
        private readonly System.Windows.Controls.TextBox m_text = new System.Windows.Controls.TextBox { AcceptsReturn = true };

        public CollectionEditor() { Content = m_text; Width = 400; Height = 400; }

        public void Edit<T>(ICollection<T> collection, string name)
        {
            Title = name;
            m_text.Text = string.Join(Environment.NewLine, collection);
            ShowDialog();
            var converter = TypeDescriptor.GetConverter(typeof(T));
            collection.Clear();
            foreach (var line in m_text.Text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries))
                collection.Add((T)converter.ConvertFromInvariantString(line.Trim()));
        }
    }
}
