/*
 * Mirrors bank account changes between servers. Suffix patches on MyBankingSystem publish an
 * EconSyncMessage after an account is created and after a successful removal, balance change or
 * transfer. Incoming messages from other servers replay the same operation on the game thread.
 * Each replay clears the matching static Allow flag while it runs, so the patch it triggers
 * publishes nothing, then sets the flag again. The flags start false and are first set by
 * InitilizeEvents during ServerInitilized, so nothing is published before then.
 */
using Nexus.DataStructures;
using Nexus.Pools;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using ProtoBuf;
using Sandbox.Game;
using Sandbox.Game.GameSystems.BankingAndCurrency;
using Sandbox.ModAPI;
using System;
using System.Reflection;

namespace ServerNetwork.Sync
{
	public class EconSync : ComponentBase
	{
		private static readonly NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();

		/// <summary>
		/// The MethodInfo values returned by SuffixPatch for the patched methods, invoked by
		/// reflection when a change is replayed.
		/// </summary>
		public static MethodInfo ChangeBalance;
		public static MethodInfo TransferInternal;

		/// <summary>
		/// Client broadcast methods raised after a successful replay so that players see the new
		/// balances.
		/// </summary>
		public static MethodInfo RequestTransferBroadcast;
		public static MethodInfo ChangeBalanceBroadcast;

		public override void ServerInitilized()
		{
			EconSyncMessage.InitilizeEvents();
			SubscribeToTopic(SubsriptionType.MessageType.Econ, Sub_MessageRecievedEvent);
		}

		public override void PatchCompenents()
		{
			ApplyEconPatch();
		}

		private void ApplyEconPatch()
		{
			// Each patch names the static handler below that runs after the game method.
			Patcher.SuffixPatch<MyBankingSystem>("CreateAccount", new Type[] { typeof(long), typeof(long) }, "NewAccountCreated");
			Patcher.SuffixPatch<MyBankingSystem>("RemoveAccount", new Type[] { typeof(long) }, "AccountRemove");
			ChangeBalance = Patcher.SuffixPatch<MyBankingSystem>("ChangeBalanceInternal", "ChangeBalanceInternal");
			TransferInternal = Patcher.SuffixPatch<MyBankingSystem>("Transfer_Internal", "Transfer_Internal");

			RequestTransferBroadcast = Patcher.GetMethod<MyBankingSystem>("RequestTransfer_BroadcastToClients");
			ChangeBalanceBroadcast = Patcher.GetMethod<MyBankingSystem>("ChangeBalanceBroadcastToClients");
		}

		/// <summary>
		/// Skips this server's own messages and logs any failure.
		/// </summary>
		private void Sub_MessageRecievedEvent(Message Message)
		{
			try
			{
				if (Message.FromServerID == ServerID) return;

				ApplyMessage(Message.Data);
			}
			catch (Exception e) { Log.Warn(e, $"Could not find specified EntityID!"); }
		}

		/// <summary>
		/// Deserializes on the calling thread, then applies the change on the game thread. Message
		/// types outside the four listed are ignored.
		/// </summary>
		public static void ApplyMessage(byte[] Message)
		{
			var m = Utility.Deserialize<EconSyncMessage>(Message);

			MyAPIGateway.Utilities.InvokeOnGameThread(() =>
			{
				switch (m.MessageType)
				{
					case EconSyncMessage.EconType.CreateAccount:
						m.RecievedAccountCreated();
						break;
					case EconSyncMessage.EconType.RemoveAccount:
						m.RecievedAccountRemoved();
						break;
					case EconSyncMessage.EconType.ChangeBalanceInternal:
						m.RecievedBalanceChangeInternal();
						break;
					case EconSyncMessage.EconType.TransferInternal:
						m.RecievedTransferInternal();
						break;
				}
			});
		}

		/// <summary>
		/// Unlike the other handlers, it receives no result value and publishes every creation
		/// while allowed.
		/// </summary>
		public static void NewAccountCreated(long ownerIdentifier, long startingBalance)
		{
			if (!EconSyncMessage.AllowAccountCreation || !IsSynced) return;

			var m = new EconSyncMessage();
			m.SendNewAccountCreated(ownerIdentifier, startingBalance);
		}

		/// <summary>
		/// __result carries the patched method's return value, so only successful removals are
		/// published.
		/// </summary>
		public static void AccountRemove(bool __result, long ownerIdentifier)
		{
			if (!EconSyncMessage.AllowAccountRemoval || !IsSynced) return;

			if (__result)
			{
				var m = new EconSyncMessage();
				m.SendAccountRemoved(ownerIdentifier);
			}
		}

		public static void ChangeBalanceInternal(bool __result, long identifierId, long amount, MyAccount ToAccount)
		{
			// The amount is published as passed to the game method, as a change rather than a
			// final balance.
			if (!EconSyncMessage.AllowAccountBalanceChange || !IsSynced) return;

			if (__result)
			{
				var m = new EconSyncMessage();
				m.SendBalanceChangeInternal(identifierId, amount);
			}
		}

