/*
 * Relays in-game chat between servers over a publish/subscribe channel. Local chat reported by the
 * Torch chat manager is packed into a ChatSyncMessage and published. Chat arriving from other
 * servers is deserialized and re-sent to the local clients it targets, chosen by channel. A second
 * topic carries ScriptedMessage payloads from PublishScriptedChatMsg, which are shown as faction
 * chat or as scripted chat. The static AllowChatSyncRequest flag is cleared while an incoming
 * message is re-sent, so the chat-manager handler returns early during that window.
 */
using NLog;
using Nexus;
using static Nexus.BoundarySystem.Server;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Sync;
using Nexus.Utilities;
using ProtoBuf;
using Sandbox.Engine.Multiplayer;
using Sandbox.Game;
using Sandbox.Game.Gui;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using System;
using System.Reflection;
using Torch.API.Managers;
using Torch.Managers;
using Torch.Managers.ChatManager;
using VRage.Game;
using VRage.Game.ModAPI;
using VRageMath;

namespace ServerNetwork.Sync
{
	public class ChatSync : ComponentBase
	{
		/// <summary>
		/// Static and shared by every instance. While it is false, _ChatManager_MessageRecieved
		/// publishes nothing.
		/// </summary>
		public static bool AllowChatSyncRequest = true;
		private static readonly NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();
		/// <summary>
		/// Reflected MyMultiplayerBase chat handlers, looked up in PatchCompenents and raised as
		/// static events by BroadcastChatMsg.
		/// </summary>
		private static MethodInfo BroadcastExcept;
		private static MethodInfo SingleTarget;
		private static ChatManagerServer _ChatManager;
		public override bool NeedsSyncToRun { get => false; }

		/// <summary>
		/// Subscribes to both chat topics and hooks the chat manager's MessageRecieved event before
		/// running the base initializer.
		/// </summary>
		public override void ServerInitilized()
		{
			SubscribeToTopic(SubsriptionType.MessageType.Chat, SubscriptionRecieved_Chat);
			SubscribeToTopic(SubsriptionType.MessageType.ScriptedChat, SubscriptionRecieved_ScriptedChat);

			_ChatManager = Main.CurrentSession.Managers.GetManager<ChatManagerServer>();
			_ChatManager.MessageRecieved += _ChatManager_MessageRecieved;

			base.ServerInitilized();
		}

		public override void PatchCompenents()
		{
			BroadcastExcept = Patcher.GetMethod<MyMultiplayerBase>("OnChatMessageReceived_BroadcastExcept");
			SingleTarget = Patcher.GetMethod<MyMultiplayerBase>("OnChatMessageReceived_SingleTarget");
		}

		/// <summary>
		/// Applies a ScriptedMessage and logs any exception instead of rethrowing it. Unlike the
		/// Chat handler, it does not skip messages that this server published itself.
		/// </summary>
		private void SubscriptionRecieved_ScriptedChat(Message Message)
		{
			try
			{
				if (!Main.ServerRunning) return;

				var m = Utility.Deserialize<ScriptedMessage>(Message.Data);

				// When the lookup returns a faction, the text goes out as faction chat under the
				// author name. When it returns null, the message falls through to the scripted
				// path, shown in white font and in the published colour.
				var Fac = MySession.Static.Factions.TryGetFactionById(m.Target);
				if (Fac != null)
				{
					Log.Info($"[{Fac.Tag}]{m.Author}: {m.Text}");
					MyMultiplayer.Static.SendChatMessage(m.Text, ChatChannel.Faction, m.Target, new VRage.GameServices.ChatMessageCustomData() { AuthorName = m.Author });
					return;
				}

				var msg = m.GetScriptedMsg();
				MyMultiplayerBase.SendScriptedChatMessage(ref msg);

			} catch (Exception e) { Log.Warn(e, "Failed on applying ScriptedChat message!"); }
		}

