/*
 * Turns the device's installed package list text into ComponentListItem entries and compares them
 * with a ComponentTarget. Parse skips the header line, splits each remaining line into columns and
 * calls ParseVersionString, which breaks the version column into numeric parts, a tag and flags.
 * CalculateUpdateList walks the targets in their own order and collects the names that need an
 * update. CheckUpdateResult checks one step in the order given by
 * ComponentTarget.GetUpdateOrderByIndex and records the outcome in an UpdateResult. Both read
 * whatever list this instance last parsed, so the device list needs to be parsed again before a
 * result check can reflect a finished step.
 */
using System;
using System.Collections.Generic;

using System.Text;

namespace UpdateTool
{

    /// <summary>
    /// Class for device components from snap list device 
    /// </summary>
    public class ComponentListItem
    {
        #region private attributes

        #endregion

        #region public attributes

        public String name = String.Empty;	// Name of component
        /// <summary>
        /// Raw version column; ParseVersionString rewrites it without any "tc-" or "ts-" it
        /// contained.
        /// </summary>
        public String versionString = String.Empty;
        public String rev = String.Empty;
        public String tracking = String.Empty;
        public String publisher = String.Empty;
        public String notes = String.Empty;

        /// <summary>
        /// Numeric parts are -1 until parsed, and stay -1 when absent or not numeric;
        /// versionGeneration is only filled for names containing "dp2i-bizlog".
        /// </summary>
        public int versionGeneration = -1;
        public int versionMajor = -1;
        public int versionMinor = -1;
        public int versionPatch_1 = -1;
        public int versionPatch_2 = -1;
        public String versionTag = String.Empty;

        /// <summary>
        /// flagTc marks a version that contained "tc-" or "ts-"; flagSyrovioSnap marks names
        /// containing "dp2i", whose last version token is kept as versionTag.
        /// </summary>
        public bool flagTc = false;
        public bool flagSyrovioSnap = false;
        #endregion

        #region public methods

        /// <summary>
        /// Resets every parsed field, then fills them from versionString. For a "dp2i" name the
        /// last token is the tag and is kept out of the numbers. The remaining tokens fill
        /// generation (bizlog only), major, minor and both patches in that order. Example:
        /// "dp2i-webui" with "1.4.2-ab12" gives tokens 1, 4, 2 and ab12, so tag ab12, major 1,
        /// minor 4, first patch 2 and second patch -1.
        /// </summary>
        public void ParseVersionString()
        {
            versionGeneration = -1;
            versionMajor = -1;
            versionMinor = -1;
            versionPatch_1 = -1;
            versionPatch_2 = -1;
            versionTag = String.Empty;
            flagTc = false;
            flagSyrovioSnap = false;
            int startIndex = 0;

            if (String.IsNullOrEmpty(versionString) == false)
            {
                // The prefixes are removed wherever they occur, and versionString itself is
                // changed, so a second call no longer sees them and leaves flagTc false.
                if (versionString.Contains("tc-") || versionString.Contains("ts-"))
                {
                    flagTc = true;
                    
                    versionString = versionString.Replace("tc-", "");
                    versionString = versionString.Replace("ts-", "");
                }
                
                // Dots and dashes both separate tokens, and empty tokens from doubled separators
                // are dropped.
                String[] items = versionString.Split(new char[] { '.', '-' }, StringSplitOptions.RemoveEmptyEntries);

                if (items != null)
                {
                    int maxCount = items.Length;

                    if (name.Contains("dp2i"))
                    {
                        maxCount = items.Length-1;
                        versionTag = items[maxCount];
                        flagSyrovioSnap = true;
                    }
                    
                    if ((name.Contains("dp2i-bizlog")) && (maxCount > startIndex))
                    {
                        try
                        {
                            versionGeneration = Int32.Parse(items[startIndex]);
                            startIndex += 1;
                        } catch {}
                    }
                    
                    if (maxCount > startIndex)
                    {
                        // A failed parse leaves the part at -1 and does not advance startIndex, so
                        // every later part retries the same token and stays -1 too; "1.x.3"
                        // therefore gives major 1 and nothing else.
                        try
                        {
                            versionMajor = Int32.Parse(items[startIndex]);
                            startIndex += 1;
                        }
                        catch { }
                    }
                    if (maxCount > startIndex)
                    {
                        try
                        {
                            versionMinor = Int32.Parse(items[startIndex]);
                            startIndex += 1;
                        }
                        catch { }
                    }
                    if (maxCount > startIndex)
                    {
                        try
                        {
                            versionPatch_1 = Int32.Parse(items[startIndex]);
                            startIndex += 1;
                        }
                        catch { }
                    }
                    if (maxCount > startIndex)
                    {
                        try
                        {
                            versionPatch_2 = Int32.Parse(items[startIndex]);
                            startIndex += 1;
                        }
                        catch { }
                    }
                }
            }
        }

