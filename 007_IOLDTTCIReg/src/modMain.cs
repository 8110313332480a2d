/*
 * Reads the single registry command file named on the command line and brings the tool's registry
 * entries into line with it, returning an exit code for the outcome. clsRCF.ReadRCF validates and
 * parses the file first, and clsRegistry.GetRegistryContent then takes a snapshot of the devices
 * currently registered for the tool's GUID. With an uninstall flag or empty device lists the tool
 * is removed. Otherwise the tool entry is written, devices missing from the file are pruned, and
 * the listed devices are added.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using IOLDT_C;
using IOLDT_TCI_Reg.My;
using System;

namespace IOLDT_TCI_Reg
{
    [StandardModule]
    internal sealed class modMain
    {
        [STAThread]
        public static int Main(string[] args)
        {
            // Exactly one argument, the command file path, is accepted; anything else returns 1.
            if (args.Length != 1)
            {
                // no or more than one argument
                return 1;
            }

            string RCF = args[0];
            if (!MyProject.Computer.FileSystem.FileExists(RCF))
            {
                // RCF-File not present
                return 2;
            }

            clsRCF rcf = new clsRCF();

            // ReadRCF fails before any registry call is made, so exit code 9 means the registry
            // was not touched.
            if (!rcf.ReadRCF(RCF))
            {
                // not a valid RCF-File: nothing is changed
                return 9;
            }

            clsRegistry Registry = new clsRegistry();

            // The snapshot is taken before any writes, so the pruning loops below compare the
            // file's lists against the devices registered for this GUID before this run.
            clsRegistry.clsRegistryContent content = Registry.GetRegistryContent(rcf.GUID);

            // A command file listing no devices counts as an uninstall.
            if (rcf.uninstall | (rcf.DP_Devices.Length == 0 & rcf.PN_Devices.Length == 0))
            {
                // uninstall tool
                if (!Registry.DeleteToolEntry(rcf.GUID))
                {
                    return 8;
                }
            }
            else
            {
                // The tool entry is written before any device entry because CreateToolEntry
                // creates the TCI branch, which CreateDeviceEntry opens without checking that it
                // exists.
                if (!Registry.CreateToolEntry(rcf.GUID, rcf.PID, rcf.EXE))
                {
                    return 3;
                }

                // remove registry entries which does not longer needed.
                // Deviceentries will be deleted, if they exist in the regitry but not in the RCF-File
                bool Present;
                // Each PN device registered for this GUID but absent from the file is removed.
                // Matching ignores case, so a registry "abc" and a file "ABC" count as present and
                // nothing is deleted.
                foreach (string ID in content.PN_Devices)
                {
                    Present = false;
                    foreach (string newID in rcf.PN_Devices)
                    {
                        if (clsRegistry.SameName(newID, ID))
                        {
                            Present = true;
                        }
                    }
                    if (!Present)
                    {
                        if (!Registry.DeleteDeviceEntry(rcf.GUID, clsRegistry.eDeviceType.PN, ID))
                        {
                            return 4;
                        }
                    }
                }
                // Same pruning for DP devices, reported with exit code 5 instead of 4.
                foreach (string ID in content.DP_Devices)
                {
                    Present = false;
                    foreach (string newID in rcf.DP_Devices)
                    {
                        if (clsRegistry.SameName(newID, ID))
                        {
                            Present = true;
                        }
                    }
                    if (!Present)
                    {
                        if (!Registry.DeleteDeviceEntry(rcf.GUID, clsRegistry.eDeviceType.DP, ID))
                        {
                            return 5;
                        }
                    }
                }

                // CreateDeviceEntry only adds branches that do not exist yet, so IDs kept from the
                // previous run are left as they are.
                foreach (string ID in rcf.PN_Devices)
                {
                    if (!Registry.CreateDeviceEntry(rcf.GUID, clsRegistry.eDeviceType.PN, ID))
                    {
                        return 6;
                    }
                }

                foreach (string ID in rcf.DP_Devices)
                {
                    if (!Registry.CreateDeviceEntry(rcf.GUID, clsRegistry.eDeviceType.DP, ID))
                    {
                        return 7;
                    }
                }
            }
            // 0 reports success for both the uninstall and the install path.
            return 0;
        }

        /// <summary>
        /// Holds the values parsed from the command file. The constructor's defaults are empty
        /// strings and empty arrays, so an instance that was never read lists no devices.
        /// </summary>
        private class clsRCF
        {
            public string GUID;
            public string EXE;
            public string PID;
            public string[] PN_Devices;
            public string[] DP_Devices;
            public bool uninstall;
            public string Version;
            public string Copyright;

            public clsRCF()
            {
                GUID = "";
                EXE = "";
                PID = "";
                PN_Devices = new string[] { };
                DP_Devices = new string[] { };
                uninstall = false;
                Version = "";
                Copyright = "";
            }

            public bool ReadRCF(string RCF)
            {
                string XML;
                string xPath;
                string DocumentType;
                int NoE;

                if (!MyProject.Computer.FileSystem.FileExists(RCF))
                {
                    return false;
                }

                // load content
                XML = MyProject.Computer.FileSystem.ReadAllText(RCF);

                // check if XML-document is valid RCF-file
                xPath = "RegistryCommandFile";
                DocumentType = modCommon.xLib.XmlGetValue(ref XML, xPath, "xmlns");
                if (DocumentType != "http://www.calvedex.com/RCF/2016/08")
                {
                    return false;
                }

                xPath = @"RegistryCommandFile\DocumentInfo";
                Version = modCommon.xLib.XmlGetValue(ref XML, xPath, "Version");
                if (Version != "1.0")
                {
                    return false;
                }

                Copyright = modCommon.xLib.XmlGetValue(ref XML, xPath, "Copyright");
                if (Strings.InStr(Copyright, "CALVEDEX GmbH", Microsoft.VisualBasic.CompareMethod.Binary) == 0)
                {
                    return false;
                }

                // read contents
                xPath = @"RegistryCommandFile\Tool";
                GUID = modCommon.xLib.XmlGetValue(ref XML, xPath, "GUID");
                EXE = modCommon.xLib.XmlGetValue(ref XML, xPath, "EXE");
                PID = modCommon.xLib.XmlGetValue(ref XML, xPath, "PID");
                // Only the exact text "True" sets uninstall; "true" or a missing attribute leaves
                // it false.
                uninstall = (modCommon.xLib.XmlGetValue(ref XML, xPath, "uninstall") == "True");

                xPath = @"RegistryCommandFile\PN_Devices\PN_Device";
                // The element count sizes the array. A count of 0 gives an empty array, and Main
                // treats empty PN and DP lists as an uninstall. Appending "(i)" to the path
                // selects the i-th element.
                NoE = modCommon.xLib.XmlGetNumberOfElements(ref XML, xPath);
                PN_Devices = new string[NoE - 1 + 1];

                for (int i = 0; i <= NoE - 1; i++)
                {
                    PN_Devices[i] = modCommon.xLib.XmlGetValue(ref XML, xPath + "(" + i + ")", "id");
                }

                xPath = @"RegistryCommandFile\DP_Devices\DP_Device";
                NoE = modCommon.xLib.XmlGetNumberOfElements(ref XML, xPath);
                DP_Devices = new string[NoE - 1 + 1];

                for (int i = 0; i <= NoE - 1; i++)
                {
                    DP_Devices[i] = modCommon.xLib.XmlGetValue(ref XML, xPath + "(" + i + ")", "id");
                }

                // delete temporary RCF-file
                try
                {
                    // The file is deleted only after a successful parse. A failed delete is
                    // ignored and the method still returns true, so the file may remain on disk.
                    MyProject.Computer.FileSystem.DeleteFile(RCF);
                }
                catch (Exception)
                {
                }
                return true;
            }
        }
    }
}
