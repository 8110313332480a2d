using Microsoft.VisualBasic;
using Microsoft.Win32;
using IOLDT_C;
using System;
using System.Linq;

namespace IOLDT_TCI_Reg
{
    /// <summary>
    /// Reads and writes the tool and device entries under HKLM\Software\PROFIBUS International\TCI.
    /// Every path is built from fixed text plus the tool GUID and device IDs, so the caller must
    /// pass them exactly as they appear as key names.
    /// </summary>
    public class clsRegistry
    {
        /// <summary>
        /// Registry key names do not depend on case (Mono's registry hands them back in lower case).
        /// </summary>
        public static bool SameName(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }

        public enum eDeviceType
        {
            PN,
            DP
        }

        /// <summary>
        /// Snapshot of what GetRegistryContent found. Each *_set flag is true only if that key
        /// existed. The arrays start empty, so callers can loop over them even when a branch is
        /// missing.
        /// </summary>
        public class clsRegistryContent
        {
            public bool PI_set;
            public bool TCI_set;
            public bool Tools_set;
            public bool MyTool_set;
            public bool PN_set;
            public bool DP_set;
            public string EXE;
            public string PID;
            public string[] PN_Devices;
            public string[] DP_Devices;

            public clsRegistryContent()
            {
                PI_set = false;
                TCI_set = false;
                Tools_set = false;
                MyTool_set = false;
                PN_set = false;
                DP_set = false;
                EXE = "";
                PID = "";
                PN_Devices = new string[] { };
                DP_Devices = new string[] { };
            }
        }

        /// <summary>
        /// Walks the branch top-down and stops at the first missing level. Without a TCI key, every
        /// flag below it stays false and both device arrays stay empty.
        /// </summary>
        public clsRegistryContent GetRegistryContent(string GUID)
        {
            RegistryKey registryKey;
            clsRegistryContent Content = new clsRegistryContent();

            registryKey = null;

            // PROFIBUS International
            registryKey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International", false);
            if (!Information.IsNothing(registryKey))
            {
                Content.PI_set = true;
                registryKey.Close();

                // PROFIBUS International\TCI
                registryKey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI", false);
                if (!Information.IsNothing(registryKey))
                {
                    Content.TCI_set = true;
                    registryKey.Close();

                    // PROFIBUS International\TCI\Tools
                    registryKey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\Tools", false);
                    if (!Information.IsNothing(registryKey))
                    {
                        Content.Tools_set = true;
                        registryKey.Close();

                        // PROFIBUS International\TCI\Tools\<my GUID>
                        registryKey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\Tools\" + GUID, false);
                        if (!Information.IsNothing(registryKey))
                        {
                            Content.MyTool_set = true;
                            // Expects both values to be present once the tool key exists. GetValue
                            // returns null for a missing value, and ToString on it throws.
                            Content.PID = registryKey.GetValue("PID-File").ToString(); ;
                            Content.EXE = registryKey.GetValue("AppPath").ToString();
                            registryKey.Close();
                        }
                    }

                    // PROFIBUS International\TCI\PN-Devices
                    registryKey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\PN-Devices", false);
                    if (!Information.IsNothing(registryKey))
                    {
                        Content.PN_set = true;

                        // enumerate all PN devices
                        String[] PNDevices = registryKey.GetSubKeyNames();

                        // check all PN devices
                        foreach (string RegistryIDstr in PNDevices)
                        {
                            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\PN-Devices\" + RegistryIDstr, false);
                            string[] Devices = key.GetSubKeyNames();
                            foreach (string DeviceStr in Devices)
                            {
                                RegistryKey lastkey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\PN-Devices\" + RegistryIDstr + @"\" + DeviceStr, false);
                                // modCommon.GetFile is applied to the full key name, so the
                                // comparison uses only the last part of the path.
                                if (SameName(modCommon.GetFile(lastkey.Name), GUID))
                                {
                                    // enter it to the array.
                                    Content.PN_Devices = Content.PN_Devices.Concat(new string[] { RegistryIDstr }).ToArray();
                                }
                                lastkey.Close();
                            }
                            key.Close();
                        }
                        registryKey.Close();
                    }

                    // PROFIBUS International\TCI\DP-Devices
                    registryKey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\DP-Devices", false);
                    if (!Information.IsNothing(registryKey))
                    {
                        Content.DP_set = true;

                        // enumerate all DP devices
                        String[] DPDevices = registryKey.GetSubKeyNames();

                        // check all DP devices
                        foreach (string RegistryIDstr in DPDevices)
                        {
                            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\DP-Devices\" + RegistryIDstr, false);
                            string[] Devices = key.GetSubKeyNames();
                            foreach (string DeviceStr in Devices)
                            {
                                RegistryKey lastkey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\DP-Devices\" + RegistryIDstr + @"\" + DeviceStr, false);
                                if (SameName(modCommon.GetFile(lastkey.Name), GUID))
                                {
                                    // enter it to the array.
                                    Content.DP_Devices = Content.DP_Devices.Concat(new string[] { RegistryIDstr }).ToArray();
                                }
                                lastkey.Close();
                            }
                            key.Close();
                        }
                        registryKey.Close();
                    }
                }
            }
            return Content;
        }

