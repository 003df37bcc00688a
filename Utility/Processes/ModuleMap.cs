/*
 * Takes a snapshot of the modules loaded into the current process and writes it out as XML or as
 * DGML nodes. The XML form records each module's file name, file version and a SHA-256 hash of its
 * file on disk. Refresh fills LoadedModules, and the constructor calls it, so every export
 * describes the last refresh rather than the live process. In the DGML export, modules that
 * AssemblyMap classes as Microsoft libraries go into their own container, nested inside the main
 * one. Those that share a version string are merged into a single grouped node.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Utility.DGML;
using Utility.Files;

namespace Utility.Processes
{
    public class ModuleMap
    {
        /// <summary>
        /// Replaced wholesale by Refresh, so a caller holding the old list keeps the old snapshot.
        /// </summary>
        public List<ProcessModule> LoadedModules;

        public ModuleMap()
        {
            Refresh();
        }

        public void Refresh()
        {
            // A new list is built instead of clearing the old one, so modules that have since
            // unloaded do not linger.
            LoadedModules = new List<ProcessModule>();

            Process p = Process.GetCurrentProcess();
            foreach (ProcessModule pm in p.Modules)
            {
                LoadedModules.Add(pm);
            }
        }
        public void ExportXML(string xmlFilename)
        {
			// An existing file is deleted first, so the saved document fully replaces it.
			if(File.Exists(xmlFilename))
			{
				File.Delete(xmlFilename);
			}
            XElement doc = SerializeXML();
            doc.Save(xmlFilename);
        }

        /// <summary>
        /// When skipMsftLibs is true, modules that AssemblyMap classes as Microsoft libraries are
        /// left out; by default every loaded module is written.
        /// </summary>
        public XElement SerializeXML(bool skipMsftLibs = false)
        {
            XElement moduleNode = new XElement("Modules");
            for (int i = 0; i < LoadedModules.Count; i++)
            {
                ProcessModule module = LoadedModules[i];
                if (!skipMsftLibs || !AssemblyMap.IsMicrosoftLibrary(module.FileVersionInfo))
                {
                    moduleNode.Add(BuildModuleXElement(module));
                }
            }
            return moduleNode;
        }

        public static XElement BuildModuleXElement(ProcessModule mod)
        {
            XElement asmNode = new XElement("Module");

            XElement modInfoNode = new XElement("Filename");
            modInfoNode.Value = mod.FileName;
            asmNode.Add(modInfoNode);

            XElement modVersionNode = new XElement("Version");
            // A module with no version info gets an empty Version element rather than a missing
            // one.
            modVersionNode.Value = mod.FileVersionInfo?.FileVersion ?? "";
            asmNode.Add(modVersionNode);

            XElement modHashNode = new XElement("SHA256");
            // The hash is computed by reading the module file from disk at this point, so
            // serializing many modules costs one full file read each.
            modHashNode.Value = FileHelpers.ComputeFileSHA256(mod.FileName);
            asmNode.Add(modHashNode);

            return asmNode;
        }

        public void ExportDGML(string xmlFilename)
        {
            DGMLWriter writer = new DGMLWriter();
            ExportDGML(writer);
            writer.Serialize(xmlFilename);
        }

        /// <summary>
        /// Adds only the Microsoft-classed modules, as flat nodes with no container and no version
        /// grouping.
        /// </summary>
        public void ExportSystemDGML(DGMLWriter writer)
        {
            for (int i = 0; i < LoadedModules.Count; i++)
            {
                ProcessModule module = LoadedModules[i];
                if (AssemblyMap.IsMicrosoftLibrary(module.FileVersionInfo))
                {
                    writer.AddNode(new ModuleNodeWrapper(module));
                }
            }
        }

        public void ExportDGML(DGMLWriter writer)
        {
            // The Microsoft container is added inside the main one, so every module ends up under
            // a single top-level "Native Assemblies (Loaded)" node.
            ContainerNode main = writer.AddUniqueContainerNode("Native Assemblies (Loaded)", true);
            ContainerNode msft = writer.AddUniqueContainerNode("Microsoft Native Assemblies", true);
            writer.AddToGroup(main, msft);

            List<ModuleNodeWrapper> msftNodes = new List<ModuleNodeWrapper>();
            int dmCount = 0;
            for (int i = 0; i < LoadedModules.Count; i++)
            {
                ProcessModule module = LoadedModules[i];

                ModuleNodeWrapper wrap = new ModuleNodeWrapper(module);

                // Debug-mode modules are counted across all modules, Microsoft or not, to label
                // the main container afterwards.
                if (wrap.DebugMode)
                {
                    dmCount++;
                }

                writer.AddNode(wrap);

                // Match the versions as well!
                if (AssemblyMap.IsMicrosoftLibrary(module.FileVersionInfo))
                {
                    // Skip for now, but add to a special Microsoft list so we can unify identical versions!
                    msftNodes.Add(wrap);
                }
                else
                {
                    // Non-Microsoft modules join the main container directly; Microsoft ones wait
                    // for version grouping below.
                    writer.AddToGroup(main, wrap);
                }
            }

            if (dmCount > 0)
            {
                // The label suffix covers every loaded module; for example, 3 debug-mode modules
                // out of 40 give " (3/40 Debug mode)".
                main.Label += $" ({dmCount}/{LoadedModules.Count} Debug mode)";
            }
            else
            {
                main.Label += " (All Release Mode)";
            }

            // Modules are grouped by their VersionInfo string, so modules with identical versions
            // collapse into one group.
            IEnumerable<IGrouping<string, ModuleNodeWrapper>> versionGrouping = msftNodes.GroupBy((node) => node.VersionInfo);
            foreach (IGrouping<string, ModuleNodeWrapper> verGroup in versionGrouping)
            {
                if (verGroup.Count() > 1)
                {
                    // A version shared by two or more modules becomes one grouped node, named
                    // after that version, inside the Microsoft container.
                    writer.AddToGroup(msft, writer.AddGroupedNodes(verGroup.ToList(), verGroup.Key));
                }
                else
                {
                    // A version held by only one module is placed in the Microsoft container as a
                    // plain node.
                    ModuleNodeWrapper singular = verGroup.FirstOrDefault();
                    writer.AddNode(singular);
                    writer.AddToGroup(msft, singular);
                }
            }

        }

        // old:
        public void ExportDGML_prev(DGMLWriter writer)
        {
            // Here Microsoft modules are not added in the loop; they are added only through the
            // version grouping below.
            List<ModuleNodeWrapper> msftNodes = new List<ModuleNodeWrapper>();
            for (int i = 0; i < LoadedModules.Count; i++)
            {
                ProcessModule module = LoadedModules[i];

                // Match the versions as well!
                if (AssemblyMap.IsMicrosoftLibrary(module.FileVersionInfo))
                {
                    // Skip for now, but add to a special Microsoft list so we can unify identical versions!
                    msftNodes.Add(new ModuleNodeWrapper(module));
                }
                else
                {
                    ModuleNodeWrapper wrap = new ModuleNodeWrapper(module);
                    writer.AddNode(wrap);
                }
            }


            // Unlike ExportDGML, the debug count here covers only the Microsoft modules, and
            // non-Microsoft nodes are left outside any container.
            int dm = msftNodes.Count(mm => mm.DebugMode);
            int count = msftNodes.Count;
            string megaGroupName = "Microsoft Native Assemblies (Loaded)";
            if (dm > 0)
            {
                megaGroupName += $" ({dm}/{count} Debug mode)";
            }
            else
            {
                megaGroupName += " (All Release Mode)";
            }

            IEnumerable<IGrouping<string, ModuleNodeWrapper>> versionGrouping = msftNodes.GroupBy((node) => node.VersionInfo);
            ContainerNode megaGroup = writer.AddUniqueContainerNode(megaGroupName, true);
            foreach (IGrouping<string, ModuleNodeWrapper> verGroup in versionGrouping)
            {
                if (verGroup.Count() > 1)
                {
                    writer.AddToGroup(megaGroup, writer.AddGroupedNodes(verGroup.ToList(), verGroup.Key));
                }
                else
                {
                    ModuleNodeWrapper singular = verGroup.FirstOrDefault();
                    writer.AddNode(singular);
                    writer.AddToGroup(megaGroup, singular);
                }
            }
        }

    }
}
