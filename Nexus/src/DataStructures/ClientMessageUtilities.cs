/*
 * Sends a newly synced grid group to one client as a binary mod message. It finds the GridBuilder
 * holding the selected grid and clears its New flag so the group is sent once. It then
 * deserializes the stored grids and sends them, serialized, to the given Steam ID.
 */
using Nexus.Config;
using Nexus.Utilities;
using NLog;
using ProtoBuf;
using Sandbox.ModAPI;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nexus.DataStructures
{
    public static class ClientMessageUtilities
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        private static Settings Config => Main.Config;


        public static void SendGridToClient(List<Sync.GridBuilder> Grids, long SelectedGrid, ulong SteamID)
        {
            // Nothing is sent on a lobby server or when the server is not synced.
            if (Lobby.ServerInitilizer.IsLobbyServer || !Config.IsSynced)
                return;

            System.Diagnostics.Stopwatch timer = new System.Diagnostics.Stopwatch();
            timer.Start();
            ServerMessage serverMessage = new ServerMessage(SteamID, "Req");
            List<ClientGridBuilder> grids = new List<ClientGridBuilder>();
            //Filter if it contains correct gridId, and is New
            Sync.GridBuilder builderContainedIn = Grids.FirstOrDefault(x => x.ContainedEntitys.Contains(SelectedGrid));
            // Returns quietly if no builder contains the selected entity or the builder was
            // already sent.
            if (builderContainedIn == null || !builderContainedIn.New)
                return;

            //prevent that grid from being resent
            builderContainedIn.New = false;
            //Add a new grid and its connected grids
            var builder = new ClientGridBuilder()
            {
                Grids = EnumerateGridEntities(builderContainedIn.Grids),
            };

            grids.Add(builder); //grid is parsed when it hits client

            serverMessage.GridBuilders = grids;

            MyAPIGateway.Multiplayer.SendMessageTo(2935, MyAPIGateway.Utilities.SerializeToBinary(serverMessage), SteamID);
            timer.Stop();
            Log.Info("Sending Grids to " + SteamID + " took: " + timer.ElapsedMilliseconds + "ms Total Grids Sent: " + grids.Count);
        }

        /// <summary>
        /// Deserializes each byte array into a grid object builder and drops results that are null
        /// or have no blocks. An empty input gives an empty list.
        /// </summary>
        private static List<VRage.Game.MyObjectBuilder_CubeGrid> EnumerateGridEntities(List<byte[]> Data)
        {
            List<VRage.Game.MyObjectBuilder_CubeGrid> grids = new List<VRage.Game.MyObjectBuilder_CubeGrid>();

            foreach (var item in Data)
            {
                var grid = (item).DeserializeOB<VRage.Game.MyObjectBuilder_CubeGrid>();
                if (grid == null || grid.CubeBlocks == null || grid.CubeBlocks.Count == 0)
                {
                    continue;
                }
                grids.Add(grid);
            }

            return grids;
        }
    }
}