        /// <summary>
        /// Builds DeviceEntry\id\GUID one level at a time, creating only the levels that are
        /// missing, so repeated calls leave existing keys as they are. Requires the TCI key to
        /// exist already, which CreateToolEntry ensures. Always returns true; failures surface as
        /// exceptions.
        /// </summary>
        public bool CreateDeviceEntry(string GUID, eDeviceType DeviceType, string id)
        {
            string DeviceEntry;

            switch (DeviceType)
            {
                case eDeviceType.DP:
                    DeviceEntry = @"DP-Devices";
                    break;

                case eDeviceType.PN:
                    DeviceEntry = @"PN-Devices";
                    break;

                default:
                    DeviceEntry = "";
                    break;
            }

            // create device branch, if it is not already present.
            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\" + DeviceEntry, true);
            if (Information.IsNothing(key))
            { 
                // not set so far.
                RegistryKey key2 = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI", true);
                key2.CreateSubKey(DeviceEntry);
                key2.Close();
            }
            else
            {
                key.Close();
            }

            // create a branch to add here the specific Device ID, if it is not already present.
            key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\" + DeviceEntry + @"\" + id, true);
            if (Information.IsNothing(key))
            { 
                // not set so far.
                RegistryKey key3 = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\" + DeviceEntry, true);
                key3.CreateSubKey(id);
                key3.Close();
            }
            else
            {
                key.Close();
            }

            // create a branch for the device to identify where to start the tool from / to enable it
            key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\" + DeviceEntry + @"\" + id + @"\" + GUID, true);
            if (Information.IsNothing(key))
            { 
                // not set so far.
                RegistryKey key4 = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\" + DeviceEntry + @"\" + id, true);
                key4.CreateSubKey(GUID);
                key4.Close();
            }
            else
            {
                key.Close();
            }
            return true;
        }

        /// <summary>
        /// Removes this tool's GUID under DeviceEntry\id. The id key is removed only when the GUID
        /// was its only child. The device-type key is removed only when that id was its only child.
        /// Always returns true.
        /// </summary>
        public bool DeleteDeviceEntry(string GUID, eDeviceType DeviceType, string id)
        {
            string DeviceEntry;

            switch (DeviceType)
            {
                case eDeviceType.DP:
                    DeviceEntry = @"DP-Devices";
                    break;

                case eDeviceType.PN:
                    DeviceEntry = @"PN-Devices";
                    break;

                default:
                    DeviceEntry = "";
                    break;
            }
            // check if it is there
            // PROFIBUS International\TCI\<device-type>

            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\" + DeviceEntry, true);
            if (!Information.IsNothing(key))
            {
                // Remove GUID Entry
                bool DeviceTypeEmpty;
                clsRegistryContent tmp;

                // PROFIBUS International\TCI\<device-type>
                String[] DeviceIDs = key.GetSubKeyNames();
                // PROFIBUS International\TCI\<device-type>\<id>

                // empty us 'false' and will be set to true if the que DevoceType dont't contain any element.
                DeviceTypeEmpty = false;

                foreach (string ID in DeviceIDs)
                {
                    if (SameName(ID, id))
                    {
                        RegistryKey DeviceKey = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\" + DeviceEntry + @"\" + ID, true);
                        string[] GUIDs = DeviceKey.GetSubKeyNames();

                        // IDempty will be set to true, if the GUID was found and removed from this branch.
                        bool IDempty = false;

                        // Only one GUID match is expected, so the loop stops at the first hit.
                        foreach (string RegGUID in GUIDs)
                        {
                            // check that GUID
                            if (SameName(RegGUID, GUID))
                            {
                                DeviceKey.DeleteSubKey(RegGUID);
                                IDempty = true;
                                break;
                            }
                        }
                        DeviceKey.Close();
                        // if IDempty is true, check whether is was the only one?
                        // GUIDs.Length = 1 -> it was the only entry in that branch.
                        // any further entrie will not be affected.
                        if (!IDempty | GUIDs.Length != 1)
                        {
                            break;
                        }

                        // It was the last one.
                        // So the entire <device-ID<-branch must be removed.
                        key.DeleteSubKey(ID);

                        // If DeviceTypeEmpty is true, <device-type>-branch must be removed, too.
                        DeviceTypeEmpty = true;
                        break;
                    }
                }
                key.Close();

                // Both conditions must hold: the id key was just removed, and it was the only ID
                // under the device type.
                if (DeviceTypeEmpty & DeviceIDs.Length == 1)
                {
                    // the <device-type>-branch must be removed, too.
                    key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI", true);
                    key.DeleteSubKey(DeviceEntry);
                    key.Close();
                }
            }
            return true;
        }