		private void SubscriptionRecieved_Chat(Message Message)
		{
			try
			{
				// Skips this server's own publications and everything while chat sync is disabled
				// in the config.
				if (Message.FromServerID == ServerID) return;
				if (!ServerConfig.EnableChatSync) return;

				var m = Utility.Deserialize<ChatSyncMessage>(Message.Data);

				//apply intended messages to nodes only.
				if (Config.ServerType != ServerType.SyncedNonSectored && Config.ServerType != ServerType.StartSyncedNonSectored && m.MessageChannel != (int)ChatChannel.GlobalScripted) return;

				// The flag is cleared around the re-send so local chat events do not publish it
				// again. The catch block also restores the flag, so an exception cannot leave
				// outgoing chat sync switched off.
				AllowChatSyncRequest = false;

				Log.Info($" [{Message.FromServerID}] {m.Author}:{m.Message}:{m.MessageChannel}");

				BroadcastChatMsg(m);
				// GPS handling sees the message only after it has been sent to local clients.
				GpsSync.RecievedIncomingChatMessage(m);

				AllowChatSyncRequest = true;

			} catch (Exception e) { Log.Warn(e, "Failed on applying chat message!"); AllowChatSyncRequest = true; }
		}

		/// <summary>
		/// Publishes local player chat. It returns without publishing when chat sync is off or an
		/// incoming message is being applied. Server types other than the two synced non-sectored
		/// ones publish only GlobalScripted chat. Messages with a missing or zero author Steam ID,
		/// or by the author "Good.bot", are also skipped.
		/// </summary>
		private void _ChatManager_MessageRecieved(TorchChatMessage msg, ref bool consumed)
		{
			if (!ServerConfig.EnableChatSync) return;
			if (!AllowChatSyncRequest) return;
			//apply intended messages to nodes only.
			if (Config.ServerType != ServerType.SyncedNonSectored && Config.ServerType != ServerType.StartSyncedNonSectored && msg.Channel != ChatChannel.GlobalScripted) return;

			if (msg.AuthorSteamId == null || msg.AuthorSteamId == 0 || msg.Author == "Good.bot") return;
			var author = msg.Author;
			// Prefixes the author name that receivers display; for example, abbreviation "A1" and
			// author "Bob" give "[A1] Bob".
			if (ServerConfig.EnableSectorAbbreviations && ServerConfig.ServerAbbreviation != "") { author = author.Insert(0, "[" + ServerConfig.ServerAbbreviation + "] "); }

			var m = new ChatSyncMessage();
			// SendChatMessage both fills the fields and publishes the message.
			m.SendChatMessage(author, msg.AuthorSteamId.Value, msg.Channel, msg.Font, msg.Message, msg.Target);
		}

		/// <summary>
		/// Font is accepted but not carried in the message. Receivers always use the white font,
		/// and the colour travels as an ARGB integer.
		/// </summary>
		public static void PublishScriptedChatMsg(string Author, string Text, System.Drawing.Color Color, string Font = MyFontEnum.White, long Target = 0)
		{
			var msg = new ScriptedMessage(Author, Target, Text, Color);
			Sockets.Publish<ScriptedMessage>(SubsriptionType.MessageType.ScriptedChat, msg, PacketPriority.Medium);
		}

