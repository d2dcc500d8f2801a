/*
 * Checks two command features: serving a log file to another server over the controller's pub/sub
 * link, and finding a GPS marker in chat text. The log test starts the test network and writes a
 * file under a temporary Logs folder. It then sends a serialized request on channel 10310 and
 * decodes the payload frame of the reply. Finally it calls GetLog directly to check each refusal
 * string.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Nexus;
using Nexus.Commands;
using Nexus.Sync;
using Nexus.Utilities;
using Xunit;

namespace Plugin.Tests
{
    public class CommandTests
    {
        /// <summary>Another server asks for a log file by name and date; the reply carries the file, and names that leave the Logs folder are refused.</summary>
        [Fact]
        public void LogCommands_SendsTheRequestedLogAndRefusesPathsOutsideLogs()
        {
            TestHost.Network();
            var logs = new LogCommands { ApplicationPath = TestHost.Dir };
            var date = new DateTime(2024, 3, 5);
            Directory.CreateDirectory(Path.Combine(TestHost.Dir, "Logs"));
            // The file name is the log name, a dash and the day as year-month-day, which is what
            // the reply and the refusal on a missing file both expect.
            File.WriteAllText(Path.Combine(TestHost.Dir, "Logs", "Torch-2024-03-05.log"), "started");

            var request = new LogCommands.LogBuilder(Main.Config.ServerID, "Torch", date.ToString(), 99);
            NetMQ.NetMQMessage reply = null;
            // Each retry resends the request and then listens for one second for a frame whose
            // topic is "-1-10310". The short-circuit keeps a reply already caught, so a later
            // empty receive cannot overwrite it.
            Assert.True(TestHost.SendUntil(Main.Config.ServerID, 10310, 5, Utility.Serialize(request), () => reply != null || (reply = TestHost.Receive("-1-10310", 1)) != null));
            // Frames are topic, channel, from, to and payload, so index 4 is the serialized
            // LogBuilder that came back.
            var answer = Utility.Deserialize<LogCommands.LogBuilder>(reply[4].ToByteArray());
            Assert.False(answer.RequestingLog);
            Assert.Equal("Torch-2024-03-05.log", answer.FileName);
            Assert.Equal("started", System.Text.Encoding.UTF8.GetString(answer.LogFile));

            // A name that climbs out of the Logs folder is refused before any file is read, and
            // the file output stays null.
            logs.GetLog("../../etc/passwd", date.ToString(), out var refused, out var none);
            Assert.Equal("Invalid log name!", refused);
            Assert.Null(none);
            logs.GetLog("Torch", "not a date", out refused, out _);
            Assert.Equal("Invalid datetime!", refused);
            // A valid log name whose file for that day does not exist gives a message naming the
            // exact file that was looked for.
            logs.GetLog("Keen", date.ToString(), out refused, out _);
            Assert.Equal("Could not find Keen-2024-03-05.log!", refused);
        }

        [Theory]
        [InlineData("meet at GPS:Base:1.005:-2:3: now", "Base", 1.0, -2.0, 3.0)]
        [InlineData("GPS:Bad:1.2.3:0:0: GPS:Good:4:5:6:", "Good", 4.0, 5.0, 6.0)]
        [InlineData("no coordinates here", null, 0.0, 0.0, 0.0)]
        public void GpsSync_ScanChat_TakesTheFirstParsableGps(string chat, string name, double x, double y, double z)
        {
            var gps = GpsSync.ScanChat(chat, "from chat");
            // ScanChat returns null when nothing parses, so gps?.Name gives the null expected by
            // the third case.
            Assert.Equal(name, gps?.Name);
            if (gps != null)
                Assert.Equal(new VRageMath.Vector3D(x, y, z), gps.Coords);
        }
    }
}
