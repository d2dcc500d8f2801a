/*
 * Compiles a C# script in memory with Roslyn, loads the resulting assembly, creates an instance of
 * its first type and calls that instance's public methods by name through reflection. Compile
 * reads the file at ScriptPath and recompiles only when the file's write time differs from the
 * stored one. Update instead adopts the source of another instance with a newer write time, such
 * as one rebuilt by protobuf. Compile or Update must succeed before any InvokeMethod call, because
 * only CompileScript sets CompiledCode and CompiledObject.
 */
using NLog;
using ProtoBuf;
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Torch.API.Managers;
using VRage.GameServices;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.Text;

namespace Nexus.Scripts
{ 
    /// <summary>
    /// Only FileName, SourceCode, LastWriteTime and CustomData carry ProtoMember tags; the path,
    /// syntax tree, compiled type and instance are not serialized.
    /// </summary>
    [ProtoContract()]
    public class NexusScript
    {
        private static readonly Logger Log = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Not serialized, so an instance built by protobuf has a null path and Compile treats its
        /// file as missing.
        /// </summary>
        public string ScriptPath { get; set; }
        [ProtoMember(2)] public string FileName { get; set; }

        /// <summary>
        /// Holds the text last read from disk or taken over in Update; ReadFileText sets it to null
        /// when the read fails.
        /// </summary>
        [ProtoMember(4)] private string SourceCode;
        private Microsoft.CodeAnalysis.SyntaxTree SyntaxCode;
        /// <summary>
        /// Compile compares this with the file's current write time to decide whether a recompile
        /// is needed.
        /// </summary>
        [ProtoMember(5)] private DateTime? LastWriteTime { get; set; }
        /// <summary>
        /// Holds the first type of the last compiled assembly; CompiledObject is its instance, and
        /// every InvokeMethod overload calls through this pair.
        /// </summary>
        private Type CompiledCode;
        [ProtoMember(6)] public string CustomData { get; set; }
        private object CompiledObject;

        System.Diagnostics.Stopwatch Watch = new System.Diagnostics.Stopwatch();

        /// <summary>
        /// sets the script path and name.
        /// </summary>
        public NexusScript(string ScriptPath, string Name) 
        {
            this.ScriptPath = ScriptPath;
            FileName = Name;
        }

        /// <summary>
        /// used for protobuf construction!
        /// </summary>
        public NexusScript()
        {

        }

        /// <summary>
        /// Returns true only when the file exists and is read. A missing file or an exception
        /// clears SourceCode and sets LastWriteTime to today's midnight.
        /// </summary>
        public bool ReadFileText()
        {
            try
            {
                if (File.Exists(ScriptPath) == true)
                {
                    LastWriteTime = File.GetLastWriteTime(ScriptPath);
                    SourceCode = File.ReadAllText(ScriptPath); 
                    return true;
                }
            }
            catch(Exception ex)
            {
                Log.Fatal(ex);
            }
            SourceCode = null;
            LastWriteTime = DateTime.Today;//do this so we wont pass the compare check.
            return false;
        }

        public bool Compile()
        {
            // Cases in order: an unchanged file returns true without being read, a changed file is
            // read and compiled, and a missing file with no source is logged and fails.
            if (File.Exists(ScriptPath) == true)
            {
                DateTime newWriteTime = File.GetLastWriteTime(ScriptPath);
                if (LastWriteTime != null)
                {
                    // Any difference, earlier or later, counts as a change, so restoring an older
                    // file also triggers a recompile.
                    if (DateTime.Compare(newWriteTime, LastWriteTime.Value) == 0)
                        return true;
                }
            }
            else
                if (string.IsNullOrEmpty(SourceCode))
            {
                Log.Error($"Script file doesnt exsist and source code is null!");
                return false;
            }

            // If the file is missing but source is still held, this read fails and clears the
            // source, so a missing file always ends in false.
            if (ReadFileText() == false)
                return false;

            bool success = false;
            // Only CompileScript is timed, not the file checks or the read.
            Watch.Start();

            try
            {
                success = CompileScript();
            }
            catch (Exception ex)
            {
                // Exceptions from CompileScript, such as one from Activator.CreateInstance, are
                // logged and reported as false; finally still stops the stopwatch.
                Log.Fatal(ex);
                return false;
            }
            finally
            {
                Watch.Stop();
            }


            Log.Info($"Script {FileName} Compilation took: {Watch.Elapsed}. Successful: {success}");

            return success;
        }

