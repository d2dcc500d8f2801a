/*
 * Small extension helpers: player identity lookup by Steam ID, bulk add and conditional remove for
 * ObservableCollection, colour conversion between the game's and System.Drawing's colour types,
 * and a filter that yields online players who are not bots.
 */
using HarmonyLib;
using Torch.Managers.PatchManager;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection.Emit;
using System.Collections.Concurrent;
using NLog;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character.Components;
using Sandbox.Game.Multiplayer;
using Sandbox.Game.World;
using Sandbox.Game.World.Generator;
using System.Windows;

namespace Nexus.Utilities
{
    public static class ExtensionMethods
    {
        /// <summary>
        /// Ignores the players argument and looks up through MySession.Static.Players, with a
        /// PlayerId built from the Steam ID alone.
        /// </summary>
        public static bool TryGetIdentity(this MyPlayerCollection players, ulong steamID, out MyIdentity identity)
        {
            identity = MySession.Static.Players.TryGetPlayerIdentity(new MyPlayer.PlayerId(steamID));
            if (identity == null) return false;

            return true;
        }
        public static void AddRange<T>(this System.Collections.ObjectModel.ObservableCollection<T> collection, IEnumerable<T> items)
        {
            // ToList snapshots the items first, so a source that reads the same collection is not
            // enumerated while it changes; each Add raises its own change notification.
            items.ToList().ForEach(collection.Add);
        }

        // This method is used to Remove all items from an ObservableCollection that certain conditions.
        public static void RemoveAll<T>(this System.Collections.ObjectModel.ObservableCollection<T> collection, Func<T, bool> condition)
        {
            // Walks from the end so RemoveAt does not shift indices still to be checked; with [a,
            // b, c] where b and c match, c goes, then b, and a is kept.
            for (int i = collection.Count - 1; i >= 0; i--)
            {
                if (condition(collection[i]))
                {
                    collection.RemoveAt(i);
                }
            }
        }
        public static System.Drawing.Color GetDrawingColor(this VRageMath.Color SelectedColor)
        {
            // Alpha is not carried over; the three-channel FromArgb overload makes the result
            // fully opaque.
            return System.Drawing.Color.FromArgb((int)SelectedColor.X, (int)SelectedColor.Y, (int)SelectedColor.Z);
        }
        public static VRageMath.Color GetVrageColor(this System.Drawing.Color SelectedColor)
        {
            // Alpha is dropped here as well, and the result is opaque.
            return new VRageMath.Color((int)SelectedColor.R, (int)SelectedColor.G, (int)SelectedColor.B);
        }

        public static IEnumerable<MyPlayer> GetAllRealPlayers(this MyPlayerCollection players)
        {
            // Lazy: the online player list is read when enumeration starts, not when this method
            // is called.
            foreach(var p in players.GetOnlinePlayers())
            {
                if (p.IsBot)
                    continue;
                yield return p;
            }
        }
    }
}
