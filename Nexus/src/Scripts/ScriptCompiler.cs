/*
 * Finds script source files under a Scripts folder in the spawn pad directory, compiles them and
 * keeps them in a cache keyed by name. It also gathers the assembly references a Roslyn
 * compilation of those scripts can use. InitilizeScriptCompiler has to run first, because it fixes
 * ScriptFolder, which GetScriptFile searches. GetScript and GetCompiled both go through the shared
 * AllCompiledScripts dictionary, so a name seen once is answered from memory afterwards.
 * GetRequiredRefernces combines every non-dynamic loaded assembly that has a file location with
 * selected plugin dlls, read as raw bytes from zip archives or folders.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using NLog;
using System.IO;
using System.IO.Compression;
using Microsoft.CodeAnalysis;
using Torch.Utils;
using ProtoBuf;
using System.Collections.Immutable;
using Nexus.SeamlessClients;
using Nexus.Config;

namespace Nexus.Scripts
{
    public class ScriptCompiler
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Root folder that script lookups search. It stays null until InitilizeScriptCompiler
        /// runs.
        /// </summary>
        private static string ScriptFolder;

        private static Settings Config => Main.Config;

        public static void InitilizeScriptCompiler()
        {

            // An empty setting falls back to a NexusSpawnPads folder in plugin storage. The
            // default is written back into the config object, so later readers see the same path.
            if (string.IsNullOrEmpty(Config.SpawnPadDir))
            {
                Config.SpawnPadDir = Path.Combine(Main.PluginStorageDir, "NexusSpawnPads");

            }
            ScriptFolder = Path.Combine(Config.SpawnPadDir, "Scripts");
            // CreateDirectory does nothing when the folder already exists, so calling the
            // initializer again does not fail.
            Directory.CreateDirectory(ScriptFolder);

        }

        /// <summary>
        /// Keyed by script name: ScriptName in GetScript, NexusScript.FileName in GetCompiled.
        /// Dictionary.Add throws on a duplicate key, which is why both callers check TryGetValue
        /// before adding.
        /// </summary>
        private static Dictionary<string, NexusScript> AllCompiledScripts { get; } = new Dictionary<string, NexusScript>();

        /// <summary>
        /// Compared against lower-cased extensions without the leading dot, so "Pad.CS" matches
        /// "cs".
        /// </summary>
        private static readonly List<string> ScriptExtensions = new List<string>() { "txt", "cs" };

        /// <summary>
        /// Only dlls whose file name without extension is in this list become references, so
        /// Nexus.dll qualifies and Other.dll does not. The comparison is case-sensitive.
        /// </summary>
        static List<string> localPlugins = new List<string>() { "Nexus" };

        /// <summary>
        /// Scans the top level of the plugin folder. Each zip archive is searched through its
        /// entries and each subdirectory is searched recursively. The bytes of every matching dll
        /// are returned in the order found.
        /// </summary>
        private static List<byte[]> getLocalPluginRefrences(string localPluginDir)
        {
            var result = new List<byte[]>();

            IEnumerable<string> files = Directory.EnumerateFiles(localPluginDir, "*.zip").Union(Directory.EnumerateDirectories(localPluginDir));

            foreach (var file in files)
            {
                var fullFilePath = Path.Combine(localPluginDir, file);
                var isZip = file.EndsWith(".zip", StringComparison.CurrentCultureIgnoreCase);

                if (isZip)
                {
                    using (var zipFile = ZipFile.OpenRead(file))
                    {
                        foreach (var entry in zipFile.Entries)
                        {
                            // Entries are filtered by extension first and then by name:
                            // "Nexus.dll" passes, while "Nexus.pdb" and "Other.dll" are skipped.
                            if (!entry.Name.EndsWith(".dll", StringComparison.CurrentCultureIgnoreCase))
                                continue;

                            var fileName = Path.GetFileNameWithoutExtension(entry.Name);

                            Log.Warn("Found: " + fileName);
                            if (!localPlugins.Contains(fileName))
                            {
                                continue;
                            }


                            using (var stream = entry.Open())
                            {
                                // The whole decompressed entry is held in memory so it can later
                                // be handed to MetadataReference.CreateFromImage.
                                var filebytes = stream.ReadToEnd((int)entry.Length);

                                result.Add(filebytes);
                                Log.Warn($"Adding Refrence: {entry}");
                            }


                        }

                    }
                }
                else //Directory
                {
                    // Every file under the folder is enumerated, and the loop below keeps only
                    // dlls on the local plugin list.
                    List<string> dllFiles = Directory.EnumerateFiles(fullFilePath, "*.*", SearchOption.AllDirectories).ToList();
                    foreach (var dllFile in dllFiles)
                    {
                        if (!dllFile.EndsWith(".dll", StringComparison.CurrentCultureIgnoreCase))
                            continue;

                        var fileName = Path.GetFileNameWithoutExtension(dllFile);
                        Log.Warn("Found: " + fileName);

                        if (!localPlugins.Contains(fileName))
                        {
                            continue;
                        }

                        using (var file2 = File.OpenRead(dllFile))
                        {
                            var buff = file2.ReadToEnd();

                            result.Add(buff);
                        }

                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Builds the reference array from two sources: assemblies in the current AppDomain that
        /// are not dynamic and have a non-empty Location, followed by plugin dlls found under
        /// pluginlocation. A null or empty pluginlocation yields only the loaded-assembly
        /// references.
        /// </summary>
        public static MetadataReference[] GetRequiredRefernces(string pluginlocation)
        {
            var MetadataReferences = new List<MetadataReference>();
            var plugins = AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic);
            foreach (var i in plugins)
            {
                // Dynamic assemblies, and assemblies loaded from bytes, have no file on disk, so
                // CreateFromFile could not read their metadata.
                if (!i.IsDynamic && i.Location is object && string.Empty != i.Location)
                {
                   
                    MetadataReferences.Add(MetadataReference.CreateFromFile(i.Location));
                }
            }
            Log.Warn("Searching for dlls in " + pluginlocation);


            if (!string.IsNullOrEmpty(pluginlocation))
            {
                var dllList = getLocalPluginRefrences(pluginlocation);

                foreach (var entryStream in dllList)
                {
  
                    // Image references let dlls inside zip archives be used without extracting
                    // them to disk.
                    MetadataReferences.Add(MetadataReference.CreateFromImage(entryStream));
                }
                

            }

            MetadataReference[] refs = MetadataReferences.ToArray();


            return refs;
        }

        /// <summary>
        /// Check to see if a NexusScript with this fiename has already been compiled.
        /// </summary>
        /// <param name="UnCompiled">Source to compile, and the returned compiled code.</param>
        public static void GetCompiled(ref NexusScript UnCompiled)
        {

            // On a cache hit, the cached script takes in the new source through Update and
            // replaces the caller's reference, so the caller ends up holding the shared instance.
            // On a miss, the passed script is compiled and becomes the cached entry.
            if (AllCompiledScripts.TryGetValue(UnCompiled.FileName, out NexusScript code))
            {
                code.Update(UnCompiled);
                UnCompiled = code;
                return;
            }
            UnCompiled.CompileScript();
            AllCompiledScripts.Add(UnCompiled.FileName, UnCompiled);
        }

        /// <summary>
        /// Returns true only when the script is cached or found on disk and Compile reports
        /// success. Script is still set when a found script fails to compile, and stays null when
        /// no file matches.
        /// </summary>
        public static bool GetScript(string ScriptName, out NexusScript Script)
        {
            Script = null;

            if (string.IsNullOrEmpty(ScriptName))
                return false;


            if (AllCompiledScripts.TryGetValue(ScriptName, out NexusScript compiledScript))
            {
                Script = compiledScript;
                // A cached script is compiled again on every lookup, and that result decides the
                // return value.
                return Script.Compile();
            }

            if (GetScriptFile(ScriptName, out Script))
            {
                if (Script.Compile())
                {
                    // Only scripts that compile successfully enter the cache, so a failing file is
                    // looked up on disk again on the next request.
                    AllCompiledScripts.Add(ScriptName, Script);
                    return true;

                }
                else
                {
                    Log.Error("Failed to compile Script " + ScriptName + "!");
                    return false;
                }
            }
            else
            {
                Log.Fatal("Couldnt find script named " + ScriptName + " in this servers script folder! Sending to server without script");

                return false;
            }

        }

        /// <summary>
        /// Takes the first file whose name without extension equals ScriptName exactly, including
        /// files in subfolders. Enumeration order decides between files such as "Pad.cs" and
        /// "Pad.txt".
        /// </summary>
        private static bool GetScriptFile(string ScriptName, out NexusScript Script)
        {
            Script = null;
            List<string> files = GetFilesInDirectory(ScriptExtensions, ScriptFolder);

            foreach (string file in files)
            {
                var scriptName = Path.GetFileNameWithoutExtension(file);
                if (scriptName.Equals(ScriptName))
                {
                    Script = new NexusScript(file, ScriptName);

                    return true;
                }
            }

            Log.Info("Failed to find a script: " + Path.Combine(ScriptFolder, ScriptName + ".cs"));
            return false;
        }


        private static List<string> GetFilesInDirectory(List<string> SearchPattern, string DirectoryPath)
        {
            // Example: "Scripts/Sub/Pad.CS" has extension ".CS", which becomes "cs" after trimming
            // and lower-casing, so the file is kept.
            return Directory.EnumerateFiles(DirectoryPath, "*.*", SearchOption.AllDirectories).Where(s => SearchPattern.Contains(Path.GetExtension(s).TrimStart('.').ToLowerInvariant())).ToList();
        }
    }
}
