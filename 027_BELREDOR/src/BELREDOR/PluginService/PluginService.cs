/*
 * Scans a folder tree for DLLs, loads each one, and looks through its public classes for those
 * that derive from Configuration or implement the plugin interfaces. Each assembly with at least
 * one match becomes one PluginPathInfo. Later, CreateInstance reloads an assembly by its path and
 * builds an object from one of the recorded class names, and GetMethod binds a named method of a
 * module instance to ReceivedMessageDelegate. Most failures are written to DebugLog and become a
 * skipped file or a null result instead of an exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace BELREDOR.PluginService
{
    /// <summary>
    /// Holds one assembly's location and the full type name found for each plugin role; a role with
    /// no matching class stays null.
    /// </summary>
    public class PluginPathInfo
    {
        public string AssemblyPath { get; set; }
        public string IInformationClassName { get; set; }
        public string ConfigurationClassName { get; set; }
        public string IModuleClassName { get; set; }
        public string IChatModuleClassName { get; set; }
        public string IDisplayModuleClassName { get; set; }
    }

    /// <summary>
    /// Signature a plugin method must match exactly for GetMethod to bind it.
    /// </summary>
    public delegate void ReceivedMessageDelegate(string pluginID, string groupChatKey, long serverUserID, long parentServerUserID, long serverID, Packet.protocol.Element ele);

    public sealed class PluginServices
    {
        /// <summary>
        /// Compared only against the bare file name and ignoring case, so a file with this name is
        /// skipped in every subfolder.
        /// </summary>
        private static string[] _exceptionList = new string[] { "BELREDOR.Plugin.Server.dll" };

        public static List<PluginPathInfo> ReadPlugins(string pluginPath)
        {
            List<PluginPathInfo> list = new List<PluginPathInfo>();
            // Subfolders are searched too; a missing or unreadable folder throws here, outside the
            // per-file try, so the exception reaches the caller.
            string[] files = Directory.GetFileSystemEntries(pluginPath, "*.dll", SearchOption.AllDirectories);
            for (int i = 0; i <= files.Length - 1; i++)
            {
                try
                {
                    if (_exceptionList.Contains(Path.GetFileName(files[i]), StringComparer.CurrentCultureIgnoreCase)) continue;

                    // A file that fails to load, such as a native DLL, is logged in the catch
                    // below and the scan moves on to the next file.
                    Assembly oDLL = Assembly.LoadFrom(files[i]);
                    PluginPathInfo pp = ExamineAssembly(oDLL);
                    // ExamineAssembly returns null when nothing matched, so assemblies with no
                    // plugin types are left out of the list.
                    if (pp != null) list.Add(pp);
                    oDLL = null;
                }
                catch (Exception ex)
                {
                    BELREDOR.Plugin.DebugLog.Write("FindPlugins", ex);
                }
            }
            return list;
        }

        /// <summary>
        /// When several classes fill the same role, the last one examined wins. An exception
        /// partway through is logged, and whatever was found up to that point, possibly null, is
        /// returned.
        /// </summary>
        private static PluginPathInfo ExamineAssembly(Assembly oDLL)
        {
            PluginPathInfo pp = null;
            Type t_IInformation = typeof(Plugin.IPluginInformation);
            Type t_IConfiguration = typeof(Plugin.Configuration);
            Type t_IModule = typeof(Plugin.IModule);
            Type t_IChatModule = typeof(Plugin.IChatModule);
            Type t_IDisplayModule = typeof(Plugin.IDisplayModule);

            try
            {
                // Iterate through types defined in this assembly
                Type[] oTypes = oDLL.GetTypes();
                // Only public classes go on; nested, non-public and interface types are skipped by
                // the checks below.
                foreach (Type oType in oTypes)
                {
                    // If this type isn't public, disregard it
                    if (oType.IsPublic)
                    {
                        // If it isn't a class, disregard it
                        if ((oType.Attributes & TypeAttributes.ClassSemanticsMask) == TypeAttributes.Class)
                        {
                            // If it doesn't have a base class, disregard it
                            if (oType.BaseType == null) continue;

                            // If it is derived from Configuration, mark it
                            if (oType.BaseType.Equals(t_IConfiguration))
                            {
                                // Only a direct subclass counts; a class that derives from a
                                // subclass of Configuration is not recorded.
                                if (pp == null) pp = new PluginPathInfo();
                                pp.AssemblyPath = oDLL.Location;
                                pp.ConfigurationClassName = oType.FullName;
                            }

                            // Iterate through interfaces this type has defined and know about
                            Type[] intefaces = oType.GetInterfaces();
                            // GetInterfaces also returns inherited interfaces, so one class can
                            // fill several roles, e.g. both IModule and IChatModule.
                            foreach (Type i in intefaces)
                            {
                                Type iface;
                                iface = i;
                                if (iface == t_IInformation)
                                {
                                    if (pp == null) pp = new PluginPathInfo();
                                    pp.AssemblyPath = oDLL.Location;
                                    pp.IInformationClassName = oType.FullName;
                                }
                                else
                                {
                                    if (iface == t_IModule)
                                    {
                                        if (pp == null) pp = new PluginPathInfo();
                                        pp.AssemblyPath = oDLL.Location;
                                        pp.IModuleClassName = oType.FullName;
                                    }
                                    else
                                    {
                                        if (iface == t_IChatModule)
                                        {
                                            if (pp == null) pp = new PluginPathInfo();
                                            pp.AssemblyPath = oDLL.Location;
                                            pp.IChatModuleClassName = oType.FullName;
                                        }
                                        else if (iface == t_IDisplayModule)
                                        {
                                            if (pp == null) pp = new PluginPathInfo();
                                            pp.AssemblyPath = oDLL.Location;
                                            pp.IDisplayModuleClassName = oType.FullName;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                BELREDOR.Plugin.DebugLog.Write("ExamineAssembly", ex);
            }
            return pp;
        }

        public static object CreateInstance(string assemblePath, string className)
        {
            try
            {
                // A role with no recorded class yields null here, before any assembly is loaded.
                if (string.IsNullOrEmpty(className)) return null;

                Assembly oDll = Assembly.LoadFrom(assemblePath);
                object result = null;
                // Assembly.CreateInstance returns null instead of throwing when the type name is
                // not found.
                if (oDll != null) result = oDll.CreateInstance(className);
                oDll = null;
                return result;
            }
            catch (Exception ex)
            {
                BELREDOR.Plugin.DebugLog.Write("CreateInstance", ex);
                return null;
            }
        }

        /// <summary>
        /// Calls a public constructor that takes one string. An unknown class name makes GetType
        /// return null and Activator throw; that exception is logged and null is returned.
        /// </summary>
        public static object CreateInstance(string assemblePath, string className, string arg1)
        {
            try
            {
                Assembly oDll = Assembly.LoadFrom(assemblePath);
                Type oType = oDll.GetType(className);
                object result = Activator.CreateInstance(oType, new object[] { arg1 });
                oDll = null;
                return result;
            }
            catch (Exception ex)
            {
                BELREDOR.Plugin.DebugLog.Write("CreateInstance2", ex);
                return null;
            }
        }

        /// <summary>
        /// Takes the first public method whose name matches exactly, with case counted; overloads
        /// after it are never tried.
        /// </summary>
        public static ReceivedMessageDelegate GetMethod<T>(T iModule, string methodName)
        {
            ReceivedMessageDelegate result = null;
            try
            {
                // A null iModule throws here; the exception is logged and null is returned.
                Type iModuleType = iModule.GetType();
                MethodInfo[] methods = iModuleType.GetMethods();
                for (int i = 0; i <= methods.Length - 1; i++)
                {
                    if (methods[i].Name.Equals(methodName))
                    {
                        // With throwOnBindFailure false, a signature that does not fit
                        // ReceivedMessageDelegate gives null, and the loop still stops.
                        Delegate o = Delegate.CreateDelegate(typeof(ReceivedMessageDelegate), iModule, methods[i], false);
                        if (o != null) result = (ReceivedMessageDelegate)o;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                BELREDOR.Plugin.DebugLog.Write("GetMethod", ex);
                return null;
            }
            return result;
        }
    }
}
