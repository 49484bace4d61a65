/*
 * Turns the assembly and control IDs used by screen templates into loaded assemblies and new
 * control instances. InitAssemblys fills two ID-to-name maps from the XML registry under the data
 * path. GetAssembly and GetControlType read the registry on first use, then fall back to the ID
 * itself when it is not registered. CreateControlInstance chains the two and runs the type's
 * parameterless constructor. One lock on the assembly cache guards all shared state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;

namespace UFIDA.Retail.Common
{
    /// <summary>
    /// The assemblies and control types that screen templates name by ID. The registry is
    /// DataPath\XML\Assemblys\UserAssemblys.xml:
    /// &lt;UserAssemblys&gt;&lt;Assembly ID="1" Name="UFIDA.Retail.Components"/&gt;
    /// &lt;Control ID="..." Type="Namespace.Type"/&gt;&lt;/UserAssemblys&gt;.
    /// An ID that is not registered is taken as the assembly name or full type name itself.
    /// </summary>
    public static class UserAssemblys
    {
        private static readonly Dictionary<string, string> assemblyNames = new Dictionary<string, string>();
        private static readonly Dictionary<string, string> controlTypes = new Dictionary<string, string>();
        /// <summary>
        /// Keyed by the requested ID, not the resolved name. Re-running InitAssemblys does not
        /// clear it, so IDs already loaded keep their old assembly.
        /// </summary>
        private static readonly Dictionary<string, Assembly> loaded = new Dictionary<string, Assembly>();
        private static bool initialized;

        /// <summary>Reads the registry; called once when the main window starts.</summary>
        public static void InitAssemblys()
        {
            lock (loaded)
            {
                assemblyNames.Clear();
                controlTypes.Clear();
                // Set before the file check, so a missing registry is not re-read on later calls,
                // and every ID then resolves to itself.
                initialized = true;
                string file = Path.Combine(SysPara.DataPath, "XML\\Assemblys\\UserAssemblys.xml");
                if (!File.Exists(file))
                {
                    return;
                }
                XmlDocument doc = new XmlDocument();
                doc.Load(file);
                foreach (XmlElement el in doc.DocumentElement.SelectNodes("Assembly"))
                {
                    // A repeated ID keeps the last element's value.
                    assemblyNames[el.GetAttribute("ID")] = el.GetAttribute("Name");
                }
                foreach (XmlElement el in doc.DocumentElement.SelectNodes("Control"))
                {
                    controlTypes[el.GetAttribute("ID")] = el.GetAttribute("Type");
                }
            }
        }

        public static Assembly GetAssembly(string assemblyID)
        {
            lock (loaded)
            {
                if (!initialized)
                {
                    // Monitor locks are re-entrant, so calling this while already holding the lock
                    // does not deadlock.
                    InitAssemblys();
                }
                Assembly assembly;
                if (loaded.TryGetValue(assemblyID, out assembly))
                {
                    return assembly;
                }
                string name;
                if (!assemblyNames.TryGetValue(assemblyID, out name))
                {
                    name = assemblyID;
                }
                assembly = Assembly.Load(name);
                loaded[assemblyID] = assembly;
                return assembly;
            }
        }

        public static string GetControlType(string controlID)
        {
            lock (loaded)
            {
                if (!initialized)
                {
                    InitAssemblys();
                }
                string typeName;
                return controlTypes.TryGetValue(controlID, out typeName) ? typeName : controlID;
            }
        }

        public static Control CreateControlInstance(string assemblyID, string controlID)
        {
            // Passing true makes an unknown type name throw instead of returning null. The cast
            // below throws if the type is not a Control.
            Type type = GetAssembly(assemblyID).GetType(GetControlType(controlID), true);
            return (Control)Activator.CreateInstance(type);
        }
    }
}
