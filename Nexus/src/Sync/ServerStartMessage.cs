/*
 * Protobuf message sent on the CheckpointUpdate topic between a server and its controller. A
 * server publishes it with SendingData false to request the world, or with Deflate-compressed
 * checkpoint XML to upload a save. The reply can carry compressed sandbox bytes, ServerConfigs,
 * the sector and server lists and the controller version. SendingData tells the reader whether
 * Data holds a payload.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Nexus.BoundarySystem;
using Nexus.DataStructures;
using Nexus.PubSub;
using NLog;
using VRage.GameServices;

namespace Nexus.Sync
{
    [ProtoBuf.ProtoContract]
    public class ServerStartMessage
    {
        [ProtoBuf.ProtoMember(1)]
        public bool SendingData = false;

        [ProtoBuf.ProtoMember(2)]
        public byte[] Data = null;

        [ProtoBuf.ProtoMember(3)]
        public ServerConfigs Config;

        [ProtoBuf.ProtoMember(4)]
        public List<Sector> AllSectors;

        [ProtoBuf.ProtoMember(5)]
        public List<Server> AllServers;

        [ProtoBuf.ProtoMember(7)]
        public string ControllerVersion;


        /// <summary>
        /// Stores the bytes exactly as given, without compressing them.
        /// </summary>
        public ServerStartMessage(byte[] ServerCheckpoint, bool Sending = false)
        {
            Data = ServerCheckpoint;
            SendingData = Sending;

        }

        static readonly Logger Log = LogManager.GetLogger("NexusSaveCompressor");

        public ServerStartMessage()
        {

        }
        /// <summary>
        /// Requesting the data from controller
        /// </summary>
        /// <param name="ServerCheckpoint"></param>
        public void SendRequestingWorldData(byte[] ServerCheckpoint, ServerConfigs Configs, List<Sector> Sectors, List<Server> Servers, string Version)
        {
            // Data is stored as passed. The receiving server inflates Data with
            // TryGetCompressedData, so the bytes passed here must already be Deflate-compressed.
            Data = ServerCheckpoint;
            SendingData = true;
            AllSectors = Sectors;
            AllServers = Servers;
            Config = Configs;
            ControllerVersion = Version;
        }

        public void RequestServerCheckpoint()
        {
            //Send the checkpoint to request world data from controller!
            SendingData = false;
            // Only SendingData is reset, so any Data this instance already holds is published too.
            PublishData();
        }


        public void SendSaveToController(byte[] FileBytes)
        {
            int originalSize = FileBytes.Length;

            PlayerDataSync.SavePlayerDataOnServerSave(); //Sand box always saved after. 

            SendingData = true;
            Data = Compress(FileBytes);
            int compressedSize = Data.Length;
            // Sizes use integer division by 1000, so 1,499,999 bytes logs as 1499kb.
            Log.Info($"Original Sanbox Size: {originalSize / 1000}kb  Compressed: {compressedSize / 1000}kb");
            PublishData();
        }


        /// <summary>
        /// Does the same as SendSaveToController but reads the sandbox from a file. Any failure,
        /// including a missing file, is caught and logged as fatal instead of thrown.
        /// </summary>
        void TaskSendSaveToController(string SandboxFilePath)
        {
            try
            {
                PlayerDataSync.SavePlayerDataOnServerSave(); //Sand box always saved after. 

                SendingData = true;
                byte[] FileBytes = File.ReadAllBytes(SandboxFilePath);
                int originalSize = FileBytes.Length;
                Data = Compress(FileBytes);
                int compressedSize = Data.Length;
                Log.Info($"Original Sanbox Size: {originalSize / 1000}kb  Compressed: {compressedSize / 1000}kb");
                PublishData();
                Log.Info("Sandbox has been sent to controller!");
            }
            catch (Exception ex)
            {
                Log.Fatal(ex);
            }

        }

        /// <summary>
        /// A missing version counts as a failure. A string that Version cannot parse throws rather
        /// than returning false. The comparison is component by component, so 1.10 ranks above 1.9.
        /// </summary>
        public bool CheckMinimumControllerVersion()
        {
            Log.Info("Controller Version: " + ControllerVersion);

            if (string.IsNullOrEmpty(ControllerVersion)) return false;
            Version controller = new Version(ControllerVersion);
            if (controller >= Main.MinControllerVer)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true with Uncompressed null when Data is null, so callers treat an absent
        /// payload as success. It returns false only when inflation throws.
        /// </summary>
        public bool TryGetCompressedData(out byte[] Uncompressed)
        {
            Uncompressed = null;
            if (Data == null) return true;
            try
            {
                Uncompressed = Decompress(Data);
                return true;
            }
            catch (Exception ex)
            {
                Log.Fatal(ex);
                return false;
            }
        }




        void PublishData()
        {
            Sockets.Publish(SubsriptionType.MessageType.CheckpointUpdate, this);
        }

        public static byte[] Compress(byte[] data)
        {
            MemoryStream output = new MemoryStream();
            // Produces raw Deflate with no zlib or gzip header, so only Decompress or another raw
            // Deflate reader can read it. Disposing the DeflateStream flushes the final block
            // before ToArray, and ToArray still works once the MemoryStream is closed.
            using (DeflateStream dstream = new DeflateStream(output, CompressionLevel.Optimal))
            {
                dstream.Write(data, 0, data.Length);
            }
            return output.ToArray();
        }
        public static byte[] Decompress(byte[] data)
        {
            MemoryStream input = new MemoryStream(data);
            MemoryStream output = new MemoryStream();

            // Throws on input that is not valid raw Deflate; TryGetCompressedData turns that into
            // a false return.
            using (DeflateStream dstream = new DeflateStream(input, CompressionMode.Decompress))
            {
                dstream.CopyTo(output);
            }
            return output.ToArray();
        }
    }
}