		/// <summary>
		/// Sends a synced chat message to the clients it is meant for
		/// </summary>
		private static void BroadcastChatMsg(ChatSyncMessage m)
		{
			// Each channel uses a different delivery path; GlobalScriptedBlacklisted and any
			// unlisted channel send nothing.
			switch ((ChatChannel)m.MessageChannel)
			{
				case ChatChannel.GlobalScripted:
					var Scripted = m.getScriptedMsg();
					// Admin authors are shown in purple; everyone else keeps the orange set by
					// getScriptedMsg.
					if (MySession.Static.IsUserAdmin(m.AuthorSteamID))
					{
						Scripted.Color = Color.Purple;
					}
					MyMultiplayerBase.SendScriptedChatMessage(ref Scripted);
					break;
				case ChatChannel.Global:
					var Message = m.getChatMsg();
					// A TargetId of zero or less means untargeted chat, which goes to all clients
					// through BroadcastExcept. A positive id is resolved to a Steam ID, and the
					// message is dropped if that resolves to 0.
					if (Message.TargetId <= 0)
					{
						Events.RaiseStaticEvent(BroadcastExcept, Message, default);
					}
					else
					{
						var SteamID = MySession.Static.Players.TryGetSteamId(Message.TargetId);
						if (SteamID != 0)	Events.RaiseStaticEvent(SingleTarget, Message, new VRage.Network.EndpointId(SteamID), default);
					}
					break;
				case ChatChannel.Faction:
					var Faction = m.getChatMsg();

					var AuthorPlayerId = MySession.Static.Players.TryGetIdentityId(m.AuthorSteamID);
					var AuthorIdentity = MySession.Static.Players.TryGetIdentity(AuthorPlayerId);

					// Logged at Warn level, so every relayed faction message shows up in warning
					// logs.
					Log.Warn($"FactionMessage: {Faction.Text}, {(ChatChannel)(byte)m.MessageChannel}, {Faction.TargetId}, {Faction.CustomData.Value.AuthorName}");

					// Sends the message through the game's normal faction chat call first, then
					// also directly to each online member below.
					MyMultiplayer.Static.SendChatMessage(Faction.Text, (ChatChannel)(byte)m.MessageChannel, Faction.TargetId, Faction.CustomData);

					// Send the message to each member of the faction, barring the author, since they will get
					// the message sent locally
					var MessangerFaction = MySession.Static.Factions.TryGetFactionById(Faction.TargetId);
					foreach (var member in MessangerFaction.Members)
					{
						// Offline members are skipped. Members whose Steam ID resolves to 0 are
						// skipped, and so is the author.
						if (!MySession.Static.Players.IsPlayerOnline(member.Value.PlayerId)) continue;

						var SteamID = MySession.Static.Players.TryGetSteamId(member.Value.PlayerId);
						if (SteamID != 0 && SteamID != Faction.Author) Events.RaiseStaticEvent(SingleTarget, Faction, new VRage.Network.EndpointId(SteamID), default);
					}
					break;
				case ChatChannel.Private:
					var Private = m.getChatMsg();
					var Target = MySession.Static.Players.TryGetSteamId(Private.TargetId);
					// Private chat reaches only its resolved target, never the author themselves.
					if (Target != 0 && Target != Private.Author) Events.RaiseStaticEvent(SingleTarget, Private, new VRage.Network.EndpointId(Target), default);
					break;
				case ChatChannel.GlobalScriptedBlacklisted:
					break;
			}
		}

		/// <summary>
		/// Resolves a Steam ID to an identity and then to its character's position. It returns
		/// false with a default position for id 0, for a missing identity or character, or when the
		/// lookup throws.
		/// </summary>
		private static bool TryGetPlayerPosition(ulong SteamID, out Vector3D Position)
		{
			if (SteamID != 0)
			{
				long myIdentityId = 0;
				try
				{
					myIdentityId = MySession.Static.Players.TryGetIdentityId(SteamID);
					var myIdentity = MySession.Static.Players.TryGetIdentity(myIdentityId);
					if (myIdentity != null && myIdentity.Character != null)
					{
						Position = myIdentity.Character.PositionComp.GetPosition();
						return true;
					}
				}
				catch (Exception e)
				{
					Log.Info(e, "Unable to get PlayerID");
					Position = default;
					return false;
				}
			}
			Position = default;
			return false;
		}
	}

	/// <summary>
	/// Wire form of one chat line. The ProtoMember numbers are the field tags on the wire, so every
	/// sender and receiver must agree on them.
	/// </summary>
	[ProtoContract]
	public class ChatSyncMessage : SyncBase
	{
		[ProtoMember(100)] public string Author = "";
		[ProtoMember(200)] public ulong AuthorSteamID = 0;
		[ProtoMember(300)] public int MessageChannel;
		[ProtoMember(500)] public string Font = "";
		[ProtoMember(600)] public string Message = "";
		[ProtoMember(700)] public long Target = 0;
		[ProtoMember(800)] public long Faction = 0;
		[ProtoMember(900)] public string Ftag = "";
		[ProtoIgnore] private static readonly NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();