        /// <summary>
        /// Ensures each level of Software\PROFIBUS International\TCI\Tools\&lt;GUID&gt; exists,
        /// then sets PID-File and AppPath on the tool key. Any earlier values there are
        /// overwritten.
        /// </summary>
        public bool CreateToolEntry(string GUID, string PID, string EXE)
        {
            // PROFIBUS International (create if not present)
            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International", true);
            if (Information.IsNothing(key))
            {
                // not set so far.
                key = Registry.LocalMachine.OpenSubKey("Software", true);
                key.CreateSubKey("PROFIBUS International");
            }
            else
            {
                key.Close();
            }

            // PROFIBUS International\TCI (create if not present)
            key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI", true);
            if (Information.IsNothing(key))
            {
                // not set so far.
                key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International", true);
                key.CreateSubKey("TCI");
            }
            else
            {
                key.Close();
            }

            // PROFIBUS International\TCI\Tools (create if not present)
            key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\Tools", true);
            if (Information.IsNothing(key))
            {
                // not set so far.
                key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI", true);
                key.CreateSubKey("Tools");
            }
            else
            {
                key.Close();
            }

            // PROFIBUS International\TCI\Tools\<my GUID> (create new or open)
            key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\Tools\" + GUID, true);
            if (Information.IsNothing(key))
            {
                // not set so far.
                key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\Tools", true);
                key.CreateSubKey(GUID);
                key.Close();
                key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\Tools\" + GUID, true);
            }

            key.SetValue("PID-File", PID);
            key.SetValue("AppPath", EXE);
            key.Close();
            return true;
        }

        /// <summary>
        /// First removes this tool's GUID under every PN and DP device ID, then removes the tool
        /// key itself. Always returns true.
        /// </summary>
        public bool DeleteToolEntry(string GUID)
        {
            // delete the entries of the tool for the PNDevices-Branch
            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\PN-Devices", true);
            if (!Information.IsNothing(key))
            {
                // Each call opens its own key and may delete children of this key, while the list
                // of names was read before any deletion.
                foreach (string ID in key.GetSubKeyNames())
                {
                    DeleteDeviceEntry(GUID, eDeviceType.PN, ID);
                }
            }
            
            // delete the entries of the tool for the DPDevices-Branch
            key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\DP-Devices", true);
            if (!Information.IsNothing(key))
            {
                foreach (string ID in key.GetSubKeyNames())
                {
                    DeleteDeviceEntry(GUID, eDeviceType.DP, ID);
                }
            }

            // PROFIBUS International\TCI\Tools
            // delete the my GUID-Branch of the Tools-Branch (if it is there)
            key = Registry.LocalMachine.OpenSubKey(@"Software\PROFIBUS International\TCI\Tools", true);
            bool GUIDDeleted = false;
            bool ToolsEntryEmpty = false;
            string[] GUIDs = new string[] { };
            if (!Information.IsNothing(key))
            {
                // Enumerate all GUIDs into the array "GUIDs"
                GUIDs = key.GetSubKeyNames();

                // for each GUID
                // there resp to the Tools referenced thru these GUIDs.
                foreach (string ActualGUID in GUIDs)
                {
                    // check if GUID is the one we are looking for.
                    if (SameName(ActualGUID, GUID))
                    {
                        key.DeleteSubKey(GUID);
                        GUIDDeleted = true;
                    }
                }
                key.Close();
            }
            else
            {
                ToolsEntryEmpty = true;
            }

            // PROFIBUS International\TCI in no dependent from the used 'tools'. There is only on, so it can be deleted safely.
            if (ToolsEntryEmpty | GUIDDeleted & GUIDs.Length == 1)
            {
                key = Registry.LocalMachine.OpenSubKey(@"Software", true);
                // The false argument means no exception is thrown if the tree is already gone.
                key.DeleteSubKeyTree(@"PROFIBUS International\TCI", false);
            }

            return true;
        }
    }
}