        /// <summary>
        /// Takes over the other script's source, write time and custom data only when its write
        /// time is later than this one's, and then recompiles. Otherwise it returns true and
        /// changes nothing. Both LastWriteTime values must be non-null or .Value throws, and
        /// exceptions from CompileScript are not caught here.
        /// </summary>
        public bool Update(NexusScript Script)
        {

            if (DateTime.Compare(Script.LastWriteTime.Value, LastWriteTime.Value) > 0)
            {
                SourceCode = Script.SourceCode;

                LastWriteTime = Script.LastWriteTime;

                CustomData = Script.CustomData;

                // Recompiling replaces CompiledObject with a new instance, so any state held by
                // the previous instance is lost.
                return CompileScript();   
            }
            return true;
        }

        public bool CompileScript()
        {
            // SourceCode is null here after a failed ReadFileText, or on a deserialized instance
            // that never received source.
            if (SourceCode == null)
            {
                Log.Error("Script source is null? Is this a mistake? \n " + ScriptPath + " \n " + Environment.StackTrace.ToString());
                return false;
            }

            // The source is reparsed on every call; the tree is kept only in SyntaxCode.
            SyntaxCode = CSharpSyntaxTree.ParseText(SourceCode);

            var pluginManager = Main.ServerInstance.Managers.GetManager<Torch.Managers.PluginManager>();
            // Metadata references come from ScriptCompiler for Torch's plugin directory; the
            // compilation can resolve only the assemblies in this list.
            var References = ScriptCompiler.GetRequiredRefernces(pluginManager.PluginDir);

            // Each compilation gets a random assembly name and builds a DLL in memory rather than
            // on disk.
            var compilation = Microsoft.CodeAnalysis.CSharp.CSharpCompilation.Create(Path.GetRandomFileName(),
                new[] { SyntaxCode },
                References,
                new Microsoft.CodeAnalysis.CSharp.CSharpCompilationOptions(Microsoft.CodeAnalysis.OutputKind.DynamicallyLinkedLibrary, reportSuppressedDiagnostics: true));


            Assembly HelloWorld = null;
            using (var ms = new MemoryStream())
            {
                //The Emitresult is the resulting .net dll/exe file in a pure bytecode (IL) form that will then be translated by the Jitter into machine code.
                var result = compilation.Emit(ms);
                if (!result.Success)
                {
                    // Only errors and warnings treated as errors are logged; ordinary warnings are
                    // discarded.
                    var failures = result.Diagnostics.Where(diagnostic => diagnostic.IsWarningAsError || diagnostic.Severity == Microsoft.CodeAnalysis.DiagnosticSeverity.Error);

                    foreach (Microsoft.CodeAnalysis.Diagnostic diagnostic in failures)
                    {
                        // The logged position is zero-based, so the first character of the file
                        // shows as 0,0.
                        Log.Error("{0}: {1} {2}", diagnostic.Id, diagnostic.GetMessage(), diagnostic.Location.GetLineSpan().StartLinePosition);
                    }

                    Log.Fatal("Couldnt compile " + FileName + " code!");
                    return false;
                }

                //Gets the assembly 
                ms.Seek(0, SeekOrigin.Begin);
                // Each successful compile loads a new assembly into the process, and earlier ones
                // stay loaded.
                HelloWorld = System.Reflection.Assembly.Load(ms.ToArray());
            }

            if (HelloWorld == null)
            {
                Log.Error("Assembly is null");
                return false;
            }

            //Create instance of the first class in the script
            CompiledCode = HelloWorld.GetTypes().FirstOrDefault();
            if (CompiledCode == null)
            {
                Log.Fatal("Cannot creat instance of script: " + FileName);
                return false;
            }
            // Needs a public parameterless constructor, or this throws; Compile catches that
            // exception but Update does not.
            CompiledObject = Activator.CreateInstance(CompiledCode);

            return true;
        }

