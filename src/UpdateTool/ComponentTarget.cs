/*
 * Holds the list of target component versions the device should reach, loaded from a JSON target
 * list file. ReadJsonFile checks the file's format version and reads the two auto-update flags. It
 * turns each valid entry of the targetList array into a ComponentTargetItem through Add, and
 * reports invalid entries in the caller's StringBuilder and skips them. Version parts missing from
 * the file stay -1, which the formatting and comparison code treat as absent. Lookups by index or
 * case-insensitive name serve ComponentList when it works out the update list, and
 * GetUpdateOrderByIndex supplies the fixed order in which update steps are checked.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
using System.Text;
using System.IO;

namespace UpdateTool
{
    public class ComponentTargetItem
    {
        #region private attributes

        #endregion

        #region public attributes

        public String name = String.Empty;
        public String fileName = String.Empty;
        /// <summary>
        /// Each version part is -1 when not given; GetVersionInfoString omits negative parts and
        /// ComponentListItem.CompareVersion treats them as unknown.
        /// </summary>
        public int versionMajor = -1;
        public int versionMinor = -1;
        public int versionPatch_1 = -1;
        public int versionPatch_2 = -1;
        /// <summary>
        /// When set, ComponentList.CalculateUpdateList schedules the component whatever the version
        /// comparison says.
        /// </summary>
        public bool flagDowngrade;
        public bool flagRestart;
        public bool flagNoProgress;
        /// <summary>
        /// ReadJsonFile supplies 200 when the entry has no updateTime, and ToString prints the
        /// value with an " s" suffix.
        /// </summary>
        public int updateTime;
        #endregion

        public ComponentTargetItem(String parName, int parVersionMajor,
        	int parVersionMinor, int parVersionPatch_1, int parVersionPatch_2,
        	bool parFlagDowngrade, bool parFlagRestart, bool parFlagNoProgress,
        	String parFileName, int parUpdateTime)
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

        /// <summary>
        /// Joins the non-negative parts with dots, so major 2, minor 1 and both patches -1 give
        /// "2.1"; the dot is written before minor and each patch, so a missing major with minor 3
        /// would give ".3".
        /// </summary>
        public String GetVersionInfoString()
        {
            StringBuilder sb = new StringBuilder();

            if (versionMajor >= 0) { sb.Append(versionMajor); }
            if (versionMinor >= 0) { sb.Append("."); sb.Append(versionMinor); }
            if (versionPatch_1 >= 0) { sb.Append("."); sb.Append(versionPatch_1); }
            if (versionPatch_2 >= 0) { sb.Append("."); sb.Append(versionPatch_2); }

            return sb.ToString();
        }

        public override String ToString()
        {
            return name;
        }
        public bool CheckExistUpdateFile()
        {
       	 	// The package is looked up next to the executing assembly, not in the current working
       	 	// directory; a rooted fileName is used as is by Path.Combine.
       	 	if (File.Exists(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), fileName)))
        	{
        		return true;
        	}
        	else
        	{
        		return false;        		
        	}
        }
    }

    /// <summary>
    /// Class for device components that are to be updated
    /// </summary>
    public class ComponentTarget
    {
        #region private attributes

        private Common.JsonFileReader jsonFileReader = new Common.JsonFileReader();
        private List<ComponentTargetItem> data = new List<ComponentTargetItem>();
        /// <summary>
        /// Both flags come from the top level of the target list file and may both be true;
        /// ToString then reports only enable.
        /// </summary>
        private bool flagAutoUpdateEnable;
        private bool flagAutoUpdateDisable;
        #endregion

        #region public attributes

        public int Count { get { return data.Count; } }
        public bool FlagAutoUpdateEnable { get { return flagAutoUpdateEnable; } }
        public bool FlagAutoUpdateDisable { get { return flagAutoUpdateDisable; } }
        #endregion

        public ComponentTarget()
        {

        }

        /// <summary>
        /// Appends without checking for an existing name, and the name lookups return the first
        /// match, so a later duplicate is never found by name.
        /// </summary>
        public void Add(String parName, 
        	int parVersionMajor, int parVersionMinor, int parVersionPatch_1, int parVersionPatch_2, 
        	bool parFlagDowngrade, bool parFlagRestart, bool parFlagNoProgress,
        	String parFileName, int parUpdateTime)
        {
            ComponentTargetItem item = new ComponentTargetItem(
            	parName, parVersionMajor, parVersionMinor,
            	parVersionPatch_1, parVersionPatch_2,
            	parFlagDowngrade, parFlagRestart, parFlagNoProgress,
            	parFileName, parUpdateTime);
            data.Add(item);
        }

        /// <summary>
        /// Returns false only when the reader gives no document or its "version" is below
        /// parMinVersion; a missing "version" reads as 0. Entries with no name, no fileName or a
        /// negative versionMajor add error lines to parError and are skipped while the result stays
        /// true, so callers have to inspect parError as well. Items are appended to the existing
        /// list, so a second call adds to the first.
        /// </summary>
        public bool ReadJsonFile(String parFileName, int parMinVersion, StringBuilder parError)
        {
            Common.JsonItem jsonItem = jsonFileReader.ReadFile(parFileName);
            Common.JsonItem jsonTargetList;

            if (jsonItem != null)
            {
                // Example: parMinVersion 2 with "version": 1 appends the error and returns before
                // any flag or item is read.
                if (jsonItem.GetPropertyInt("version", 0) < parMinVersion)
                {
                    parError.Append("Error: Target list file version to old");
                    return false;
                }

                flagAutoUpdateEnable = jsonItem.GetPropertyBool("autoUpdateEnable", false);
				flagAutoUpdateDisable = jsonItem.GetPropertyBool("autoUpdateDisable", false);

                jsonTargetList = jsonItem.GetPropertyArray("targetList");
                // A missing targetList array is not an error: the method returns true with no
                // items added.
                if (jsonTargetList != null)
                {
                    for (int i=0; i<jsonTargetList.Count; i++)
                    {
                        bool ok = true;
                        Common.JsonItem jsonTargetItem;

                        // A null result here skips the entry without any error line.
                        jsonTargetItem = jsonTargetList.GetArrayItemAsCollection(i);
                        if (jsonTargetItem != null)
                        {
                            String name=jsonTargetItem.GetPropertyString("name");
                            String fileName=jsonTargetItem.GetPropertyString("fileName");
                            int versionMajor = jsonTargetItem.GetPropertyInt("versionMajor", -1);
                            int versionMinor = jsonTargetItem.GetPropertyInt("versionMinor", -1);
                            // The file's "versionPatch" key fills versionPatch_1 and
                            // "versionPatch2" fills versionPatch_2.
                            int versionPatch_1 = jsonTargetItem.GetPropertyInt("versionPatch", -1);
                            int versionPatch_2 = jsonTargetItem.GetPropertyInt("versionPatch2", -1);
                            bool flagDowngrade = jsonTargetItem.GetPropertyBool("flagDowngrade", false);
                            bool flagRestart =  jsonTargetItem.GetPropertyBool("flagRestart", false);
                            bool flagNoProgress =  jsonTargetItem.GetPropertyBool("flagNoProgress", false);
                            int updateTime = jsonTargetItem.GetPropertyInt("updateTime", 200);

                            // All three checks run, so one faulty entry can add up to three lines;
                            // name may be empty inside the later messages.
                            if (String.IsNullOrEmpty(name))
                            {
                                parError.Append("Error: Snape name missing");
                                parError.Append(System.Environment.NewLine);
                                ok = false;
                            }
                            if (String.IsNullOrEmpty(fileName))
                            {
                                parError.Append("Error: Local update package file name for " + name + " missing");
                                parError.Append(System.Environment.NewLine);
                                ok = false;
                            }
                            if (versionMajor < 0)
                            {
                                parError.Append("Error: Version information for " + name + " missing");
                                parError.Append(System.Environment.NewLine);
                                ok = false;
                            }
                            if (ok)
                            {
                                Add(name, versionMajor, versionMinor,
                                	versionPatch_1, versionPatch_2,
                                	flagDowngrade, flagRestart, flagNoProgress,
                                	fileName, updateTime);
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

        /// <summary>
        /// Prints the auto-update state, the count and one line per item: name, version and
        /// fileName passed through StringUtil.AddSpace with widths 26, 14 and 40, then the update
        /// time and the restart and downgrade flags in parentheses.
        /// </summary>
        public override String ToString()
        {
            StringBuilder sb = new StringBuilder();

            if (flagAutoUpdateEnable)
            {
                sb.Append("Auto-update : enable");
                sb.Append(System.Environment.NewLine);
            }
            else if (flagAutoUpdateDisable)
            {
                sb.Append("Auto-update : disable");
                sb.Append(System.Environment.NewLine);
            }

            sb.Append("Number of items in the target list: ");
            sb.Append(data.Count);
            sb.Append(System.Environment.NewLine);
            for (int i = 0; i < data.Count; i++)
            {
                sb.Append("  ");
                sb.Append(StringUtil.AddSpace(data[i].name, 26));
                sb.Append("   ");

                String versionString;

                versionString = data[i].GetVersionInfoString();
                sb.Append(StringUtil.AddSpace(versionString, 14));
                sb.Append("- ");
                sb.Append(StringUtil.AddSpace(data[i].fileName, 40));
                sb.Append(" (");
                sb.Append(data[i].updateTime);
                sb.Append(" s");
                if (data[i].flagRestart)
                {
                    sb.Append(", restart");
                }
                if (data[i].flagDowngrade)
                {
                    sb.Append(", downgrade");
                }
                sb.Append(")");
                sb.Append(System.Environment.NewLine);
            }

            return sb.ToString();
        }
        /// <summary>
        /// Returns null for an index outside 0..Count-1 instead of throwing.
        /// </summary>
        public ComponentTargetItem GetItemByIndex(int parIndex)
        {
            if ((parIndex >= 0) && (parIndex < data.Count))
            {
                return data[parIndex];
            }
            else
            {
                return null;
            }
        }
        /// <summary>
        /// Compares case-insensitively and returns the first matching item, or null.
        /// </summary>
        public ComponentTargetItem GetItemByName(String parName)
        {
            for (int i = 0; i < data.Count; i++)
            {
                if (String.Compare(parName, data[i].name, true) == 0)
                {
                    return data[i];
                }
            }
            return null;
        }

        /// <summary>
        /// Removes only the first case-insensitive match; the break also stops the loop from
        /// continuing over the shifted list.
        /// </summary>
        public void RemoveItem(String parName)
        {
        	for (int i=0; i<data.Count; i++)
        	{
            	if (String.Compare(parName, data[i].name, true) == 0)
           	 	{
	                data.RemoveAt(i);
    	            break;
        	    }
        	}
        }
        
        /// <summary>
        /// Works like the item method, but first looks the item up by case-insensitive name; an
        /// unknown name gives false.
        /// </summary>
        public bool CheckExistUpdateFile(String parName)
        {
        	for (int i=0; i<data.Count; i++)
        	{
            	if (String.Compare(parName, data[i].name, true) == 0)
            	{
       	 			if (File.Exists(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), data[i].fileName)))
        			{
        				return true;
        			}
        			return false;        		
        		}
        	}
        	return false;
        }
        
        /// <summary>
        /// Maps an update step index to the component checked at that step. Indices 0 to 14 are
        /// defined, and any other index, including negatives, gives an empty string, which
        /// ComponentList.CheckUpdateResult treats as a step with nothing to check.
        /// </summary>
        public static string GetUpdateOrderByIndex(int parIndex)
        {
            switch (parIndex)
            {
                case 0: return "dp2i-updater";
                case 1: return "dp2i-mqtt-auth";
                case 2: return "dp2i-mosquitto";
                case 3: return "dp2i-nginx";
                case 4: return "dp2i-gadget";
                case 5: return "dp2i-gw3engine";
                case 6: return "dp2i-mongodb";
                case 7: return "dp2i-ctrl-eol";
                case 8: return "dp2i-bizlog";
                case 9: return "dp2i-dispatcher";
                case 10: return "dp2i-webui";
              	case 11: return "dp2i-avahi";
              	case 12: return "core18";
                case 13: return "snapd";
                case 14: return "network-manager";
                default: return String.Empty;
            }
        }                      
    }
}
