using NLog;
using System;
using System.ComponentModel;
using System.IO;
using System.Xml.Serialization;

namespace Nexus.Config
{
    /// <summary>
    /// Keeps a settings object in an XML file. While loaded, every property change of Data is
    /// written back to the file at once.
    /// </summary>
    public class SharedPersistent<T> where T : new()
    {
        private static readonly Logger Log = LogManager.GetLogger("NexusConfig");
        private static readonly XmlSerializer Serializer = new XmlSerializer(typeof(T));

        public string Path { get; }
        public T Data { get; }

        private SharedPersistent(string Path, T Data)
        {
            this.Path = Path;
            this.Data = Data;
            if (Data is INotifyPropertyChanged Notifier)
                Notifier.PropertyChanged += (s, e) => Save();
        }

        /// <summary>
        /// A missing file gives defaults, written to disk when SaveIfNew is set. A file that cannot
        /// be read also gives defaults, and is left untouched.
        /// </summary>
        public static SharedPersistent<T> Load(string Path, bool SaveIfNew = true)
        {
            if (File.Exists(Path))
            {
                try
                {
                    using (var Reader = File.OpenText(Path))
                        return new SharedPersistent<T>(Path, (T)Serializer.Deserialize(Reader));
                }
                catch (Exception e)
                {
                    Log.Error(e, $"Unable to read {Path}! Using default settings.");
                    return new SharedPersistent<T>(Path, new T());
                }
            }

            var Created = new SharedPersistent<T>(Path, new T());
            if (SaveIfNew)
                Created.Save();
            return Created;
        }

        public void Save(string SavePath = null)
        {
            SavePath = SavePath ?? Path;
            try
            {
                var Directory = System.IO.Path.GetDirectoryName(SavePath);
                if (!string.IsNullOrEmpty(Directory))
                    System.IO.Directory.CreateDirectory(Directory);
                using (var Writer = File.CreateText(SavePath))
                    Serializer.Serialize(Writer, Data);
            }
            catch (Exception e)
            {
                Log.Error(e, $"Unable to save {SavePath}!");
            }
        }
    }
}