		public static void Transfer_Internal(bool __result, long fromIdentifier, long toIdentifier, long amount, bool validate, MyAccount fromAccount, MyAccount ToAccount)
		{
			// Only successful transfers are published, with the amount and both account
			// identifiers.
			if (!EconSyncMessage.AllowAccountTransfer || !IsSynced) return;

			if (__result)
			{
				var m = new EconSyncMessage();
				m.SendTransferInternal(fromIdentifier, toIdentifier, amount);
			}
		}
	}

	[ProtoContract]
	public class EconSyncMessage : SyncBase
	{
		/// <summary>
		/// Gates for the patch handlers. Only this class can change them: they are cleared during
		/// replays and set by InitilizeEvents.
		/// </summary>
		public static bool AllowAccountCreation { get; private set; } = false;

		public static bool AllowAccountRemoval { get; private set; } = false;

		public static bool AllowAccountBalanceChange { get; private set; } = false;

		public static bool AllowAccountTransfer { get; private set; } = false;


		[ProtoIgnore] private static readonly NLog.Logger Log = NLog.LogManager.GetCurrentClassLogger();

		/// <summary>
		/// The account's owner identifier for creation, removal and balance change, and the source
		/// account for a transfer.
		/// </summary>
		[ProtoMember(1)] public long AccountID { get; set; }

		[ProtoMember(2)] public EconType MessageType { get; set; }

		/// <summary>
		/// Holds the starting balance, the change amount or the transfer amount, depending on
		/// MessageType.
		/// </summary>
		[ProtoMember(3)] public long Balance { get; set; }

		[ProtoMember(5)] public long ToAccount { get; set; }

		public enum EconType
		{
			CreateAccount,
			RemoveAccount,

			ChangeBalanceInternal,

			TransferInternal
		}

		public void SendNewAccountCreated(long ownerIdentifier, long startingBalance)
		{
			MessageType = EconType.CreateAccount;

			AccountID = ownerIdentifier;
			Balance = startingBalance;

			Publish(SubsriptionType.MessageType.Econ);
		}

		public void SendAccountRemoved(long ownerIdentifier)
		{
			MessageType = EconType.RemoveAccount;

			AccountID = ownerIdentifier;

			Publish(SubsriptionType.MessageType.Econ);
		}

		public void SendBalanceChangeInternal(long identifierId, long amount)
		{
			MessageType = EconType.ChangeBalanceInternal;

			AccountID = identifierId;
			Balance = amount;

			Publish(SubsriptionType.MessageType.Econ);
		}
		public void SendTransferInternal(long fromIdentifier, long toIdentifier, long amount)
		{
			MessageType = EconType.TransferInternal;

			AccountID = fromIdentifier;
			ToAccount = toIdentifier;
			Balance = amount;

			Publish(SubsriptionType.MessageType.Econ);
		}

		/// <summary>
		/// Replays a creation with the starting balance; AllowAccountCreation stays false during
		/// the call so the creation hook does not publish it.
		/// </summary>
		public void RecievedAccountCreated()
		{
			AllowAccountCreation = false;

			MyBankingSystem.Static.CreateAccount(AccountID, Balance);

			AllowAccountCreation = true;
		}

		public void RecievedAccountRemoved()
		{
			AllowAccountRemoval = false;

			// A failed removal is only logged, and the flag is still restored.
			if (!MyBankingSystem.Static.RemoveAccount(AccountID))
			{
				Log.Warn("Cannot Remove account! Does this account exist??");
			}

			AllowAccountRemoval = true;
		}

		public void RecievedBalanceChangeInternal()
		{
			AllowAccountBalanceChange = false;

			// The third slot is the MyAccount output parameter, which Invoke writes back into this
			// array.
			object[] Parameters = new object[]
			{
					AccountID,
					Balance,
					null
			};

			var Success = (bool)EconSync.ChangeBalance.Invoke(MyBankingSystem.Static, Parameters);

			if (Success)
			{
				var Acc = (MyAccount)Parameters[2];

				// Sends clients the account, the change amount and the resulting balance.
				Events.RaiseStaticEvent(EconSync.ChangeBalanceBroadcast, AccountID, Balance, Acc.Balance);
			}

			AllowAccountBalanceChange = true;
		}

		public void RecievedTransferInternal()
		{
			AllowAccountTransfer = false;

			// The source account, target account and amount, then validate set to false. The two
			// trailing slots receive both accounts after Invoke.
			object[] Parameters = new object[]
			{
				AccountID,
				ToAccount,
				Balance,
				false,
				null,
				null
			};

			var Success = (bool)EconSync.TransferInternal.Invoke(MyBankingSystem.Static, Parameters);

			if (Success)
			{
				var Acc = (MyAccount)Parameters[4];
				var ToAcc = (MyAccount)Parameters[5];

				// Sends clients both account ids, the amount and both resulting balances.
				Events.RaiseStaticEvent(EconSync.RequestTransferBroadcast, AccountID, ToAccount, Balance, Acc.Balance, ToAcc.Balance);
			}

			AllowAccountTransfer = true;
		}

		/// <summary>
		/// Sets all four flags so the patch handlers start publishing.
		/// </summary>
		public static void InitilizeEvents()
		{
			AllowAccountCreation = true;
			AllowAccountRemoval = true;
			AllowAccountBalanceChange = true;
			AllowAccountTransfer = true;
		}
	}
}
