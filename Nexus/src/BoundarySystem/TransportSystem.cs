/*
 * Receives grid and character transfers from other servers. On initialization a non-lobby server
 * subscribes to TransportSync messages. Each accepted message is unpacked into a TransportMessage,
 * and its payload into a GridTransport or CharacterTransport, which then spawns itself. The
 * component also registers DoJump against the jump drive system's PerformJump through
 * Patcher.PrePatch.
 */
using System.Collections.Generic;
using System.Linq;
using NLog;
using Nexus.DataStructures;
using Nexus.Entities;
using Nexus.PubSub;
using Nexus.Utilities;
using Sandbox;
using Sandbox.Game;
using Sandbox.Game.Entities;
using Sandbox.Game.Entities.Character;
using Sandbox.Game.Entities.Cube;
using Sandbox.Game.GameSystems;
using Sandbox.ModAPI;
using VRage.Game;
using VRageMath;


namespace Nexus.BoundarySystem
{
    public class TransportSystem : ComponentBase
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        public override void ServerInitilized()
        {
            // Lobby servers return before subscribing and before base.ServerInitilized, so they
            // never handle transfers.
            if (RegionHandler.IsLobby) return;
            SubscribeToTopic(SubsriptionType.MessageType.TransportSync, TransportReply);

            base.ServerInitilized();
        }

        private void TransportReply(Message e)
        {
            if (e.FromServerID == 0) return;
            if (e.ToServerID!=ServerID) return;
            var FromServer = RegionHandler.GetServer(e.FromServerID);
            TransportMessage Message = Utility.Deserialize<TransportMessage>(e.Data);
            Log.Warn($"{Message.MessageType} transfer from {FromServer.Name} recieved!");
            // Any type other than Grid is handled as a character, since TransportType has only
            // those two members.
            if (Message.MessageType == TransportType.Grid)
            {
                ApplyGridMessage(Message.Message);
            }
            else
            {
                ApplyCharacterMessage(Message.Message);
            }
        }

        public override void PatchCompenents()
        {
            Patcher.PrePatch<MyGridJumpDriveSystem>("PerformJump", "DoJump");
            base.PatchCompenents();
        }
        public void ApplyGridMessage(byte[] Message)
        {
            var Grid = Utility.Deserialize<GridTransport>(Message);
            Grid.Spawn();
        }
        public void ApplyCharacterMessage(byte[] Message)
        {
            var Character = Utility.Deserialize<CharacterTransport>(Message);
            Character.Spawn();
        }
        public static void DoJump(Vector3D jumpTarget)
        {


        }


        public static void RequestGridTransfer(List<MyCubeGrid> gridGroups, Sector sector, Vector3D Position, bool NPCGrid = false )
        {
            GridTransport GridRequest = new GridTransport(gridGroups,sector,Position,NPCGrid, true);

        }



        public static void RequestCharacterTransfer(MyCharacter ExistingCharacter, Sector sector, Vector3D? Force = null)
        {
            CharacterTransport CharacterRequest = new CharacterTransport(ExistingCharacter, sector, null);

        }

        /// <summary>
        /// Stored in TransportMessage.MessageType; protobuf-net sends it by numeric value, so
        /// member order matters.
        /// </summary>
        public enum TransportType
        {
            Grid,
            Character,
        }


    }

}
