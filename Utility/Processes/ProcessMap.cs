/*
 * Gathers three views of a program: the .NET assembly graph loaded from a given DLL, the Visual
 * C++ runtimes installed (Windows only) and the native modules loaded in this process. It can
 * export them together into one DGML file. It can also check the first assembly node for a load
 * error. It can look up and invoke a public static method by loosely matched assembly, class and
 * method names.
 */
using System;
using System.IO;
using System.Linq;
using Utility.DGML;
using Utility.Files;
using Utility.Reflection;
using Utility.Extensions;
using System.Runtime.InteropServices;
using System.Reflection;

namespace Utility.Processes
{
    public class ProcessMap
    {
        public AssemblyMap? NetAssemblyMap;
        public VCRuntimeMap? VCRuntimeMap;
        public ModuleMap? LoadedModules;

        public ProcessMap(string fromDll)
        {
            // needed for finding content if the command prompt invokes us in the wrong current directory.
            string asmPath = Path.GetDirectoryName(fromDll);
            // The directory change lasts only for the recursive load; the using block restores it
            // afterwards.
            using (SetCurrentDirectory cd = new SetCurrentDirectory(asmPath))
            {
                NetAssemblyMap = AssemblyLoader.TryLoadAssemblyRecursive(Path.GetFileName(fromDll));
            }

            // Off Windows, VCRuntimeMap stays null, and ExportDGML skips it under the same check.
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                this.VCRuntimeMap = new VCRuntimeMap();
            }
            LoadedModules = new ModuleMap();
        }

        public bool HasErrors(out Exception? ex)
        {
            // Only the first node's error is checked; errors on any other node are not reported
            // here.
            AssemblyNode node = NetAssemblyMap!.Nodes.FirstOrDefault();
            if (node.Error != null)
            {
                ex = node.Error;
                return true;
            }

            ex = null;
            return false;
        }


        public void ExportDGML(string xmlFilename, bool removeSystemNodes = true)
        {
            // Refreshed first so the exported modules match the process as it is now, not as it
            // was at construction.
            LoadedModules!.Refresh();

            DGMLWriter writer = new DGMLWriter();

            NetAssemblyMap!.ExportDGML(writer, true);

            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                VCRuntimeMap!.ExportDGML(writer);
            }

            LoadedModules.ExportDGML(writer);

            writer.Serialize(xmlFilename);
        }

        public bool TryCallStaticFunction(string assemblyName, string className, string functionName, object[] parameters, out string errorMessage)
        {
            try
            {
                // Assembly and class names are compared with RoughlyEquals, and the first match
                // wins.
                AssemblyNode assemblyNode = NetAssemblyMap.Nodes.FirstOrDefault((asm) => asm.Assembly.GetName().Name.RoughlyEquals(assemblyName));
                if(assemblyNode == null)
                {
                    errorMessage = "Could not load assembly " + assemblyName;
                    return false;
                }

                Type type = assemblyNode.Assembly.ExportedTypes.FirstOrDefault((et) => et.Name.RoughlyEquals(className));
                if(type == null)
                {
                    errorMessage = "Could not load class " + className + " in assembly " + assemblyName;
                    return false;
                }

                // The method is looked up by the runtime types of the arguments, so a null
                // argument throws inside the try and is reported as a call error.
                Type[] sigTypes = new Type[parameters.Length];
                for(int i=0;i<parameters.Length;i++)
                {
                    sigTypes[i] = parameters[i].GetType();
                }
                MethodInfo mi = type.GetMethod(functionName, sigTypes);
                if(mi == null)
                {
                    errorMessage = $"Could not load {functionName} from class {className} in assembly {assemblyName}";
                    return false;
                }

                // A null target means only static methods can be called; any return value is
                // discarded.
                mi.Invoke(null, parameters);

            }
            catch(Exception ex)
            {
                // Any exception in lookup or in the call itself ends up here as a false result
                // with the message appended.
                errorMessage = $"Error calling {functionName} from class {className} in assembly {assemblyName}" + Environment.NewLine + ex.Message;
                return false;
            }
            errorMessage = "";
            return true;
        }
    }
}
