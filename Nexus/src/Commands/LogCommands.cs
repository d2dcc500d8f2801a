/*
 * Answers log-file requests that other servers publish as LogRequest messages. A request addressed
 * to this server is decoded on a worker task, and GetLog finds the named log under the process's
 * Logs folder. The file bytes or an error text are published back with RequestingLog cleared. The
 * constructor also looks up the NLog "main" and "keen" file targets.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading.Tasks;
using Nexus.DataStructures;
using Nexus.PubSub;
using Nexus.Utilities;
using NLog;
using NLog.Config;
using NLog.Targets;
using NLog.Targets.Wrappers;
using ProtoBuf;

namespace Nexus.Commands
{
    public class LogCommands : ComponentBase
    {
        public override bool NeedsSyncToRun => false;

        private static readonly Logger Log = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// File targets unwrapped from the NLog async wrappers in the constructor.
        /// </summary>
        private static FileTarget
            Torch,
            Keen;
        private static string DateFormatter = "MM/dd";
        private static System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.InvariantCulture;

        public string ApplicationPath;
        public LogCommands()
        {
            // Fixed at construction, so log paths stay relative to the directory current at that
            // moment.
            ApplicationPath = Directory.GetCurrentDirectory();

            // If a target is missing, the lookup yields null and reading WrappedTarget throws; a
            // target that is not an AsyncTargetWrapper fails the cast.
            var AwrapperGeneral = (AsyncTargetWrapper)LogManager.Configuration.FindTargetByName("main");
            var BwrapperGeneral = (AsyncTargetWrapper)LogManager.Configuration.FindTargetByName("keen");
            Torch = (FileTarget)AwrapperGeneral.WrappedTarget;
            Keen = (FileTarget)BwrapperGeneral.WrappedTarget;

            SubscriptionRecieved.SubscribeToTopic(SubsriptionType.MessageType.LogRequest, Sub_MessageRecievedEvent);
        }

        private void Sub_MessageRecievedEvent(Message e)
        {
            // Drops messages this server sent itself and those addressed to another server.
            if (e.FromServerID == ServerID)
                return;

            if (e.ToServerID != ServerID)
                return;


            // Runs off the subscription callback, so file reading and publishing do not hold it
            // up; failures are only logged.
            Task.Run(() =>
            {
                try
                {
                    var Data = Utility.Deserialize<LogBuilder>(e.Data);
                    // Replies use the same topic, so a message that is already a reply is ignored
                    // here rather than answered again.
                    if (!Data.RequestingLog) return;

                    string Reply;
                    byte[] FileData;
                    GetLog(Data.TargetLog, Data.LogDate, out Reply, out FileData);
                    Data.LogFile = FileData;
                    // FileName and Reply both receive the text from GetLog: the file name on
                    // success or an error message on failure, in which case LogFile is null.
                    Data.FileName = Reply;

                    Data.Reply = Reply;
                    // Marks the object as a reply before it is sent back on the same topic.
                    Data.RequestingLog = false;

                    Log.Warn("Replying! " + Data.Reply);
                    Sockets.Publish(SubsriptionType.MessageType.LogRequest, Data, -1);
                }
                catch (Exception reply)
                {
                    Log.Fatal(reply);
                }
            });
        }

        [ProtoContract]
        public class LogBuilder
        {
            [ProtoMember(10)]
            public string LogDate;
            [ProtoMember(15)]
            public int ServerID;
            [ProtoMember(20)]
            public byte[] LogFile;
            /// <summary>
            /// IsRequired makes protobuf-net write false too. Otherwise false, being the default,
            /// would be left out, and the receiver's initializer would turn the reply back into a
            /// request.
            /// </summary>
            [ProtoMember(25, IsRequired = true)]
            public bool RequestingLog = true;
            [ProtoMember(30)]
            public ulong ChannelID;
            [ProtoMember(35)]
            public string FileName;
            [ProtoMember(40)]
            public string TargetLog;
            [ProtoMember(45)]
            public string Reply;

            public LogBuilder()
            {
            }

            public LogBuilder(int ServerID, string TargetLog, string LogDate, ulong ChannelID)
            {
                this.ServerID = ServerID;
                this.LogDate = LogDate;
                this.ChannelID = ChannelID;
                this.TargetLog = TargetLog;
            }

            public void SetFile(string FileName, byte[] LogData)
            {
                LogFile = LogData;
                this.FileName = FileName;
            }

            public void SetResponse(string reply)
            {
                Reply = reply;
            }
        }

        /// <summary>
        /// Reply always ends up holding text: the file name when the bytes were read, otherwise an
        /// error. FileData is non-null only on success.
        /// </summary>
        public void GetLog(string LogName, string Date, out string Reply, out byte[] FileData)
        {
            FileData = null;
            Reply = "";
            DateTime dateTime;
            // The date is parsed with the current culture, so how day and month order is read
            // depends on the machine's locale.
            if(!DateTime.TryParse(Date, CultureInfo.CurrentCulture, DateTimeStyles.None, out dateTime))
            {
                Reply = "Invalid datetime!";
                return;
            }
            string formattedDateTime = dateTime.ToString("yyyy-MM-dd");

            Log.Info(formattedDateTime);
            // For example, LogName "main" gives "main-yyyy-MM-dd.log" with the parsed date filled
            // in.
            Reply = $"{LogName}-{formattedDateTime}.log";

            string LogFolder = Path.GetFullPath(Path.Combine(ApplicationPath, "Logs"));
            string FileLocation = Path.GetFullPath(Path.Combine(LogFolder, Reply));
            string LogFolderPrefix = LogFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            // Any name that resolves outside the Logs folder is rejected before the file system is
            // queried.
            if (!FileLocation.StartsWith(LogFolderPrefix, StringComparison.OrdinalIgnoreCase))
            {
                Reply = "Invalid log name!";
                return;
            }

            var FileInfo = new FileInfo(FileLocation);
            if (!FileInfo.Exists)
            {
                if(Config.DebugMode)
                    Log.Warn("FileLocation: " + Reply);
                Reply = "Could not find " + Reply + "!";
                return;
            }

            // Size in megabytes of 10^6 bytes; a 9,000,000-byte file is 9.0 and gets refused,
            // while exactly 8.0 is still sent.
            double fileSize = FileInfo.Length / Math.Pow(10,6);
            if (fileSize > 8)
            {
                Reply = $"{Reply} is too large for discord! Size: {Math.Round(fileSize, 4)}";
                return;
            }

            FileData = File.ReadAllBytes(FileInfo.FullName);
        }

        /// <summary>
        /// Parses "MM/dd" with the invariant culture; null, empty or unparsable input yields the
        /// current time instead of throwing.
        /// </summary>
        private static DateTime ParseTime(string input)
        {
            if (string.IsNullOrEmpty(input)) return DateTime.Now;

            try
            {
                DateTime dt = DateTime.ParseExact(input, DateFormatter, provider, DateTimeStyles.None);
                return dt;

            }
            catch
            {
                return DateTime.Now;
            }
        }
    }
}