		public ChatSyncMessage()
		{

		}

		/// <summary>
		/// Fills the fields and publishes them on the Chat topic. For Faction chat, it first looks
		/// up the target faction to store its tag in Ftag.
		/// </summary>
		public void SendChatMessage(string MsgAuthor, ulong MsgSteamID, ChatChannel MsgChannel, string MsgFont, string MsgMessage, long MsgTarget)
		{
			Author = MsgAuthor;
			AuthorSteamID = MsgSteamID;
			MessageChannel = (int)MsgChannel;
			Font = MsgFont;
			Message = MsgMessage;
			Target = MsgTarget;
			if (MsgChannel == ChatChannel.Faction) Ftag = MySession.Static.Factions.TryGetFactionById(MsgTarget).Tag;
			Publish(SubsriptionType.MessageType.Chat);
		}

		/// <summary>
		/// Produces an orange scripted message using the font that was carried in the message.
		/// </summary>
		public ScriptedChatMsg getScriptedMsg()
		{
			var scrpt = new ScriptedChatMsg();
			scrpt.Author = Author;
			scrpt.Target = Target;
			scrpt.Text = Message;
			scrpt.Font = Font;
			scrpt.Color = Color.Orange;

			return scrpt;
		}

		/// <summary>
		/// Narrows the channel to a byte and carries the display name in CustomData, while Author
		/// holds the Steam ID.
		/// </summary>
		public VRage.Network.ChatMsg getChatMsg()
		{
			var msg = new VRage.Network.ChatMsg
			{
				Text = Message,
				Author = AuthorSteamID,
				Channel = (byte)MessageChannel,
				TargetId = Target,
				CustomData = new VRage.GameServices.ChatMessageCustomData()
				{
					AuthorName = Author
				}
			};
			return msg;
		}

		/// <summary>
		/// Logs each field on its own line, except Faction and Ftag.
		/// </summary>
		public void DebugDisplay()
		{
			var sb = new System.Text.StringBuilder();
			sb.AppendLine(Author);
			sb.AppendLine(AuthorSteamID.ToString());
			sb.AppendLine(MessageChannel.ToString());
			sb.AppendLine(Font.ToString());
			sb.AppendLine(Message);
			sb.AppendLine(Target.ToString());

			Log.Info(sb.ToString());
		}
	}

	/// <summary>
	/// Payload of the ScriptedChat topic; tag 4 is not used.
	/// </summary>
	[ProtoContract]
	public class ScriptedMessage
	{
		[ProtoMember(1)] public string Author;
		[ProtoMember(2)] public long Target;
		[ProtoMember(3)] public string Text;
		[ProtoMember(5)] public int ChatColor;

		public ScriptedMessage(string Author, long Target, string Message, System.Drawing.Color Color)
		{
			// Stores the colour as a single ARGB integer so it can be serialized as an int.
			this.Author = Author; this.Target = Target; Text = Message; this.ChatColor = Color.ToArgb();
		}

		/// <summary>
		/// Gives the deserializer a parameterless constructor.
		/// </summary>
		public ScriptedMessage()
		{

		}

		/// <summary>
		/// Rebuilds the colour from ARGB, for example 0xFF00FF00 gives opaque green, and always
		/// uses the white font.
		/// </summary>
		public ScriptedChatMsg GetScriptedMsg()
		{
			var msg = new ScriptedChatMsg();
			msg.Author = Author;
			msg.Target = Target;
			msg.Text = Text;
			msg.Font = MyFontEnum.White;
			msg.Color = System.Drawing.Color.FromArgb(ChatColor).GetVrageColor();
			return msg;
		}
	}
}
