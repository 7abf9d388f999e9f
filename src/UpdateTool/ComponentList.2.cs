using System;
using System.IO;
using System.Text;
using System.Reflection;
using System.Collections.Generic;

namespace UpdateTool
{
    public class ComponentTargetItem
    {
        // Update name
        public string name = string.Empty;
        public string fileName = string.Empty;
        // Version number
        public int versionMajor = -1;
        public int versionMinor = -1;
        public int versionPatch_1 = -1;
        public int versionPatch_2 = -1;
        public bool flagDowngrade = false;
        public bool flagRestart = false;
        public bool flagNoProgress = false;
        public int updateTime = 0;

        public ComponentTargetItem(string parName,
            int parVersionMajor, int parVersionMinor, int parVersionPatch_1, int parVersionPatch_2,
            bool parFlagDowngrade, bool parFlagRestart, bool parFlagNoProgress, 
            string parFileName, int parUpdateTime)
        {
            name = parName;
            versionMajor = parVersionMajor;
            versionMinor = parVersionMinor;
            versionPatch_1 = parVersionPatch_1;
            versionPatch_2 = parVersionPatch_2;

            flagDowngrade = parFlagDowngrade;
            flagRestart = parFlagRestart;
            flagNoProgress = parFlagNoProgress;

            fileName = parFileName;
            updateTime = parUpdateTime;
        }

        // Acquire version information string
        // Like "3.2.1.1"
        public string GetVersionInfoString()
        {
            StringBuilder sbVersion = new StringBuilder();

            // About version number
            // Main revision number
            if (versionMajor >= 0)
            {
                sbVersion.Append(versionMajor);
            }
            // Submajor revision number
            if (versionMinor >= 0)
            {
                sbVersion.Append(".");
                sbVersion.Append(versionMinor);
            }
            // Patch revision number
            if (versionPatch_1 >= 0)
            {
                sbVersion.Append(".");
                sbVersion.Append(versionPatch_1);
            }
            // Patch revision number
            if (versionPatch_2 >= 0)
            {
                sbVersion.Append(".");
                sbVersion.Append(versionPatch_2);
            }
            return sbVersion.ToString();
        }


        // ToString() returns the name only
        public override string ToString()
        {
            return name;
        }

        // Whether files exist or not
        public bool CheckExistUpdateFile()
        {
            string strPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), fileName);
            if (File.Exists(strPath) == true) return true;

