/*
 * Holds a list of Visual C++ runtimes, read from the registry by default, and writes them to DGML
 * in groups by release year inside one container. The groups are filled in a fixed year order from
 * a working copy. Each runtime is taken by the first year found in its registry string, and
 * whatever is left falls into "Other".
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Versioning;
using Utility.Extensions;
using Utility.Reflection;
using Utility.DGML;

namespace Utility.Processes
{
    [SupportedOSPlatform("windows")]
    public class VCRuntimeMap
    {
        public List<VCRuntime> Runtimes { get; }

        public VCRuntimeMap(IEnumerable<VCRuntime> runtimes)
        {
            Runtimes = runtimes.ToList();
        }

        public VCRuntimeMap()
        {
            Runtimes = VCRuntime.ReadCppRegistryKeys();
        }

        public void ExportDGML(string xmlFilename)
        {
            DGMLWriter writer = new DGMLWriter();
            ExportDGML(writer);
            writer.Serialize(xmlFilename);
        }
        public void ExportDGML(DGMLWriter writer)
        {
            ContainerNode main = writer.AddUniqueContainerNode("Visual C Runtimes (Installed)", true);

            // A working copy, so removing runtimes as they are grouped leaves Runtimes itself
            // unchanged.
            List<VCRuntime> curRuntimes = Runtimes.ToList();

            // The order matters: each call removes the runtimes it groups, so later calls see only
            // what is left.
            AddNodesCleanListIfContains(curRuntimes, "2005", writer, main, "2005");
            AddNodesCleanListIfContains(curRuntimes, "2008", writer, main, "2008");
            AddNodesCleanListIfContains(curRuntimes, "2010", writer, main, "2010");
            AddNodesCleanListIfContains(curRuntimes, "2012", writer, main, "2012");
            AddNodesCleanListIfContains(curRuntimes, "2013", writer, main, "2013");
            AddNodesCleanListIfContains(curRuntimes, "2015", writer, main, "2015");
            AddNodesCleanListIfContains(curRuntimes, "2017", writer, main, "2017");
            // An empty filter takes every remaining runtime, putting all unmatched ones under
            // "Other".
            AddNodesCleanListIfContains(curRuntimes, "", writer, main, "Other");

        }

        private void AddNodesCleanListIfContains(List<VCRuntime> curRuntimes, string str, DGMLWriter writer, ContainerNode addToMegaGroup, string groupName)
        {
            IEnumerable<VCRuntime> containsX;
            // An empty filter copies the whole list, so the removal below is not done over the
            // list being enumerated.
            if (string.IsNullOrEmpty(str))
            {
                containsX = curRuntimes.ToList();
            }
            else
            {
                containsX = curRuntimes.Where(r => r.RegistryValue.Contains(str));
            }

            // A year with no matching runtime adds no group.
            if (containsX.Count() > 0)
            {
                var grouped = writer.AddGroupedNodes(containsX.Select(vcr => new VCRuntimeNodeWrapper(vcr)), groupName);
                curRuntimes.RemoveAll(aa => containsX.Contains(aa));
                writer.AddToGroup(addToMegaGroup, grouped);
            }
        }
    }
}