        /// <summary>
        /// Writes the generation in parentheses, then the dotted numbers, so generation 3, major 1
        /// and minor 0 give "(3).1.0". That text passes through StringUtil.AddSpace with width 16,
        /// and the controller label, the tag and a tc marker follow when flagged.
        /// </summary>
        public String GetVersionInfoString()
        {
            StringBuilder sbNumber = new StringBuilder();
            StringBuilder sb = new StringBuilder();

            if (versionGeneration >= 0) { sbNumber.Append("("); sbNumber.Append(versionGeneration); sbNumber.Append(")."); }
            if (versionMajor >= 0) { sbNumber.Append(versionMajor); }
            if (versionMinor >= 0) { sbNumber.Append("."); sbNumber.Append(versionMinor); }
            if (versionPatch_1 >= 0) { sbNumber.Append("."); sbNumber.Append(versionPatch_1); }
            if (versionPatch_2 >= 0) { sbNumber.Append("."); sbNumber.Append(versionPatch_2); }

            sb.Append(StringUtil.AddSpace(sbNumber.ToString(), 16));

            if (flagSyrovioSnap)
            {
                sb.Append(" - DALI Controller");

                if (String.IsNullOrEmpty(versionTag) == false)
                {
                    sb.Append(" - ");
                    sb.Append(StringUtil.AddSpace(versionTag, 8));
                }
            }
            
            if (flagTc)
            {
                sb.Append(" - tc");
            }
            
            return sb.ToString();
        }
        /// <summary>
        /// Returns true when an update is needed. It first returns false when the installed major
        /// is unset or equal, the minors are equal, the installed first patch is unset or equal,
        /// and the second patch is unset on either side or equal. Otherwise it walks major, minor,
        /// first patch and second patch, and returns true at the first level where the installed
        /// part is set and lower than the target. Example: installed 1.2.3 against target 1.3.0
        /// passes the first check, the majors match and 2 &lt; 3, so the result is true.
        /// </summary>
        public bool CompareVersion(ComponentTargetItem parComponentTargetItem)
        {
            bool ok = false;

            if (this.versionMajor >= 0)
            {
                if (this.versionMajor == parComponentTargetItem.versionMajor)
                {
                    ok = true;
                }
            }
            else
            {
                ok = true;
            }
            
            if (ok && (this.versionMinor == parComponentTargetItem.versionMinor))
            {
                if ((this.versionPatch_1 < 0 ) || (this.versionPatch_1 == parComponentTargetItem.versionPatch_1))
                {
                    if ((this.versionPatch_2 < 0 ) || (parComponentTargetItem.versionPatch_2 < 0)  || (this.versionPatch_2 == parComponentTargetItem.versionPatch_2))
                    {
                        return false;
                    }   
                }
            }
                                         
            if ((this.versionMajor >= 0) && (this.versionMajor < parComponentTargetItem.versionMajor))
            {
                return true; 
            }
            else if (this.versionMajor == parComponentTargetItem.versionMajor)
            {
                if ((this.versionMinor >= 0) && (this.versionMinor < parComponentTargetItem.versionMinor))
                {
                    return true; 
                }
                else if ((this.versionMinor == parComponentTargetItem.versionMinor) && (this.versionPatch_1 >=0))
                {
                    if (this.versionPatch_1 < parComponentTargetItem.versionPatch_1)
                    {
                        return true;
                    }
                    else if ((this.versionPatch_1 == parComponentTargetItem.versionPatch_1) && (this.versionPatch_2 >=0))
                    {
                        if (this.versionPatch_2 < parComponentTargetItem.versionPatch_2)
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }
        public override String ToString()
        {
            return this.name;
        }
        #endregion
    }

    /// <summary>
    /// Class for device components from snap list device 
    /// </summary>
    public class ComponentList
    {
        #region private attributes

        private List<ComponentListItem> data = new List<ComponentListItem>();
        #endregion

        #region public attributes

        #endregion

        #region public methods
        public ComponentList()
        {

        }

        /// <summary>
        /// Replaces the whole list. Lines are split on the platform newline and on "\n", empty
        /// lines are dropped, and the first remaining line is skipped as the header. Columns are
        /// separated by runs of spaces only: name, version, rev, tracking, publisher and notes. A
        /// "-" publisher or notes column stays empty, and a line of only spaces still adds an item
        /// with an empty name.
        /// </summary>
        public void Parse(String parComponentListText)
        {
            data.Clear();

            String[] fileLines = parComponentListText.Split(
                new string[] { System.Environment.NewLine, "\n" },
                StringSplitOptions.RemoveEmptyEntries);

            if (fileLines != null)
            {
                for (int l = 1; l < fileLines.Length; l++)
                {
                    String[] lineItems = fileLines[l].Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                    if (lineItems != null)
                    {
                        ComponentListItem item = new ComponentListItem();

                        if (lineItems.Length >= 1)
                        {
                            item.name = lineItems[0];
                        }
                        if (lineItems.Length >= 2)
                        {
                            item.versionString = lineItems[1];
                        }
                        if (lineItems.Length >= 3)
                        {
                            item.rev = lineItems[2];
                        }
                        if (lineItems.Length >= 4)
                        {
                            item.tracking = lineItems[3];
                        }
                        if ((lineItems.Length >= 5) && (lineItems[4] != "-"))
                        {
                            item.publisher = lineItems[4];
                        }
                        if ((lineItems.Length >= 6) && (lineItems[5] != "-"))
                        {
                            item.notes = lineItems[5];
                        }

                        item.ParseVersionString();

                        data.Add(item);
                    }
                }
            }
        }
        /// <summary>
        /// Lists each item's name through StringUtil.AddSpace with width 26, followed by its
        /// GetVersionInfoString text.
        /// </summary>
        public override String ToString()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("Number of items in the device snap list: "); 
            sb.Append(data.Count);
            sb.Append(System.Environment.NewLine);
            for (int i = 0; i < data.Count; i++)
            {
                sb.Append("  ");
                sb.Append(StringUtil.AddSpace(data[i].name, 26));
                sb.Append(" ");

                String versionString;

                versionString = data[i].GetVersionInfoString();

                sb.Append(versionString);
                sb.Append(System.Environment.NewLine);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Compares case-insensitively and returns the first match, or null.
        /// </summary>
        public ComponentListItem GetItemByName(String parName)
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
        /// Walks the targets in target order. A target missing from the device list is added under
        /// its target name. An installed one is added under its installed name when flagDowngrade
        /// is set or CompareVersion says an update is needed. Installed components without a target
        /// are never listed.
        /// </summary>
        public List<String> CalculateUpdateList(ComponentTarget parComponentTarget)
        {
            List<String> updateList = new List<String>();

            for (int i = 0; i < parComponentTarget.Count; i++)
            {
                ComponentTargetItem componentTargetItem;
                ComponentListItem componentListItem;

                componentTargetItem = parComponentTarget.GetItemByIndex(i);
                if (componentTargetItem != null)
                {
                    componentListItem = this.GetItemByName(componentTargetItem.name);
                    if (componentListItem != null)
                    {
                        if (componentTargetItem.flagDowngrade || componentListItem.CompareVersion(componentTargetItem))
                        {
                            updateList.Add(componentListItem.name);
                        }
                    }
                    else
                    {
                        updateList.Add(componentTargetItem.name);
                    }
                }
            }
            return updateList;
        }

        /// <summary>
        /// Checks the component for one step index. Nothing is recorded and false is returned when
        /// the index has no name or the name has no target. If CompareVersion still reports an
        /// update as needed, the step is recorded as failed and false is returned. Otherwise, or
        /// when the component is not installed at all, the step is recorded as successful and true
        /// is returned.
        /// </summary>
        public bool CheckUpdateResult(int parUpdateStepIndex, ComponentTarget parComponentTarget, UpdateResult parUpdateResult)
        {
	        bool flagOk = false;
            String name;

            name = ComponentTarget.GetUpdateOrderByIndex(parUpdateStepIndex);
            if (String.IsNullOrEmpty(name) == false)
            {
                ComponentTargetItem componentTargetItem;

                componentTargetItem = parComponentTarget.GetItemByName(name);
                if (componentTargetItem != null)
                {
                    ComponentListItem componentListItem;

                    componentListItem = this.GetItemByName(name);
                    if (componentListItem != null)
                    {
                        if (componentListItem.CompareVersion(componentTargetItem))
                        {
                        	parUpdateResult.Add(name, false);
                        }
                        else
                        {
                        	parUpdateResult.Add(name, true);
                        	flagOk = true;
                        }
                    }
                    else
                    {
                        parUpdateResult.Add(name, true);
                        flagOk = true;
                    }
                }
            }
       		
       		return flagOk;
        }


        /// <summary>
        /// Removes only the first case-insensitive match.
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
        /// Sets every installed major to 0, including ones that parsed as -1, so CompareVersion
        /// afterwards always compares majors as set values.
        /// </summary>
        public void SetMajorZero()
        {
        	for (int i=data.Count-1; i>=0; i--)
        	{
        		data[i].versionMajor = 0;
        	}
        }
        #endregion  
    }
}
