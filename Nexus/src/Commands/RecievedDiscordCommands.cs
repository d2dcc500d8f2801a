/*
 * Runs Torch commands that arrive as Discord messages over the pub/sub socket, then publishes the
 * reply on the same topic. ServerInitilized subscribes the handler and caches Torch's
 * CommandManager, which GetCommand reads for every message. Each incoming message is deserialized
 * and resolved to a command. The command is invoked on the game thread with a context that
 * collects its output. The result is answered with a DiscordMessage carrying that output, a
 * timeout notice or an error text.
 */
using NLog;
using Nexus.DataStructures;
using Sandbox.Game.Multiplayer;
using System;
using System.Linq;
using Torch.Commands;
using Torch.API;
using Torch.API.Managers;
using Nexus.PubSub;
using static Nexus.DataStructures.SubsriptionType;
using Nexus.BoundarySystem;
using Nexus.Utilities;
using ProtoBuf;
using System.ServiceModel;
using Sandbox.Game.World;

namespace Nexus.Commands
{
    public class RecievedDiscordCommands : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        private static CommandManager TorchCommandManager;
        static ITorchBase Torch => Main.TorchInstance;
        private static bool IsServerRunning => Main.ServerRunning;

        public override bool NeedsSyncToRun { get; } = false;
        
        public override void ServerInitilized()
        {
            SubscribeToTopic(MessageType.DiscordMessage, RecievedDiscordCommand);
            // Kept in a static field so the static handler can resolve commands without an
            // instance.
            TorchCommandManager = (CommandManager)Torch.CurrentSession.Managers.GetManager<CommandManager>();
            base.ServerInitilized();
        }

        private static void RecievedDiscordCommand(Message Message)
        {
            try
            {
                // Only messages whose FromServerID is 0 are processed; messages carrying any other
                // server ID are dropped silently.
                if (Message.FromServerID != 0)
                    return;

                DiscordAPIMessage Command = Message.Data.Deserialize<DiscordAPIMessage>();

                // Until the server reports it is running, the request is answered at once with a
                // fixed text and no command is looked up.
                if (!IsServerRunning)
                {
                    Command.Message = "Hey! Moron! Server hasnt finished loading yet!";
                    Sockets.Publish(MessageType.DiscordMessage, Command, 0);
                    return;
                }

                // args receives the text that GetCommand leaves after the matched command. When
                // nothing matches, the reply quotes the original message back as not found.
                var GameCommand = GetCommand(Command.Message, out string args);
                if (GameCommand == null)
                {
                    Log.Warn("Command not found: " + Command.Message);
                    Command.Message = "Command [" + Command.Message + "] not found!";
                    Sockets.Publish(MessageType.DiscordMessage, Command, 0);
                }
                else
                {
                    AwaitResponse(Command, GameCommand, args);
                }
            }
            catch (Exception ex)
            {
                Log.Fatal(ex);
            }
        }

        private static void AwaitResponse(DiscordAPIMessage Command, Command GameCommand, string args)
        {
            // Splits args into tokens. A double-quoted run stays one token with its quotes
            // removed; otherwise whitespace separates tokens. Example: say "hello world" now gives
            // [say, hello world, now].
            var argree = System.Text.RegularExpressions.Regex.Matches(args, "(\"[^\"]+\"|\\S+)").Cast<System.Text.RegularExpressions.Match>().Select(x => x.ToString().Replace("\"", "")).ToList();

            Log.Trace("Invoking " + GameCommand.Name + " for server.");
            // The context uses the server's own Sync.MyId as the sender and keeps a reference to
            // the incoming message so Respond can reuse it.
            var context = new NexusCommandHandler(Torch, GameCommand.Plugin, Sandbox.Game.Multiplayer.Sync.MyId, args, argree);
            context.Command = Command;

            bool invokeSuccess = false;
            // Every reply from this point carries this server's region name as Author.
            Command.Author = RegionHandler.ThisServer.Name;
            try
            {
                // InvokeBlocking runs the command on the game thread and waits at most 60000 ms. A
                // TimeoutException sends only the timeout text and returns before the normal
                // reply.
                Torch.InvokeBlocking(() =>
                {
                    invokeSuccess = GameCommand.TryInvoke(context);
                },60000);
            }
            catch (TimeoutException e)
            {
                var s = "Command '" + GameCommand.Name + "' Timed out! Command was taking longer than 60 sec to complete!";
                Log.Warn(s + "\n" + e.ToString());
                Command.Message = s;
                Sockets.Publish(MessageType.DiscordMessage, Command, 0);
                return;
            }

            if (!invokeSuccess)
            {
                // The failure text starts with whatever the command had already responded, then
                // names the command, its raw arguments and the plugin name and version.
                var UnknownError = context._response?.ToString() + "! \n An error occured while executing a command: " + GameCommand.Name + " " + context.RawArgs + ". Plugin Source: " + GameCommand.Plugin?.Name + " v" + GameCommand.Plugin?.Version;
                Log.Error("Error executing command: " + GameCommand.Name);
                Command.Message = UnknownError;
                Sockets.Publish(MessageType.DiscordMessage, Command, 0);
            }
            else
            {
                // IsFinished is set only after the invocation returns. Responses made during the
                // call are collected and sent once below, while any made afterward are pushed to
                // Discord one by one.
                context.IsFinished = true;
                Log.Info("Command " + GameCommand.Name + " finished!");
                Command.Message = context._response.ToString();
                Sockets.Publish(MessageType.DiscordMessage, Command, 0);
            }
        }

        private static Command GetCommand(string Command, out string args)
        {
            return TorchCommandManager.Commands.GetCommand(Command, out args);
        }
    }
}