            return false;
        }

    }


    // List of target components to update (read from json file)
    public class ComponentTarget
    {
        private Common.JsonFileReader jsonFileReader = new Common.JsonFileReader();

        List<ComponentTargetItem> data = new List<ComponentTargetItem>();


        // Check for auto-update
        bool flagAutoUpdateEnable = false;
        bool flagAutoUpdateDisable = false;

        // Set number of items
        public int Count
        {
            get
            {
                return data.Count;
            }
        }

        public bool FlagAutoUpdateEnable
        {
            get
            {
                return flagAutoUpdateEnable;
            }
        }

        public bool FlagAutoUpdateDisable
        {
            get
            {
                return flagAutoUpdateDisable;
            }
        }


        public ComponentTarget()
        {
        }

        // Add item
        public void Add(string parName, 
            int parVersionMajor, int parVersionMinor, int parVersionPatch_1, int parVersionPatch_2,
            bool parFlagDowngrade, bool parFlagRestart, bool parFlagNoProgress, 
            string parFileName, int parUpdateTime)
        {
            ComponentTargetItem ComponentTargetItem = new ComponentTargetItem(
                parName,
                parVersionMajor,
                parVersionMinor,
                parVersionPatch_1,
                parVersionPatch_2,
                parFlagDowngrade,
                parFlagRestart,
                parFlagNoProgress,
                parFileName,
                parUpdateTime);
            data.Add(ComponentTargetItem);
        }

        // Read from json file
        // parFileName Json file name
        // parMinVersion Target version of json file format
        // parError Check & error output string
        // 　return true success    　false Read failure
        // 
        /* json description example
		{
		"version":101,
		"targetList":
			[
			{
			"name":"dp2i-gateway",
			"fileName":"dp2i-dpqt-gadgets-cgi-2.6.5-arm-linux-gnueabihf_ConfigSetting.zip",
			"versionMajor":"2",
			"versionMinor":"6",
			"versionPatch":"5",
			"flagDowngrade":"false",
			"flagRestart":"false",
			"updateTime":"60"
			},
			{
			"name":"dp2i-dispacher",
			"fileName":"dp2i-dispacher_4.0.4_armhf_2018-05-14_20-12.zip",
			"versionMajor":"4",
			"versionMinor":"0",
			"versionPatch":"4",
			"flagDowngrade":"false",
			"flagRestart":"false",
			"updateTime":"60"
			}
			]
		}
		*/
        public bool ReadJsonFile(
            string parFileName,
            int parMinVersion,
            StringBuilder parError)
        {
            Common.JsonItem item = jsonFileReader.ReadFile(parFileName);
            if (item != null)
            {
                int nVersion = item.GetPropertyInt("version", 0);
                if ((nVersion) < parMinVersion)
                {
                    parError.Append("Error: Target list file version to old");
                    return false;
                }
                // Auto update function switch
                flagAutoUpdateEnable = item.GetPropertyBool("autoUpdateEnable", false);
                flagAutoUpdateDisable = item.GetPropertyBool("autoUpdateDisable", false);

                // Update target item reading
                Common.JsonItem jsonProject = item.GetPropertyArray("targetList");
                if (jsonProject != null)
                {
                    for (int i = 0; i < jsonProject.Count; i++)
                    {
                        bool check = true;
                        Common.JsonItem jsonArrayItem = jsonProject.GetArrayItemAsCollection(i);
                        if (jsonArrayItem != null)
                        {
                            // Component name
                            string strName = jsonArrayItem.GetPropertyString("name");
                            // Update package file name
                            string strfileName = jsonArrayItem.GetPropertyString("fileName");
                            // Major revision number
                            int nVersionMajor = jsonArrayItem.GetPropertyInt("versionMajor", -1);
                            // Submajor revision number
                            int nVersionMinor = jsonArrayItem.GetPropertyInt("versionMinor", -1);
                            // Patch revision number
                            int nVersionPatch_1 = jsonArrayItem.GetPropertyInt("versionPatch", -1);
                            // Patch 2 revision number
                            int nVersionPatch_2 = jsonArrayItem.GetPropertyInt("versionPatch2", -1);
                            // Version number downgrade flag
                            // File [fileFile name] When downgrade flag is valid
                            // If does not exist, the version number of a new item is considered to be updated.
                            bool bFlagDowngrade = jsonArrayItem.GetPropertyBool("flagDowngrade", false);
                            // Update Restart Flag
                            bool bFlagRestart = jsonArrayItem.GetPropertyBool("flagRestart", false);
                            // No update progress display flag
                            bool bFlagNoProgress = jsonArrayItem.GetPropertyBool("flagNoProgress", false);
                            // Update Time
                            int nUpdateTime = jsonArrayItem.GetPropertyInt("updateTime", 200);

                            // Output error information
                            // Product name Mandatory item
                            if (string.IsNullOrEmpty(strName) == true)
                            {
                                parError.Append("Error: Snape name missing");
                                parError.Append(Environment.NewLine);
                                check = false;
                            }
                            if (string.IsNullOrEmpty(strfileName) == true)
                            {
                                parError.Append("Error: Local update package file name for ");
                                parError.Append(strName);
                                parError.Append(" missing");
                                parError.Append(System.Environment.NewLine);
                                check = false;
                            }
                            if (nVersionMajor <= -1)
                            {
                                parError.Append("Error: Version information for ");
                                parError.Append(strName);
                                parError.Append(" missing");
                                parError.Append(System.Environment.NewLine);
                                check = false;
                            }

                            if (check == true)
                            {
                                Add(strName,
                                    nVersionMajor,
                                    nVersionMinor,
                                    nVersionPatch_1,
                                    nVersionPatch_2,
                                    bFlagDowngrade,
                                    bFlagRestart,
                                    bFlagNoProgress,
                                    strfileName,
                                    nUpdateTime);
                            }
                        }
                    }
                }
            }
            else
            {
                parError.Append("Error: No target list file");
                return false;
            }
            return true;
        }

        // Get description
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            if (flagAutoUpdateEnable == true)
            {
                sb.Append("Auto-update : enable");
                sb.Append(Environment.NewLine);
            }
            else if (flagAutoUpdateDisable == true)
            {
                sb.Append("Auto-update : disable");
                sb.Append(Environment.NewLine);
            }

            sb.Append("Number of items in the target list: ");
            sb.Append(data.Count);
            sb.Append(Environment.NewLine);

            for (int i = 0; i < data.Count; ++i)
            {
                sb.Append("  ");
                sb.Append(StringUtil.AddSpace(data[i].name, 26));
                sb.Append("   ");

                string strVersion = data[i].GetVersionInfoString();

                sb.Append(StringUtil.AddSpace(strVersion, 14));

                sb.Append("- ");
                sb.Append(StringUtil.AddSpace(data[i].fileName, 40));
                sb.Append(" (");
                sb.Append(data[i].updateTime);
                sb.Append(" s");
                if (data[i].flagRestart == true)
                {
                    sb.Append(", restart");
                }
                if (data[i].flagDowngrade == true)
                {
                    sb.Append(", downgrade");
                }
                sb.Append(")");
                sb.Append(Environment.NewLine);
            }
            return sb.ToString();
        }


        // Get item
        public ComponentTargetItem GetItembyIndex(int parIndex)
        {
            if ((parIndex >= 0) && (parIndex < data.Count))
            {
                return (data[parIndex]);
            }
            return (null);
        }

        // Get item by name
        public ComponentTargetItem GetItemByName(string parName)
        {
            for (int i = 0; i < data.Count; ++i)
            {
                if (string.Compare(parName, data[i].name, true) == 0)
                {
                    return (data[i]);
                }
            }
            return (null);
        }
        public void RemoveItem(string parName)
        {
            for (int i = 0; i < data.Count; ++i)
            {
                if (string.Compare(parName, data[i].name, true) == 0)
                {
                    data.RemoveAt(i);
                    break;
                }
            }
        }


        // Check for update file
        public bool CheckExistUpdateFile(string parName)
        {
            for (int i = 0; i < data.Count; ++i)
            {
                if (string.Compare(parName, data[i].name, true) == 0)
                {
                    string strPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), data[i].fileName);
                    if (File.Exists(strPath) == true) return true;

                    return false;
                }
            }
            return false;
        }


        // Get the product name of the update index whose revision conformation is scheduled at the end (in ascending order)
        public static string GetUpdateOrderByIndex(int parIndex)
        {
            switch (parIndex)
            {
                case 0:
                    return "dp2i-updater";
                case 1:
                    return "dp2i-mqtt-auth";
                case 2:
                    return "dp2i-mosquitto";
                case 3:
                    return "dp2i-nginx";
                case 4:
                    return "dp2i-gadget";
                case 5:
                    return "dp2i-gw3engine";
                case 6:
                    return "dp2i-mongodb";
                case 7:
                    return "dp2i-ctrl-eol";
                case 8:
                    return "dp2i-bizlog";
                case 9:
                    return "dp2i-dispatcher";
                case 10:
                    return "dp2i-webui";
                case 11:
                    return "dp2i-avahi";
                case 12:
                    return "core18";
                case 13:
                    return "snapd";
                case 14:
                    return "network-manager";

                default:
                    break;
            }
            return string.Empty;
        }
    }


    // Component item (from "snap list" command)
    public class ComponentListItem
    {
        // Update name
        public string name = string.Empty;
        // Version information string
        public string versionString = string.Empty;

        // Revision number
        public string rev = string.Empty;
        // Tracking name
        public string tracking = string.Empty;
        // Distributor name
        public string publisher = string.Empty;
        public string notes = string.Empty;

        // Generation number
        public int versionGeneration = -1;
        // Version number
        public int versionMajor = -1;
        public int versionMinor = -1;
        public int versionPatch_1 = -1;
        public int versionPatch_2 = -1;
        // 12.8.9031 7f6ffc4
        public string versionTag = string.Empty;

        public bool flagTc = false;
        public bool flagSyrovioSnap = false;

        // Break into data pieces
        public void ParseVersionString()
        {
            // 25.7.30
            // 25.7.30-r3.26.8128
            // 25.7.22
            // 25.9.2-r3.26.9067
            // 16-2.39.3
            versionGeneration = -1;
            versionMajor = -1;
            versionMinor = -1;
            versionPatch_1 = -1;
            versionPatch_2 = -1;
            versionTag = string.Empty;

            // construction
            // 25.7.30
            // 25.7.30-r3.26.8128
            // 12.8.9031-r20.46.9031
            // 91.5.4931-r95.68.4962
            // 91.5.4931-r95.68.4962-perf-log-r58
            // 91.5.4931

            // example
            // ts-91.5.4931-r95.68.4962
            flagTc = false;
            flagSyrovioSnap = false;
            int nShit = 0;

            if (string.IsNullOrEmpty(versionString) == false)
            {
                if ((versionString.Contains("tc-") == true)
                    || (versionString.Contains("ts-") == true))
                {
                    flagTc = true;
                    versionString = versionString.Replace("tc-", "");
                    versionString = versionString.Replace("ts-", "");
                }

                string[] words = versionString.Split(new char[] { '.', '-' },
                    StringSplitOptions.RemoveEmptyEntries);
                if (words != null)
                {
                    int nCount = words.Length;

                    if (name.Contains("dp2i") == true)
                    {
                        nCount = words.Length - 1;
                        versionTag = words[nCount];
                        flagSyrovioSnap = true;
                    }

                    // Generation number
                    if (name.Contains("dp2i-bizlog") == true)
                    {
                        if (nCount > nShit)
                        {
                            try
                            {
                                versionGeneration = int.Parse(words[nShit]);
                                nShit++;
                            }
                            catch
                            {
                            }
                        }
                    }

                    // Revision major number
                    if (nCount > nShit)
                    {
                        try
                        {
                            versionMajor = int.Parse(words[nShit]);
                            nShit++;
                        }
                        catch
                        {
                        }
                    }
                    // Major version minor version number
                    if (nCount > nShit)
                    {
                        try
                        {
                            versionMinor = int.Parse(words[nShit]);
                            nShit++;
                        }
                        catch
                        {
                        }
                    }
                    // Patch1 version number
                    if (nCount > nShit)
                    {
                        try
                        {
                            versionPatch_1 = int.Parse(words[nShit]);
                            nShit++;
                        }
                        catch
                        {
                        }
                    }
                    // Patch2 version number
                    if (nCount > nShit)
                    {
                        try
                        {
                            versionPatch_2 = int.Parse(words[nShit]);
                            nShit++;
                        }
                        catch
                        {
                        }
                    }
                }
            }
        }

        // Get the version number as a string
        public string GetVersionInfoString()
        {
            StringBuilder sbGenerationVersion = new StringBuilder();
            StringBuilder sbVersion = new StringBuilder();

            // About generation version (Eg "(2)")
            if (versionGeneration >= 0)
            {
                sbGenerationVersion.Append("(");
                sbGenerationVersion.Append(versionGeneration);
                sbGenerationVersion.Append(").");
            }
            // Main revision number
            if (versionMajor >= 0)
            {
                sbGenerationVersion.Append(versionMajor);
            }
            // Submajor revision number
            if (versionMinor >= 0)
            {
                sbGenerationVersion.Append(".");
                sbGenerationVersion.Append(versionMinor);
            }
            // Patch revision number
            if (versionPatch_1 >= 0)
            {
                sbGenerationVersion.Append(".");
                sbGenerationVersion.Append(versionPatch_1);
            }
            // Patch revision number
            if (versionPatch_2 >= 0)
            {
                sbGenerationVersion.Append(".");
                sbGenerationVersion.Append(versionPatch_2);
            }

            sbVersion.Append(StringUtil.AddSpace(sbGenerationVersion.ToString(), 16));

            if (flagSyrovioSnap == true)
            {
                sbVersion.Append(" - DALI Controller");
                if (string.IsNullOrEmpty(versionTag) == false)
                {
                    sbVersion.Append(" - ");
                    sbVersion.Append(StringUtil.AddSpace(versionTag, 8));
                }
            }
            if (flagTc == true)
            {
                sbVersion.Append(" - tc");
            }

            return sbVersion.ToString();
        }

        // Compare version information with reference items
        // True when the comparison target is old
        public bool CompareVersion(ComponentTargetItem parComponentTargetItem)
        {
            bool flagResultEqual = false;

            if (versionMajor >= 0)
            {
                if (versionMajor == parComponentTargetItem.versionMajor)
                {
                    flagResultEqual = true;
                }
            }
            else
            {
                flagResultEqual = true;
            }

            if ((flagResultEqual == true)
                && (versionMinor == parComponentTargetItem.versionMinor))
            {
                if ((versionPatch_1 < 0)
                    || (versionPatch_1 == parComponentTargetItem.versionPatch_1))
                {
                    if ((versionPatch_2 < 0)
                        || (parComponentTargetItem.versionPatch_2 < 0)
                        || (versionPatch_2 == parComponentTargetItem.versionPatch_2))
                    {
                        // If it matches
                        return false;
                    }
                }
            }

            if ((versionMajor >= 0) && (versionMajor < parComponentTargetItem.versionMajor))
            {
                return true;
            }
            else if (versionMajor == parComponentTargetItem.versionMajor)
            {
                if ((versionMinor >= 0) && (versionMinor < parComponentTargetItem.versionMinor))
                {
                    return true;
                }
                if (versionMinor == parComponentTargetItem.versionMinor)
                {
                    if (versionPatch_1 >= 0)
                    {
                        if (versionPatch_1 < parComponentTargetItem.versionPatch_1)
                        {
                            return true;
                        }
                        else if (versionPatch_1 == parComponentTargetItem.versionPatch_1)
                        {
                            if ((versionPatch_2 >= 0) && (versionPatch_2 < parComponentTargetItem.versionPatch_2))
                            {
                                return true;
                            }
                        }
                    }
                }
            }
            return false;
        }


        // ToString() returns the name only
        public override string ToString()
        {
            return name;
        }
    }


    // Update result storage item
    public class UpdateResultItem
    {
        // Update name
        public string name = string.Empty;

        // Update result
        public bool result;
        
        public UpdateResultItem(string parName, bool parResult)
        {
            name = parName;
            result = parResult;
        }
    }
}