        /// <summary>
        /// Invokes a method and arguments then out the return value of type T.
        /// </summary>
        public bool InvokeMethod<T, T1>(string MethodName, ref T1 arg1, out T ReturnValue)
        {
            // ReturnValue stays default on failure, and also when the method returns null, as a
            // void method does through InvokeMember.
            ReturnValue = default(T);
            try
            {
                // Finds public methods only. A null CompiledCode or an overloaded name throws here
                // and ends in the catch, which returns false.
                var t = CompiledCode.GetMethod(MethodName);
                if (t == null)
                    return false;

                // The arguments are boxed into this array, and InvokeMember writes ref and out
                // results back into it, which is why they are copied back after the call.
                object[] oArgs = new object[] { arg1 };

                int input_count = oArgs.Count();
                int method_Count = t.GetParameters().Count();

                // Only the count is checked here; argument types are matched by InvokeMember,
                // which throws if none fits.
                if (input_count != method_Count)
                {
                    Log.Error("Input Parameter count does not equal method parameter count!");
                    return false;
                }

                // An exception thrown by the script method arrives wrapped in a
                // TargetInvocationException and is logged below.
                var result = CompiledCode.InvokeMember(MethodName, BindingFlags.InvokeMethod, null, CompiledObject, oArgs);
                // For a script method void M(ref int x) { x = 5; }, the caller's arg1 becomes 5
                // after this copy.
                arg1 = (T1)oArgs[0];

                if (result != null)
                {
                    // Unboxing fails when the types differ, for example an int result read as
                    // long. That exception returns false, yet arg1 has already been updated.
                    ReturnValue = (T)result;
                }

                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Invokes a method and arguments then out the return value of type T.
        /// </summary>
        public bool InvokeMethod<T, T1, T2>(string MethodName, ref T1 arg1, ref T2 arg2, out T ReturnValue)
        {
            ReturnValue = default(T);
            try
            {
                var t = CompiledCode.GetMethod(MethodName);
                if (t == null)
                    return false;

                // The array order must match the script method's parameter order, because values
                // are bound by position, not by name.
                object[] oArgs = new object[] { arg1, arg2 };

                int input_count = oArgs.Count();
                int method_Count = t.GetParameters().Count();

                if (input_count != method_Count)
                {
                    Log.Error("Input Parameter count does not equal method parameter count!");
                    return false;
                }

                var result = CompiledCode.InvokeMember(MethodName, BindingFlags.InvokeMethod, null, CompiledObject, oArgs);
                // Both ref arguments are written back before the return value is cast, so a failed
                // cast below still leaves them updated.
                arg1 = (T1)oArgs[0];
                arg2 = (T2)oArgs[1];

                if (result != null)
                {
                    ReturnValue = (T)result;
                }

                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Invokes a method and arguments then out the return value of type T.
        /// </summary>
        public bool InvokeMethod<T, T1, T2, T3>(string MethodName, ref T1 arg1, ref T2 arg2, ref T3 arg3, out T ReturnValue)
        {
            ReturnValue = default(T);
            try
            {
                var t = CompiledCode.GetMethod(MethodName);
                if (t == null)
                    return false;

                object[] oArgs = new object[] { arg1, arg2, arg3  };

                int input_count = oArgs.Count();
                int method_Count = t.GetParameters().Count();

                // A count mismatch here returns false with nothing logged.
                if (input_count != method_Count)
                    return false;

                var result = CompiledCode.InvokeMember(MethodName, BindingFlags.InvokeMethod, null, CompiledObject, oArgs);
                arg1 = (T1)oArgs[0];
                arg2 = (T2)oArgs[1];
                // For example, three ref ints passed as 1, 2 and 3 to a method that doubles each
                // come back as 2, 4 and 6.
                arg3 = (T3)oArgs[2];

                if (result != null)
                {
                    ReturnValue = (T)result;
                }
                return true;
            }
            catch(Exception ex)
            {
                Log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Invokes a method and arguments then out the return value of type T.
        /// </summary>
        public bool InvokeMethod<T, T1, T2, T3, T4>(string MethodName, ref T1 arg1, ref T2 arg2, ref T3 arg3, ref T4 arg4, out T ReturnValue)
        {
            ReturnValue = default(T);
            try
            {
                var t = CompiledCode.GetMethod(MethodName);
                if (t == null)
                    return false;

                object[] oArgs = new object[] { arg1, arg2, arg3, arg4 };

                int input_count = oArgs.Count();
                int method_Count = t.GetParameters().Count();

                if (input_count != method_Count)
                {
                    Log.Error("Input Parameter count does not equal method parameter count!");
                    return false;
                }

                var result = CompiledCode.InvokeMember(MethodName, BindingFlags.InvokeMethod, null, CompiledObject, oArgs);
                arg1 = (T1)oArgs[0];
                arg2 = (T2)oArgs[1];
                arg3 = (T3)oArgs[2];
                arg4 = (T4)oArgs[3];

                if (result != null)
                {
                    ReturnValue = (T)result;
                }

                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Invokes a method and arguments then out the return value of type T.
        /// </summary>
        public bool InvokeMethod<T, T1, T2, T3, T4, T5>(string MethodName, ref T1 arg1, ref T2 arg2, ref T3 arg3, ref T4 arg4, ref T5 arg5, out T ReturnValue)
        {
            ReturnValue = default(T);
            try
            {
                var t = CompiledCode.GetMethod(MethodName);
                if (t == null)
                    return false;

                object[] oArgs = new object[] { arg1, arg2, arg3, arg4, arg5 };

                int input_count = oArgs.Count();
                int method_Count = t.GetParameters().Count();

                if (input_count != method_Count)
                {
                    Log.Error("Input Parameter count does not equal method parameter count!");
                    return false;
                }

                // The instance used here is the one created by the last successful CompileScript,
                // so fields the script sets persist between calls.
                var result = CompiledCode.InvokeMember(MethodName, BindingFlags.InvokeMethod, null, CompiledObject, oArgs);
                arg1 = (T1)oArgs[0];
                arg2 = (T2)oArgs[1];
                arg3 = (T3)oArgs[2];
                arg4 = (T4)oArgs[3];
                arg5 = (T5)oArgs[4];

                if (result != null)
                {
                    ReturnValue = (T)result;
                }

                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Invokes a method and arguments then out the return value of type T.
        /// </summary>
        public bool InvokeMethod<T, T1, T2, T3, T4, T5, T6>(string MethodName, ref T1 arg1, ref T2 arg2, ref T3 arg3, ref T4 arg4, ref T5 arg5, ref T6 arg6, out T ReturnValue)
        {
            ReturnValue = default(T);
            try
            {
                var t = CompiledCode.GetMethod(MethodName);
                if (t == null)
                    return false;

                object[] oArgs = new object[] { arg1, arg2, arg3, arg4, arg5, arg6 };

                int input_count = oArgs.Count();
                int method_Count = t.GetParameters().Count();

                if (input_count != method_Count)
                {
                    Log.Error("Input Parameter count does not equal method parameter count!");
                    return false;
                }

                var result = CompiledCode.InvokeMember(MethodName, BindingFlags.InvokeMethod, null, CompiledObject, oArgs);
                arg1 = (T1)oArgs[0];
                arg2 = (T2)oArgs[1];
                arg3 = (T3)oArgs[2];
                arg4 = (T4)oArgs[3];
                arg5 = (T5)oArgs[4];
                arg6 = (T6)oArgs[5];

                if (result != null)
                {
                    // The script's return value must be of type T, or cast to it by reference or
                    // unboxing; numeric widening does not happen here.
                    ReturnValue = (T)result;
                }

                return true;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
            return false;
        }

    }
}
