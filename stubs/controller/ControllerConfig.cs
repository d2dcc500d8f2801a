// Stand-in for the Nexus controller: its config file (XML), the cluster layout it hands to
// every server at start.
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace Nexus.Controller
{
    public class ControllerConfig
    {
        /// <summary>Port the controller publishes on; the plug-in's SubscriberPort.</summary>
        public int SubscriberPort = 3100;
        /// <summary>Port the controller listens on; the plug-in's PublisherPort.</summary>
        public int PublisherPort = 3101;
        public string ControllerVersion = "2.5.10";
        /// <summary>Settings sent to every server; ServerType and ServerAbbreviation come from its Server entry.</summary>
        public ServerConfigs Settings = new ServerConfigs();
        public List<Server> Servers = new List<Server>();
        public List<Sector> Sectors = new List<Sector>();

        private static readonly XmlSerializer Serializer = new XmlSerializer(typeof(ControllerConfig));

        public static ControllerConfig Load(string Path)
        {
            using (var Reader = File.OpenText(Path))
                return (ControllerConfig)Serializer.Deserialize(Reader);
        }

        /// <summary>
        /// The ServerConfigs one server gets: the shared settings with its own type and abbreviation.
        /// </summary>
        public ServerConfigs ConfigsFor(Server Server)
        {
            var Configs = Settings.MemberwiseCloneConfigs();
            Configs.ServerType = Server.SelectedServerType;
            Configs.ServerAbbreviation = Server.ServerAbbreviation;
            return Configs;
        }
    }
}
